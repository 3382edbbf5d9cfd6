' Stand-in for ASP.NET Friendly URLs (Microsoft.AspNet.FriendlyUrls), which no registry serves: the
' mobile-view test that ViewSwitcher calls, and the handler of the switch-view route.
Imports System.Web
Imports System.Web.Routing

Namespace Microsoft.AspNet.FriendlyUrls.Resolvers

    Public Class WebFormsFriendlyUrlResolver
        Friend Const ViewCookie As String = "FriendlyUrls.View"

        ''' <summary>The view chosen through the switch link, else whether the browser is a mobile device
        ''' (Mono's browser data are old, so a user agent with "Mobi" in it counts too).</summary>
        Public Shared Function IsMobileView(context As HttpContextBase) As Boolean
            Dim chosen = context.Request.Cookies(ViewCookie)
            Return If(chosen Is Nothing, context.Request.Browser.IsMobileDevice OrElse If(context.Request.UserAgent, "").Contains("Mobi"), chosen.Value = "Mobile")
        End Function
    End Class

    ''' <summary>The handler of the route AspNet.FriendlyUrls.SwitchView: keeps the {view} chosen for
    ''' the browser and goes back to ReturnUrl.</summary>
    Public Class SwitchViewHandler
        Implements IRouteHandler, IHttpHandler

        Public ReadOnly Property IsReusable As Boolean = True Implements IHttpHandler.IsReusable

        Public Function GetHttpHandler(requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
            Return Me
        End Function

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            context.Response.Cookies.Add(New HttpCookie(WebFormsFriendlyUrlResolver.ViewCookie, context.Request.RequestContext.RouteData.Values("view")))
            context.Response.Redirect(context.Request.QueryString("ReturnUrl"), False)
        End Sub
    End Class

End Namespace
