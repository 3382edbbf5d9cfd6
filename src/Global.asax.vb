Imports System.Web.Http
Imports System.Web.Routing
Imports Microsoft.AspNet.FriendlyUrls.Resolvers

Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start()
        ' Web API routes carry both controller and action in the path, so each client job posts to
        ' api/OlapClient/ followed by the action name.
        GlobalConfiguration.Configure(Sub(config) config.Routes.MapHttpRoute("DefaultApi", "api/{controller}/{action}"))
        ' The view switch link leads here: SwitchViewHandler keeps {view} in a cookie and
        ' redirects to ReturnUrl.
        RouteTable.Routes.Add("AspNet.FriendlyUrls.SwitchView", New Route("SwitchView/{view}", New SwitchViewHandler()))
    End Sub
End Class
