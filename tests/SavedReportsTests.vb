''' <summary>
''' Checks that report collections are saved under a name, listed and loaded back. The list must
''' start empty. Names come back joined by a double underscore in the order saved. Loading a
''' collection returns it unchanged and makes its first report current.
''' </summary>
<Collection("site")>
Public Class SavedReportsTests
    Private ReadOnly Site As Site

    Public Sub New(site As Site)
        Me.Site = site
    End Sub

    Private Function List() As String
        Return Site.Answer("FetchReportListFromDB", Nothing).GetProperty("ReportNameList").GetString()
    End Function

    <Fact>
    Public Sub ReportsAreSavedListedAndLoadedWithTheFirstOneCurrent()
        Dim initial = Site.Initialize()
        Dim changed = initial.Report.Replace("Customer Count", "Order Count")
        Assert.Equal("", List())
        Site.Answer("SaveReportToDB", New With {.reportName = "First", .clientReports = initial.Reports})
        Site.Answer("SaveReportToDB", New With {.reportName = "Second", .clientReports = "[" & changed & "," & initial.Report & "]"})
        Assert.Equal("First__Second", List())
        Dim loaded = Site.Answer("LoadReportFromDB", New With {.reportName = "Second"})
        Assert.Equal(changed, loaded.GetProperty("CurrentReport").GetString())
        Assert.Equal("[" & changed & "," & initial.Report & "]", loaded.GetProperty("ClientReports").GetString())
    End Sub
End Class
