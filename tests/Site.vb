Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>The site, built and started once for all tests through the start command, serving a
''' copy of itself on a free loopback port, and the requests that the browser client sends.</summary>
Public Class Site
    Implements IDisposable

    Public ReadOnly Client As HttpClient
    ''' <summary>
    ''' A temporary directory that the start command receives as the place for the site's copy;
    ''' Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly Copy As DirectoryInfo = Directory.CreateTempSubdirectory("site")
    Private ReadOnly Server As Process

    Public Sub New()
        ' Port 0 lets the system choose a free loopback port. The listener is stopped at once so
        ' that the server can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The start command is found relative to the test binaries and is given the port and the
        ' copy's path.
        Server = Process.Start(Path.GetFullPath("../../../../start", AppContext.BaseDirectory), {port.ToString(), Copy.FullName})
        ' Redirects and cookies are left to the tests, so a Location or Set-Cookie header can be
        ' read and resent by hand.
        Client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False}) With {.BaseAddress = New Uri($"http://127.0.0.1:{port}/")}
        ' Polls Default.aspx once a second for up to 300 tries. A refused connection surfaces from
        ' .Result as an AggregateException and counts as not started yet.
        For attempt = 1 To 300
            Try
                If Client.GetAsync("Default.aspx").Result.IsSuccessStatusCode Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(1000)
        Next
        Throw New TimeoutException("The site did not start.")
    End Sub

    Public Function Post(action As String, body As Object) As HttpResponseMessage
        Return Client.PostAsync("api/OlapClient/" & action, New StringContent(JsonSerializer.Serialize(body), Text.Encoding.UTF8, "application/json")).Result
    End Function

    Public Function Answer(action As String, body As Object) As JsonElement
        Dim response = Post(action, body)
        Dim text = response.Content.ReadAsStringAsync().Result
        ' A failing status fails the test, with the response body as the message.
        Assert.True(response.IsSuccessStatusCode, text)
        Return JsonDocument.Parse(text).RootElement
    End Function

    ''' <summary>What InitializeClient answers a new client: the current report and the collection.</summary>
    Public Function Initialize() As (Report As String, Reports As String)
        Dim initial = Answer("InitializeClient", New With {.action = "initialize", .clientParams = "{}"})
        Return (initial.GetProperty("CurrentReport").GetString(), initial.GetProperty("ClientReports").GetString())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill sends the start process SIGTERM; the site's copy is removed only after the process
        ' has exited.
        Process.Start("kill", Server.Id.ToString()).WaitForExit()
        Server.WaitForExit()
        Copy.Delete(True)
    End Sub
End Class

''' <summary>
''' Every class marked Collection("site") shares one Site, so the site starts once and those classes
''' do not run in parallel.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
