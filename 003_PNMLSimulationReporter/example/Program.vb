' Reads the PNML file named on the command line and shows a form that plays the net until 10 cases
' are completed (the stop condition chosen on its MaxSimulationCounts), feeding the counts of the
' game state to the RunReporter as it goes. When the run stops the reporter reports, and the
' aggregated and resource reports are also printed to standard output. A net the reporter cannot
' report on is not played: a line says so and the window shows the reporter's notice.
Imports PNML
Imports PNMLSimulationReporter.UserControls

Module Program
    Sub Main(ByVal args() As String)
        Dim rdr As XmlTextReader = PNMLIO.PNMLIO.XmlFileReader(args(0))
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.Import(rdr)
        rdr.Close()
        Application.Run(New ReportForm(doc))
    End Sub
End Module

Public Class ReportForm
    Inherits Form

    Private ReadOnly _doc As PNMLDocument
    Private ReadOnly _reporter As New RunReporter()
    Private ReadOnly _maxCounts As New MaxSimulationCounts()

    Public Sub New(ByVal doc As PNMLDocument)
        _doc = doc
        Text = "Run of " & doc.name
        Size = New Size(800, 600)
        _reporter.Dock = DockStyle.Fill
        _maxCounts.Dock = DockStyle.Left
        Controls.Add(_reporter)
        Controls.Add(_maxCounts)
        _maxCounts.MaxNrCasesCompleted.Value = 10
    End Sub

    Private Function stopConditionHolds(ByVal gs As PNMLGameState) As Boolean
        Return (_maxCounts.MaxTime.IsDefined AndAlso gs.Now >= _maxCounts.MaxTime.Value) OrElse
            (_maxCounts.MaxNrCasesGenerated.IsDefined AndAlso gs.Cases.Count >= _maxCounts.MaxNrCasesGenerated.Value) OrElse
            (_maxCounts.MaxNrCasesCompleted.IsDefined AndAlso gs.NrOfCasesCompleted >= _maxCounts.MaxNrCasesCompleted.Value)
    End Function

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Dim gs As New PNMLGameState(_doc)
        _reporter.StartMonitoring(gs)
        If Not _reporter.CanReport Then
            Console.WriteLine("no report: the net moves no tokens from an emitter to a collector")
            Return
        End If
        Do While Not stopConditionHolds(gs) AndAlso gs.Step()
            _reporter.CurrentTime.Value = gs.Now
            _reporter.CurrentNrCasesGenerated.Value = gs.Cases.Count
            _reporter.CurrentNrCasesCompleted.Value = gs.NrOfCasesCompleted
        Loop
        Console.WriteLine("stopped at time " & gs.Now & " with " & gs.Cases.Count & " cases generated and " & gs.NrOfCasesCompleted & " completed")
        _reporter.Report()
        print("dgReportAggregated")
        print("dgReportOnResources")
    End Sub

    Private Sub print(ByVal grid As String)
        Dim table As DataTable = TryCast(DirectCast(_reporter.Controls.Find(grid, True)(0), DataGrid).DataSource, DataTable)
        If table Is Nothing Then Return
        Console.WriteLine(String.Join(" | ", table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
    End Sub
End Class
