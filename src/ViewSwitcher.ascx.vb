' Works out whether the current request is shown in the mobile or desktop view and builds a link
' to the other one. Page_Load fills the three properties, which have private setters so only this
' control writes them while its markup can read them. The link points at the friendly-URL
' switch-view route and carries the current raw URL as ReturnUrl.
Imports Microsoft.AspNet.FriendlyUrls.Resolvers
Imports System.Web
Imports System.Web.UI

Public Partial Class ViewSwitcher
    Inherits System.Web.UI.UserControl

    Private m_CurrentView As String
    Private m_AlternateView As String
    Private m_SwitchUrl As String

    Protected Property CurrentView() As String
        Get
            Return Me.m_CurrentView
        End Get
        Private Set(value As String)
            Me.m_CurrentView = value
        End Set
    End Property

    Protected Property AlternateView() As String
        Get
            Return Me.m_AlternateView
        End Get
        Private Set(value As String)
            Me.m_AlternateView = value
        End Set
    End Property

    Protected Property SwitchUrl() As String
        Get
            Return Me.m_SwitchUrl
        End Get
        Private Set(value As String)
            Me.m_SwitchUrl = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim isMobileView = WebFormsFriendlyUrlResolver.IsMobileView(New HttpContextWrapper(Context))
        Me.CurrentView = If(isMobileView, "Mobile", "Desktop")
        Me.AlternateView = If(isMobileView, "Desktop", "Mobile")

        Dim url = GetRouteUrl("AspNet.FriendlyUrls.SwitchView", New With {.view = AlternateView})
        ' The raw URL is encoded so it survives as one query value. For example, /Home?x=1 becomes
        ' ?ReturnUrl=%2fHome%3fx%3d1 appended to the switch route.
        url += ("?ReturnUrl=" + HttpUtility.UrlEncode(Request.RawUrl))
        Me.SwitchUrl = url
    End Sub
End Class
