Imports System.Net

<Collection("site")>
Public Class OlapTests
    Private ReadOnly Site As Site
    ''' <summary>
    ''' The current report and the collection that a new client gets, as JSON text. The tests post
    ''' them back and compare answers with them as exact strings.
    ''' </summary>
    Private ReadOnly Report, Reports As String

    Public Sub New(site As Site)
        Me.Site = site
        ' xUnit makes one instance per test, so each test starts from a fresh InitializeClient
        ' answer.
        Dim initial = site.Initialize()
        Report = initial.Report
        Reports = initial.Reports
    End Sub

    ''' <summary>
    ''' Compares reports through their MDX text, which shows which elements sit on which axis.
    ''' </summary>
    Private Function Mdx(report As String) As String
        Return Site.Answer("GetMDXQuery", New With {.olapReport = report}).GetString()
    End Function

    <Fact>
    Public Sub InitializeClientAnswersTheDefaultReportInItsCollection()
        Assert.Contains("""Name"":""Default Report"",""CurrentCubeName"":""Adventure Works""", Report)
        ' A new client's collection holds only its current report, so the collection text is that
        ' report in brackets.
        Assert.Equal("[" & Report & "]", Reports)
    End Sub

    ''' <summary>Jobs whose effect needs the OLAP server: the posted state and arguments come back.</summary>
    <Theory>
    <InlineData("InitializeGrid")>
    <InlineData("InitializeGrid", "gridLayout", "excel")>
    <InlineData("InitializeChart")>
    <InlineData("InitializeTreeMap")>
    <InlineData("DrillChart", "drilledSeries", "FY 2004")>
    <InlineData("DrillTreeMap", "drillInfo", "FY 2004")>
    <InlineData("FilterElement", "clientParams", "[Date].[Fiscal]")>
    <InlineData("RemoveSplitButton", "clientParams", "Date")>
    <InlineData("FetchMemberTreeNodes", "dimensionName", "[Date]")>
    <InlineData("DrillGrid", "cellPosition", "1,2", "headerInfo", "FY 2004", "layout", "normal")>
    <InlineData("NodeDropped", "dropType", "Rows", "nodeInfo", "Date")>
    <InlineData("ToolbarOperations", "toolbarOperation", "Add Report", "clientInfo", "New")>
    <InlineData("MemberExpanded", "checkedStatus", "True", "parentNode", "FY 2004", "tag", "t", "dimensionName", "[Date]", "cubeName", "Adventure Works")>
    Public Sub ActionsHandBackThePostedReportsAndArguments(action As String, ParamArray keysAndValues As String())
        ' The report goes under both currentReport and olapReport. The extra pairs come after and
        ' overwrite any key of the same name.
        Dim body As New Dictionary(Of String, String) From {{"action", action}, {"currentReport", Report}, {"olapReport", Report}, {"clientReports", Reports}}
        ' keysAndValues alternates key and value. For example, DrillGrid adds cellPosition=1,2,
        ' headerInfo=FY 2004 and layout=normal.
        For i = 0 To keysAndValues.Length - 1 Step 2
            body(keysAndValues(i)) = keysAndValues(i + 1)
        Next
        Dim answer = Site.Answer(action, body)
        Assert.Equal(Report, answer.GetProperty("CurrentReport").GetString())
        Assert.Equal(Reports, answer.GetProperty("ClientReports").GetString())
        ' Only the values, at odd positions, must come back as Arguments, in the order given. With
        ' no extras, as for the first InitializeGrid case, Arguments must be empty.
        Assert.Equal(keysAndValues.Where(Function(value, i) i Mod 2 = 1), answer.GetProperty("Arguments").EnumerateArray().Select(Function(value) value.ToString()))
    End Sub

    <Fact>
    Public Sub CubeChangedStartsAReportOnTheNamedCube()
        ' cubeChanged takes the cube as its first argument and starts a fresh report on it. No
        ' collection is posted, so the answer's collection holds that report alone.
        Dim answer = Site.Answer("CubeChanged", New With {.action = "cubeChanged", .cubeName = "Sales Targets", .clientParams = "{}"})
        Dim report = answer.GetProperty("CurrentReport").GetString()
        Assert.Contains("""CurrentCubeName"":""Sales Targets""", report)
        Assert.Equal("[" & report & "]", answer.GetProperty("ClientReports").GetString())
    End Sub

    <Fact>
    Public Sub ActionsPostedNoReportAnswerNone()
        For Each answer In {Site.Answer("MeasureGroupChanged", New With {.action = "measureGroupChanged", .measureGroupName = "Internet Sales"}),
                            Site.Answer("ToolbarOperations", New With {.action = "toolbarOperation", .olapReport = Nothing, .clientReports = "", .toolbarOperation = Nothing, .clientInfo = "Internet Sales"})}
            ' Neither call posts a report, so CurrentReport is JSON null and ClientReports is the
            ' text of an empty array. The arguments still come back as given.
            Assert.Equal(JsonValueKind.Null, answer.GetProperty("CurrentReport").ValueKind)
            Assert.Equal("[]", answer.GetProperty("ClientReports").GetString())
            Assert.Equal("Internet Sales", answer.GetProperty("Arguments").EnumerateArray().Last().GetString())
        Next
    End Sub

    <Fact>
    Public Sub GetMDXQueryPutsTheCategoricalElementsOnColumnsAndTheSeriesOnRows()
        ' The default report has a measure on its categorical side and the Fiscal Year level of
        ' the Date dimension's Fiscal hierarchy as series. A level renders as
        ' [dimension].[hierarchy].[level].MEMBERS.
        Assert.Equal("SELECT {[Measures].[Customer Count]} ON COLUMNS, {[Date].[Fiscal].[Fiscal Year].MEMBERS} ON ROWS FROM [Adventure Works]", Mdx(Report))
    End Sub

    <Fact>
    Public Sub ToggleAxisSwapsTheAxesOfTheCurrentReport()
        Dim answer = Site.Answer("ToggleAxis", New With {.action = "toggleAxis", .currentReport = Report, .clientReports = Reports})
        ' After the swap, the same members appear with the axes exchanged.
        Assert.Equal("SELECT {[Date].[Fiscal].[Fiscal Year].MEMBERS} ON COLUMNS, {[Measures].[Customer Count]} ON ROWS FROM [Adventure Works]", Mdx(answer.GetProperty("CurrentReport").GetString()))
    End Sub

    <Fact>
    Public Sub UpdateReportPutsTheReportInPlaceOfTheOneOfItsName()
        ' The report's name stays Default Report, so the changed report replaces the one of that
        ' name and the collection still holds one report.
        Dim changed = Report.Replace("Customer Count", "Order Count")
        Dim answer = Site.Answer("UpdateReport", New With {.action = "updateReport", .clientParams = "{}", .olapReport = changed, .clientReports = Reports})
        Assert.Equal("[" & changed & "]", answer.GetProperty("ClientReports").GetString())
    End Sub

    <Fact>
    Public Sub ExportAnswersAFileOfTheReports()
        ' Export takes a form post and answers a file rather than JSON, so the test calls the
        ' client directly instead of Answer.
        Dim response = Site.Client.PostAsync("api/OlapClient/Export", New FormUrlEncodedContent({KeyValuePair.Create("clientReports", Reports)})).Result
        Assert.Equal("attachment; filename=Sample.txt", response.Content.Headers.ContentDisposition.ToString())
        ' The file has one line per report: name, cube and MDX query joined by tabs and ended by
        ' CRLF.
        Assert.Equal("Default Report" & vbTab & "Adventure Works" & vbTab & Mdx(Report) & vbCrLf, response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub AMissingKeyOrACheckedStatusNeitherTrueNorFalseIsAServerError()
        ' A body that lacks the keys an action reads, or a checkedStatus such as "Yes", must end
        ' in status 500 rather than a JSON answer.
        Assert.Equal(HttpStatusCode.InternalServerError, Site.Post("InitializeChart", New With {.action = "initialize"}).StatusCode)
        Assert.Equal(HttpStatusCode.InternalServerError, Site.Post("MemberExpanded", New With {.action = "memberExpanded", .olapReport = Report, .clientReports = Reports, .checkedStatus = "Yes", .parentNode = "FY 2004", .tag = "t", .dimensionName = "[Date]", .cubeName = "Adventure Works"}).StatusCode)
    End Sub
End Class
