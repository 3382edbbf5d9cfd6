' Web API endpoints that serve an OLAP client control and its grid, chart and tree map views, and
' that save and load named report sets in a local SQL Server Compact file. Each action builds a
' fresh OlapDataManager from the same cube connection string and restores the state the browser
' posts back: the current report and, for many actions, the serialized collection of client
' reports. It then hands the action name and any extra parameters to the matching helper's
' GetJsonData, whose dictionary becomes the response. InitializeClient builds the first report
' itself and LoadReportFromDB reads one from the database; the other actions work only from what
' the request carries. The one value kept between requests is the shared culture ID, which
' InitializeClient writes and the grid actions read.
Imports System
Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Globalization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe

#Region "BusinessLayer"
Imports Syncfusion.Olap.Manager
Imports Syncfusion.Olap.Reports
Imports Syncfusion.JavaScript.Olap
Imports Syncfusion.JavaScript

#End Region


''' <summary>
''' Web API creates a controller for each request, so the instance fields below are rebuilt on every
''' call; only the Shared field carries a value from one request to the next.
''' </summary>
Public Class OlapClientController
    Inherits ApiController

    ''' <summary>
    ''' One helper per control. olapClientHelper answers the client, grid, tree-node and
    ''' report-collection actions, chartHelper answers the chart actions and treemapHelper answers
    ''' the tree map actions.
    ''' </summary>
    Private olapClientHelper As New OlapClient(), chartHelper As New PivotChart(), treemapHelper As New PivotTreeMap()
    Private serializer As JavaScriptSerializer = New JavaScriptSerializer()
    ''' <summary>
    ''' Cube connection used by every OlapDataManager in this class. It has no Locale Identifier
    ''' key, so with this value the culture branch in InitializeGrid and DrillGrid is skipped.
    ''' </summary>
    Private connectionString As String = "Data Source=http://bi.syncfusion.com/olap/msmdpump.dll; Initial Catalog=Adventure Works DW 2008 SE;"
    ''' <summary>
    ''' Cuts the mapped path at the first "\api" or "/api" to get the site root. For example,
    ''' C:\site\api\OlapClient gives C:\site\database\ReportsTable.sdf, and Mono's /site/api/OlapClient
    ''' gives /site\database\ReportsTable.sdf. If neither is there, the whole mapped path is used.
    ''' </summary>
    Private conStringforDB As String = "DataSource=" + HttpContext.Current.Server.MapPath(".").Split(New String() {"\api", "/api"}, StringSplitOptions.None)(0) + "\database\ReportsTable.sdf; Persist Security Info=False"
    Private reportTableName As String = "ReportsTable"
    ''' <summary>
    ''' Shared across all instances and requests. InitializeClient overwrites it with the en-US
    ''' LCID, and InitializeGrid and DrillGrid read it only when the connection string names a
    ''' locale.
    ''' </summary>
    Private Shared cultureIDInfoval As Integer = 1033

    <ActionName("InitializeClient")>
    <HttpPost>
    Public Function InitializeClient(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim olapDataManager As OlapDataManager = Nothing
        Dim engCultureID As Integer = New CultureInfo("en-US").LCID
        ' Stored in the shared field so that later grid requests, which build their own manager,
        ' can apply the same culture.
        cultureIDInfoval = engCultureID
        olapDataManager = New OlapDataManager(connectionString)
        ' LCID for en-US culture
        olapDataManager.Culture = New CultureInfo(engCultureID)
        ' A new session starts from the fixed default report built by CreateOlapReport, not from
        ' anything the client sent.
        olapDataManager.SetCurrentReport(CreateOlapReport())
        ' Indexing jsonResult throws KeyNotFoundException when the client leaves a key out, so
        ' every key read without a ContainsKey check, here and in the actions below, is required.
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("clientParams").ToString())
    End Function

    <ActionName("InitializeGrid")>
    <HttpPost>
    Public Function InitializeGrid(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' Normalizes the string so the key can be found as a whole token. For example "Data
        ' Source=x; Locale Identifier=n" becomes "datasource=x;localeidentifier=n", which splits
        ' on ';' and '=' into datasource, x, localeidentifier and n.
        Dim connectionVal As String = olapDataManager.ConnectionString.ToLower().Replace(" ", String.Empty)
        Dim keyIdenDelimeter As Char() = {";"c, "="c}
        If connectionVal.Split(keyIdenDelimeter).Contains("localeidentifier") Then
            olapDataManager.Culture = New CultureInfo(cultureIDInfoval)
            olapDataManager.OverrideDefaultFormatStrings = True
        End If
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("currentReport").ToString()))
        ' gridLayout is the only optional key here. Without it, the helper overload that takes
        ' just the action and the manager is used.
        If jsonResult.ContainsKey("gridLayout") Then
            Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("gridLayout").ToString())
        Else
            Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager)
        End If
    End Function

    <ActionName("InitializeChart")>
    <HttpPost>
    Public Function InitializeChart(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' Chart initialization restores only the current report; no client report collection is
        ' set on the manager.
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("currentReport").ToString()))
        Return chartHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager)
    End Function

    <ActionName("InitializeTreeMap")>
    <HttpPost>
    Public Function InitializeTreeMap(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("currentReport").ToString()))
        Return treemapHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager)
    End Function

    <ActionName("DrillChart")>
    <HttpPost>
    Public Function DrillChart(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' Both the current report and the client's report collection are restored before the chart
        ' helper receives drilledSeries.
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        Return chartHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("drilledSeries").ToString())
    End Function

    <ActionName("DrillTreeMap")>
    <HttpPost>
    Public Function DrillTreeMap(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' Same restore order as DrillChart, with drillInfo handed to the tree map helper instead.
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        Return treemapHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("drillInfo").ToString())
    End Function

    <ActionName("FilterElement")>
    <HttpPost>
    Public Function FilterElement(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("clientParams").ToString())
    End Function

    <ActionName("RemoveSplitButton")>
    <HttpPost>
    Public Function RemoveSplitButton(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("clientParams").ToString())
    End Function

    <ActionName("FetchMemberTreeNodes")>
    <HttpPost>
    Public Function FetchMemberTreeNodes(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("dimensionName").ToString())
    End Function

    <ActionName("DrillGrid")>
    <HttpPost>
    Public Function DrillGrid(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        Dim connectionVal As String = olapDataManager.ConnectionString.ToLower().Replace(" ", String.Empty)
        Dim keyIdenDelimeter As Char() = {";"c, "="c}
        If connectionVal.Split(keyIdenDelimeter).Contains("localeidentifier") Then
            olapDataManager.Culture = New CultureInfo(cultureIDInfoval)
            olapDataManager.OverrideDefaultFormatStrings = True
        End If
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("currentReport").ToString()))
        olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        ' Three further keys are required here: cellPosition, headerInfo and layout. Each is
        ' passed through as a string in that order.
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("cellPosition").ToString(), jsonResult("headerInfo").ToString(), jsonResult("layout").ToString())
    End Function

    <ActionName("NodeDropped")>
    <HttpPost>
    Public Function NodeDropped(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        ' dropType and nodeInfo are passed in that order after the restored report and collection.
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("dropType").ToString(), jsonResult("nodeInfo").ToString())
    End Function

    <HttpPost>
    <ActionName("CubeChanged")>
    Public Function CubeChanged(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' No report or report collection is restored; the helper gets only the new cube name and
        ' the client parameters.
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("cubeName").ToString(), jsonResult("clientParams").ToString())
    End Function

    <HttpPost>
    <ActionName("MeasureGroupChanged")>
    Public Function MeasureGroupChanged(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' Like CubeChanged, this action restores no report and passes only the measure group name.
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("measureGroupName").ToString())
    End Function

    <ActionName("ToolbarOperations")>
    <HttpPost>
    Public Function ToolbarOperations(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim toolbarOperation As String = ""
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' The report and the collection are each restored only when present and non-empty, so a
        ' toolbar operation can be posted without either of them.
        If (jsonResult("olapReport") <> Nothing AndAlso Not String.IsNullOrEmpty(jsonResult("olapReport").ToString())) Then
            olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        End If
        If (jsonResult("clientReports") <> Nothing AndAlso Not String.IsNullOrEmpty(jsonResult("clientReports").ToString())) Then
            olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        End If
        ' A null toolbarOperation value is passed on as Nothing instead of failing on ToString.
        ' The key itself must still exist.
        toolbarOperation = If((jsonResult("toolbarOperation")) = Nothing, Nothing, jsonResult("toolbarOperation").ToString())
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, toolbarOperation, jsonResult("clientInfo").ToString())
    End Function

    <ActionName("MemberExpanded")>
    <HttpPost>
    Public Function MemberExpanded(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        ' An empty olapReport or clientReports string leaves the manager without that state rather
        ' than trying to deserialize it.
        If (Not String.IsNullOrEmpty(jsonResult("olapReport").ToString())) Then
            olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        End If
        If (Not String.IsNullOrEmpty(jsonResult("clientReports").ToString())) Then
            olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        End If

        ' checkedStatus must be text that Convert.ToBoolean accepts, such as "true" or "False";
        ' any other text throws FormatException.
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, Convert.ToBoolean(jsonResult("checkedStatus").ToString()), jsonResult("parentNode").ToString(), jsonResult("tag").ToString(), jsonResult("dimensionName").ToString(), jsonResult("cubeName").ToString())
    End Function

    <HttpPost>
    <ActionName("UpdateReport")>
    Public Function UpdateReport(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' No OlapDataManager is built here. The helper receives the raw client parameters, report
        ' and collection strings directly.
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), jsonResult("clientParams").ToString(), jsonResult("olapReport").ToString(), jsonResult("clientReports").ToString())
    End Function

    'To Save Report to Database
    <HttpPost>
    <ActionName("SaveReportToDB")>
    Public Function SaveReportToDB(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim connection As New SqlCeConnection()
        connection.ConnectionString = conStringforDB
        ' Open a DB connection
        connection.Open()
        Try
            ' Create a command object to save the serialized reports to table. 
            Dim command = New SqlCeCommand("insert into ReportsTable Values(@ReportName,@Reports)", connection)
            ' The insert has no column list, so the table's columns must be the name first and the
            ' report bytes second. GetDataTable's readers rely on the same positions, ItemArray(0)
            ' and ItemArray(1). Names are not checked for duplicates; LoadReportFromDB takes the
            ' first match.
            command.Parameters.Add("@ReportName", jsonResult("reportName").ToString())
            ' The client report collection is stored as the byte array of the stream that
            ' Utils.GetReportStream returns.
            command.Parameters.Add("@Reports", Utils.GetReportStream(jsonResult("clientReports").ToString()).ToArray())
            command.ExecuteNonQuery()
        Finally
            ' Close the database connection, also when the insert throws.
            connection.Close()
        End Try

        ' No data is returned; success shows only as the absence of an exception.
        Return Nothing
    End Function


    'To Fetch the Report List
    <ActionName("FetchReportListFromDB")>
    <HttpPost>
    Public Function FetchReportListFromDB() As Dictionary(Of String, Object)
        Dim reportList As String = String.Empty
        For Each row As DataRow In GetDataTable().Rows
            ' Joins the names with "__". Rows named A, B and C give "A__B__C", and an empty table
            ' gives an empty string.
            reportList = If(reportList = "", TryCast(row.ItemArray(0), String), reportList & "__" & TryCast(row.ItemArray(0), String))
        Next row
        Dim returnValue As New Dictionary(Of String, Object)()
        returnValue.Add("ReportNameList", reportList)
        Return returnValue
    End Function

    'To Load Report from Database
    <ActionName("LoadReportFromDB")>
    <HttpPost>
    Public Function LoadReportFromDB(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Instantiate a new instance of OlapDataManager with the provided connection string. 
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        Dim reportString As String = ""
        For Each row As DataRow In GetDataTable().Rows
            ' The first row whose name matches exactly, case-sensitive, is used. If no row
            ' matches, reportString stays empty and the client is answered 404 Not Found.
            If (TryCast(row.ItemArray(0), String)).Equals(jsonResult("reportName").ToString()) Then
                ' Turns the stored bytes back into the string form that DeserializedReports reads.
                reportString = Utils.CompressData(TryCast(row.ItemArray(1), Byte()))
                Exit For
            End If
        Next row
        If reportString = "" Then Throw New HttpResponseException(Net.HttpStatusCode.NotFound)
        ' Deserialize the loaded report and assign it as a Clientreports to olapDatamanager.Reports. 
        olapDataManager.Reports = olapClientHelper.DeserializedReports(reportString)
        ' Assign the first report of olapDatamanager.Reports as current report. 
        olapDataManager.SetCurrentReport(olapDataManager.Reports(0))

        ' Notify the control about Loaded report operation to be populated
        Return olapClientHelper.GetJsonData("toolbarOperation", olapDataManager, "Load Report", jsonResult("reportName").ToString())
    End Function


    ''' <summary>
    ''' Reads the whole ReportsTable, names and stored bytes, for both the list and the load
    ''' actions. The connection is closed in Finally even if Fill throws. Tables(0) is the single
    ''' result set of the select.
    ''' </summary>
    Private Function GetDataTable() As DataTable
        Dim connection As New SqlCeConnection()
        connection.ConnectionString = conStringforDB
        ' Open a DB connection
        connection.Open()
        Dim ds As New DataSet()
        Try
            Dim adapter As New SqlCeDataAdapter("Select * from ReportsTable", connection)
            adapter.Fill(ds)
        Finally
            connection.Close()
        End Try
        Return ds.Tables(0)
    End Function

    <HttpPost>
    <ActionName("Export")>
    Public Sub Export()
        ' Export is posted as a form, not as JSON. The first value of the first form field is
        ' taken as the serialized reports.
        Dim reports As String = System.Web.HttpContext.Current.Request.Form.GetValues(0)(0)
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        Dim filename As String = "Sample"
        ' The helper writes the exported file straight into the HTTP response under the base name
        ' "Sample", so this action has no return value.
        olapClientHelper.ExportOlapClient(olapDataManager, reports, filename, System.Web.HttpContext.Current.Response)
    End Sub

    <ActionName("GetMDXQuery")>
    <HttpPost>
    Public Function GetMDXQuery(ByVal jsonResult As Dictionary(Of String, Object)) As String
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("olapReport").ToString()))
        ' Returns the MDX for the restored current report only; no report collection is needed to
        ' build it.
        Return olapDataManager.GetMDXQuery()
    End Function

    <HttpPost>
    <ActionName("ToggleAxis")>
    Public Function ToggleAxis(ByVal jsonResult As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim olapDataManager As OlapDataManager = New OlapDataManager(connectionString)
        olapDataManager.SetCurrentReport(Utils.DeserializeOlapReport(jsonResult("currentReport").ToString()))
        olapDataManager.Reports = olapClientHelper.DeserializedReports(jsonResult("clientReports").ToString())
        ' The axes are swapped on the restored current report before the helper builds the
        ' response. The clientReports string from the request is passed again as the helper's
        ' extra argument.
        olapDataManager.ToggleAxis(olapDataManager.CurrentReport)
        Return olapClientHelper.GetJsonData(jsonResult("action").ToString(), olapDataManager, jsonResult("clientReports").ToString())
    End Function


    ''' <summary>
    ''' Default report for a new session. It puts the Customer Count measure on the categorical axis
    ''' and the Date dimension, with the level added below, on the series axis, against the cube
    ''' named on the report.
    ''' </summary>
    Private Function CreateOlapReport() As OlapReport
        Dim report = New OlapReport()
        report.Name = "Default Report"
        report.CurrentCubeName = "Adventure Works"
        Dim measures As New MeasureElements()
        measures.Elements.Add(New MeasureElement() With {.UniqueName = "[Measures].[Customer Count]"})

        Dim dates = New DimensionElement With {.Name = "Date"}

        dates.AddLevel("Fiscal", "Fiscal Year")
        report.SeriesElements.Add(dates)
        report.CategoricalElements.Add(measures)
        Return report
    End Function
End Class
