' Stand-in for the OLAP library that OlapClientController imports, which no registry serves (it
' needs a paid licence), written from the controller's calls alone. It reaches no OLAP server and
' holds no data: every answer is computed from what the call is handed, and the arguments whose
' effect needs the server come back as they came. A report's text form is its JSON.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization
Imports Syncfusion.Olap.Manager
Imports Syncfusion.Olap.Reports

Namespace Syncfusion.Olap.Reports

    Public Class OlapReport
        Public Property Name As String
        Public Property CurrentCubeName As String
        ''' <summary>Each item is a DimensionElement or a MeasureElements.</summary>
        Public Property SeriesElements As New List(Of Object)
        Public Property CategoricalElements As New List(Of Object)
    End Class

    Public Class DimensionElement
        Public Property Name As String
        ''' <summary>Hierarchy and level, a pair each.</summary>
        Public Property Levels As New List(Of String())

        Public Sub AddLevel(hierarchy As String, level As String)
            Levels.Add({hierarchy, level})
        End Sub
    End Class

    Public Class MeasureElements
        Public Property Elements As New List(Of MeasureElement)
    End Class

    Public Class MeasureElement
        Public Property UniqueName As String
    End Class

End Namespace

Namespace Syncfusion.Olap.Manager

    Public Class OlapDataManager
        Public Property ConnectionString As String
        Public Property Culture As CultureInfo
        Public Property OverrideDefaultFormatStrings As Boolean
        Public Property Reports As New List(Of OlapReport)
        Public ReadOnly Property CurrentReport As OlapReport

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Sub SetCurrentReport(report As OlapReport)
            _CurrentReport = report
        End Sub

        ''' <summary>The current report's categorical elements on columns and series elements on rows, from its cube.</summary>
        Public Function GetMDXQuery() As String
            Return String.Format("SELECT {0} ON COLUMNS, {1} ON ROWS FROM [{2}]", AxisSet(CurrentReport.CategoricalElements), AxisSet(CurrentReport.SeriesElements), CurrentReport.CurrentCubeName)
        End Function

        Private Shared Function AxisSet(elements As List(Of Object)) As String
            Dim members As New List(Of String)
            For Each element In elements
                If TypeOf element Is MeasureElements Then
                    members.AddRange(CType(element, MeasureElements).Elements.Select(Function(measure) measure.UniqueName))
                Else
                    members.AddRange(CType(element, DimensionElement).Levels.Select(Function(level) String.Format("[{0}].[{1}].[{2}].MEMBERS", element.Name, level(0), level(1))))
                End If
            Next
            Return "{" & String.Join(", ", members) & "}"
        End Function

        Public Sub ToggleAxis(report As OlapReport)
            Dim series = report.SeriesElements
            report.SeriesElements = report.CategoricalElements
            report.CategoricalElements = series
        End Sub
    End Class

End Namespace

Namespace Syncfusion.JavaScript

    Public Class Utils
        Friend Shared ReadOnly Serializer As New JavaScriptSerializer()

        Public Shared Function DeserializeOlapReport(report As String) As OlapReport
            Return Restore(Serializer.Deserialize(Of OlapReport)(report))
        End Function

        ''' <summary>JSON gives the axis items back as dictionaries: those with Elements are MeasureElements.</summary>
        Friend Shared Function Restore(report As OlapReport) As OlapReport
            For Each axis In {report.SeriesElements, report.CategoricalElements}
                For i = 0 To axis.Count - 1
                    axis(i) = If(axis(i).ContainsKey("Elements"), CObj(Serializer.ConvertToType(Of MeasureElements)(axis(i))), Serializer.ConvertToType(Of DimensionElement)(axis(i)))
                Next
            Next
            Return report
        End Function

        ''' <summary>The serialized reports, compressed.</summary>
        Public Shared Function GetReportStream(reports As String) As MemoryStream
            Dim stream As New MemoryStream()
            Using zip As New GZipStream(stream, CompressionMode.Compress, True)
                Dim bytes = Encoding.UTF8.GetBytes(reports)
                zip.Write(bytes, 0, bytes.Length)
            End Using
            Return stream
        End Function

        ''' <summary>The bytes of GetReportStream back to the serialized reports.</summary>
        Public Shared Function CompressData(bytes As Byte()) As String
            Using reader As New StreamReader(New GZipStream(New MemoryStream(bytes), CompressionMode.Decompress))
                Return reader.ReadToEnd()
            End Using
        End Function
    End Class

End Namespace

Namespace Syncfusion.JavaScript.Olap

    Public Class PivotChart
        ''' <summary>The action, the current report and the report collection after the call (a
        ''' collection left empty holds the current report), and the other arguments as they came.</summary>
        Public Overridable Function GetJsonData(action As String, manager As OlapDataManager, ParamArray arguments As Object()) As Dictionary(Of String, Object)
            If manager.Reports.Count = 0 AndAlso manager.CurrentReport IsNot Nothing Then manager.Reports.Add(manager.CurrentReport)
            Return New Dictionary(Of String, Object) From {
                {"Action", action},
                {"CurrentReport", If(manager.CurrentReport Is Nothing, Nothing, Utils.Serializer.Serialize(manager.CurrentReport))},
                {"ClientReports", Utils.Serializer.Serialize(manager.Reports)},
                {"Arguments", arguments}}
        End Function
    End Class

    Public Class PivotTreeMap
        Inherits PivotChart
    End Class

    Public Class OlapClient
        Inherits PivotChart

        ''' <summary>A cube change starts a report on the cube named first.</summary>
        Public Overrides Function GetJsonData(action As String, manager As OlapDataManager, ParamArray arguments As Object()) As Dictionary(Of String, Object)
            If action = "cubeChanged" Then manager.SetCurrentReport(New OlapReport With {.CurrentCubeName = arguments(0)})
            Return MyBase.GetJsonData(action, manager, arguments)
        End Function

        ''' <summary>Puts the posted report into the posted collection in place of the one of its name.</summary>
        Public Overloads Function GetJsonData(action As String, clientParams As String, olapReport As String, clientReports As String) As Dictionary(Of String, Object)
            Dim manager As New OlapDataManager(Nothing) With {.Reports = DeserializedReports(clientReports)}
            manager.SetCurrentReport(Utils.DeserializeOlapReport(olapReport))
            Dim index = manager.Reports.FindIndex(Function(report) report.Name = manager.CurrentReport.Name)
            If index < 0 Then manager.Reports.Add(manager.CurrentReport) Else manager.Reports(index) = manager.CurrentReport
            Return GetJsonData(action, manager, clientParams)
        End Function

        Public Function DeserializedReports(reports As String) As List(Of OlapReport)
            Return Utils.Serializer.Deserialize(Of List(Of OlapReport))(reports).Select(AddressOf Utils.Restore).ToList()
        End Function

        ''' <summary>Writes the reports to the response as a text file named after fileName: a line
        ''' a report with its name, cube and MDX query.</summary>
        Public Sub ExportOlapClient(manager As OlapDataManager, reports As String, fileName As String, response As HttpResponse)
            response.ContentType = "text/plain"
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName & ".txt")
            For Each report In DeserializedReports(reports)
                manager.SetCurrentReport(report)
                response.Write(String.Join(vbTab, report.Name, report.CurrentCubeName, manager.GetMDXQuery()) & vbCrLf)
            Next
            ' Sent now; what Web API writes after an action that returns nothing is held back.
            response.Flush()
            response.SuppressContent = True
        End Sub
    End Class

End Namespace
