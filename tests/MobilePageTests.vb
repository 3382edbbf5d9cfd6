Imports System.Text.RegularExpressions

<Collection("site")>
Public Class MobilePageTests
    Private ReadOnly Site As Site

    Public Sub New(site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' Sends a desktop Chrome user agent unless told otherwise. The client keeps no cookies, so a
    ''' chosen view reaches the site only through the cookie argument, given as name=value.
    ''' </summary>
    Private Function Page(url As String, Optional userAgent As String = "Mozilla/5.0 (X11; Linux x86_64) Chrome/120.0", Optional cookie As String = Nothing) As String
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        request.Headers.Add("User-Agent", userAgent)
        If cookie IsNot Nothing Then request.Headers.Add("Cookie", cookie)
        Return Site.Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub TheMobilePageOpensWithItsPartsAndADesktopBrowserGetsALinkToMobile()
        Dim html = Page("Default.aspx?a=1&b=2")
        Assert.Matches("<head id=""\w*Head1""><title>\s*Home\s*</title>", html)
        Assert.Matches("<form [^>]*id=""\w*form1""", html)
        Assert.Contains("<h1>OLAP client</h1>", html)
        Assert.Contains("<p>The mobile layout.</p>", html)
        ' ReturnUrl is the page path with its query, URL-encoded, so the switch leads back to the
        ' same page and query string.
        Assert.Contains("Desktop view | <a href=""/SwitchView/Mobile?ReturnUrl=%2fDefault.aspx%3fa%3d1%26b%3d2"">Switch to Mobile</a>", html)
    End Sub

    <Fact>
    Public Sub TheSwitchLinkComesBackToThePageInTheOtherView()
        Dim link = Regex.Match(Page("Default.aspx?a=1&b=2"), "href=""(/SwitchView/[^""]+)""").Groups(1).Value
        ' The client does not follow redirects, so the Location of the switch answer can be
        ' checked directly.
        Dim switched = Site.Client.GetAsync(link).Result
        Assert.Equal("/Default.aspx?a=1&b=2", switched.Headers.Location.OriginalString)
        ' Only the name=value part of the first Set-Cookie header is sent back. Without it, the
        ' page would fall back to the user agent and show the desktop view again.
        Dim html = Page(switched.Headers.Location.OriginalString, cookie:=switched.Headers.GetValues("Set-Cookie").First().Split(";"c)(0))
        Assert.Contains("Mobile view | <a href=""/SwitchView/Desktop?ReturnUrl=%2fDefault.aspx%3fa%3d1%26b%3d2"">Switch to Desktop</a>", html)
    End Sub

    <Fact>
    Public Sub AMobileBrowserGetsTheMobileViewAtOnce()
        ' No cookie is sent, so the user agent decides the view; this iPhone string contains
        ' "Mobi".
        Assert.Contains("Mobile view", Page("Default.aspx", "Mozilla/5.0 (iPhone; CPU iPhone OS 17_0 like Mac OS X) AppleWebKit/605.1.15 (KHTML, like Gecko) Version/17.0 Mobile/15E148 Safari/604.1"))
    End Sub
End Class
