' A net read with PNMLIO, played by PNMLGameState and reported on by the reporter controls.
Imports System.Windows.Forms
Imports PNML
Imports PNMLSimulationReporter.UserControls

''' <summary>
''' Reads small nets from PNML strings with PNMLIO, plays them step by step with PNMLGameState, and
''' checks what RunReporter puts in its grids after Report. Each game is handed to the reporter
''' before stepping, so the reporter sees every firing. Expected numbers follow from orderNet's
''' timings and costs: arrive 4, check 3 costing 1 plus 2 per time unit, and ship 1. table finds a
''' grid by name among the reporter's child controls and returns its DataTable. One test drives
''' PNMLGameReporter directly through Monitor instead of RunReporter.
''' </summary>
Public Class ReporterTests
    ''' <summary>Arrive (emitter, 4) feeds check (clerk, 3, cost 1 + 2 a time unit), then ship (clerk, 1), then archive (collector).</summary>
    Friend Const orderNet As String =
        "<pnml><net id='n1'><roles><role id='r1'><name><text>clerk</text></name><actor><name><text>Ann</text></name></actor></role></roles>" &
        "<place id='p1'/><place id='p2'/><place id='p3'/>" &
        "<transition id='t0'><name><text>arrive</text></name><processingTime><mean><text>4</text></mean></processingTime></transition>" &
        "<transition id='t1'><name><text>check</text></name><roles><role ref='r1'/></roles><cost><fixed><text>1</text></fixed><variable><text>2</text></variable></cost>" &
        "<processingTime><mean><text>3</text></mean></processingTime></transition>" &
        "<transition id='t2'><name><text>ship</text></name><roles><role ref='r1'/></roles><processingTime><mean><text>1</text></mean></processingTime></transition>" &
        "<transition id='t3'><name><text>archive</text></name></transition>" &
        "<arc id='a0' source='t0' target='p1'/><arc id='a1' source='p1' target='t1'/><arc id='a2' source='t1' target='p2'/>" &
        "<arc id='a3' source='p2' target='t2'/><arc id='a4' source='t2' target='p3'/><arc id='a5' source='p3' target='t3'/></net></pnml>"

    Friend Shared Function Read(ByVal pnml As String) As PNMLDocument
        Return PNMLIO.PNMLIO.Import(PNMLIO.PNMLIO.XmlStringReader(pnml))
    End Function

    ''' <summary>
    ''' Controls.Find searches nested controls, and the first match is used; a missing grid name
    ''' makes the index throw instead of returning Nothing.
    ''' </summary>
    Private Shared Function table(ByVal reporter As RunReporter, ByVal grid As String) As DataTable
        Return DirectCast(DirectCast(reporter.Controls.Find(grid, True)(0), DataGrid).DataSource, DataTable)
    End Function

    <Fact>
    Public Sub ReportFollowsTheFiringsOfAMonitoredGame()
        Dim gs As New PNMLGameState(Read(orderNet))
        Dim reporter As New RunReporter()
        reporter.StartMonitoring(gs)
        Assert.True(reporter.CanReport)
        ' Each of the twelve steps must succeed; together they bring the clock to 8.
        For i As Integer = 1 To 12
            Assert.True(gs.Step())
        Next
        ' At time 8 case 1 is archived, case 2 is being checked and case 3 is arriving.
        Assert.Equal(8.0, gs.Now)
        Assert.Equal(3, gs.Cases.Count)
        reporter.Report()

        Dim byCase As DataTable = table(reporter, "dgReportByCase")
        Dim first As DataRow = byCase.Select("case = 1")(0)
        Assert.Equal("yes", first("completed?"))
        ' Case 1 arrives at 4, is checked for 3 and shipped in 1, so cycle and work time are both
        ' 4. Its cost is 7: check's fixed 1 plus 2 × 3 time units.
        Assert.Equal(4.0, first("cycle time"))
        Assert.Equal(4.0, first("work time"))
        Assert.Equal(7.0, first("cost"))
        Assert.Equal("no", byCase.Select("case = 2")(0)("completed?"))

        Dim aggregated As DataTable = table(reporter, "dgReportAggregated")
        ' The aggregated grid has a row per route from emitter to collector; here one case
        ' completed along arrive to archive.
        Dim row As DataRow = aggregated.Select("completed = 1")(0)
        Assert.Equal("arrive", row("from").ToString())
        Assert.Equal("archive", row("to").ToString())
        Assert.Equal(1, row("collected"))
        Assert.Equal(7.0, row("cost"))

        ' The clerk worked 3 + 1 of the 8 time units and is 3 more into the next check.
        Dim resources As DataTable = table(reporter, "dgReportOnResources")
        Assert.Equal("clerk", resources.Rows(0)("rolename"))
        ' The expected 50 is the 4 finished units over 8, without the 3 units of the check still
        ' running; compared to 6 decimal places.
        Assert.Equal(50.0, CDbl(resources.Rows(0)("% busy")), 6)
    End Sub

    <Fact>
    Public Sub ANewGameIsReportedWithItsOwnWaitingTimes()
        ' Cases arrive each time unit and the clerk checks one in 3, so case 2 waits from time 2.
        Dim net As String = orderNet.Replace("<text>4</text>", "<text>1</text>")
        ' One reporter serves two games in turn. The second StartMonitoring must start fresh, so
        ' case 2's wait time comes only from the second game.
        Dim reporter As New RunReporter()
        Dim first As New PNMLGameState(Read(net))
        reporter.StartMonitoring(first)
        ' Steps until the clock reaches 8; Step's result is not checked here.
        Do While first.Now < 8
            first.Step()
        Loop
        reporter.Report()
        Dim gs As New PNMLGameState(Read(net))
        reporter.StartMonitoring(gs)
        Do While gs.Now < 3
            gs.Step()
        Loop
        reporter.Report()
        ' Case 2 arrives at 2 while the clerk checks case 1 until 4, so at time 3 it has waited 1.
        Assert.Equal(1.0, table(reporter, "dgReportByCase").Select("case = 2")(0)("wait time"))
    End Sub

    <Fact>
    Public Sub TimeBetweenEventsLeavesOutACaseNotStartedYet()
        ' A stock token is used from time 0 to 2 while case 1 is still arriving.
        Dim gs As New PNMLGameState(Read("<pnml><net id='n1'><place id='stock'><initialMarking><text>1</text></initialMarking></place><place id='p1'/>" &
            "<transition id='arrive'><processingTime><mean><text>4</text></mean></processingTime></transition>" &
            "<transition id='use'><processingTime><mean><text>2</text></mean></processingTime></transition><transition id='archive'/>" &
            "<arc id='a0' source='arrive' target='p1'/><arc id='a1' source='p1' target='archive'/><arc id='a2' source='stock' target='use'/></net></pnml>"))
        ' The game reporter is attached with Monitor directly, with no RunReporter control around
        ' it.
        Dim reporter As New PNMLSimulationReporter.PNMLGameReporter()
        reporter.Monitor(gs)
        For i As Integer = 1 To 3
            Assert.True(gs.Step())
        Next
        ' The expected 2.0 is only the stock token's use from 0 to 2. Case 1 has not yet arrived,
        ' so no time is counted for it.
        Assert.Equal(2.0, reporter.TotalTimeBetweenEvents)
    End Sub

    <Fact>
    Public Sub CompetingCollectorsBothCollectOverARun()
        ' Place out is the only input of both pay and reject.
        Dim gs As New PNMLGameState(Read("<pnml><net id='n1'><place id='out'/>" &
            "<transition id='arrive'><processingTime><mean><text>1</text></mean></processingTime></transition>" &
            "<transition id='pay'/><transition id='reject'/><arc id='a0' source='arrive' target='out'/>" &
            "<arc id='a1' source='out' target='pay'/><arc id='a2' source='out' target='reject'/></net></pnml>"))
        Dim reporter As New RunReporter()
        reporter.StartMonitoring(gs)
        ' Runs until 40 cases have completed through either collector; every step must succeed.
        Do While gs.NrOfCasesCompleted < 40
            Assert.True(gs.Step())
        Loop
        reporter.Report()
        Dim aggregated As DataTable = table(reporter, "dgReportAggregated")
        For Each collector As String In {"pay", "reject"}
            ' Each collector must be the "to" of some aggregated row with a positive collected
            ' count.
            Assert.Contains(aggregated.Rows.Cast(Of DataRow)(), Function(r) r("to").ToString() = collector AndAlso CInt(r("collected")) > 0)
        Next
    End Sub

    <Fact>
    Public Sub NothingIsReportedWithoutAGameOrAWayFromEmitterToCollector()
        Dim reporter As New RunReporter()
        Assert.False(reporter.CanReport)
        ' Dropping arc a5 leaves p3 with no way into archive, so no path joins the emitter to a
        ' collector.
        Dim noCollector As PNMLDocument = Read(orderNet.Replace("<arc id='a5' source='p3' target='t3'/>", ""))
        Dim gs As New PNMLGameState(noCollector)
        reporter.StartMonitoring(gs)
        For i As Integer = 1 To 6
            gs.Step()
        Next
        ' CanReport stays False even with a monitored game that has stepped six times.
        Assert.False(reporter.CanReport)
        reporter.Report()
        ' Report with CanReport False leaves both grids without a DataTable, so table returns
        ' Nothing.
        Assert.Null(table(reporter, "dgReportAggregated"))
        Assert.Null(table(reporter, "dgReportByCase"))
    End Sub
End Class
