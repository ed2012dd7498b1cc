Option Strict On
Option Explicit On

#Region "Namespace imports"

Imports System.ComponentModel
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

#End Region

Namespace UserControls

#Region "Frequently used aliases"

#End Region

	Partial Public Class RunReporter
		Inherits System.Windows.Forms.UserControl

#Region "Statically known data"

#End Region

		' @invar (not noReportYet) implies (latestReportAggregated isnot Nothing)
		' @invar latestReportByCase isnot Nothing implies
		'         latestReportByCase.hasSameRowsAs(gameReporter.Report(experimentalMode))
		' @invar gameReporter isnot Nothing implies
		'    (beingMonitored(gameReporter) isnot Nothing implies
		'       ((dgReportOnResources.DataSource isnot Nothing) =
		'             (not dataOnResourcesIsEmpty(beingMonitored(gameReporter)))))

#Region "Attributes"
		Private _experimentalMode As Boolean
		Private _showCaseList As Boolean = False
		''' <summary>
		''' These defaults match the values forced outside experimental mode.
		''' </summary>
		Private _onlyEmitorToCollector As Boolean = True
		Private _onlyComplete As Boolean = True
		Private _averageTotals As Boolean = True

		Private _latestReportAggregated As DataTable
		Private _latestReportByCase As DataTable
		Private _latestReportOnResources As DataTable

		Private _noReportYet As Boolean = True

		''' <summary>
		''' Created once and never reassigned in this class, so the Is Nothing checks on
		''' gameReporter never succeed.
		''' </summary>
		Private _gameReporter As New PNMLGameReporter
#End Region

#Region "Construction"
		Public Sub New()

			' This call is required by the Windows Form Designer.
			InitializeComponent()

			' Add any initialization after the InitializeComponent() call
			myInitialize()
		End Sub
#End Region

#Region "Properties and property setters and getters"


#Region "Observables"
		Public Property ExperimentalMode() As Boolean
			Get
				Return _experimentalMode
			End Get
			Set(ByVal Value As Boolean)
				' @pre isInitialized()

				If _experimentalMode = Value Then
					' Skips refreshing the checkboxes when the mode is unchanged.
					Return
				End If

				' Change value
				_experimentalMode = Value

				' Trigger updates
				refreshViewConfigurationControls()
			End Set
		End Property

		Public ReadOnly Property CurrentTime() As IDoubleObservable
			Get
				Return ucCurrentSimulationCounts.CurrentTime()
			End Get
		End Property

		Public ReadOnly Property CurrentNrCasesGenerated() As IIntegerObservable
			Get
				Return ucCurrentSimulationCounts.CurrentNrCasesGenerated()
			End Get
		End Property

		Public ReadOnly Property CurrentNrCasesCompleted() As IIntegerObservable
			Get
				Return ucCurrentSimulationCounts.CurrentNrCasesCompleted()
			End Get
		End Property

#End Region

#Region "Helper properties"

		Private ReadOnly Property gameReporter() As PNMLGameReporter
			Get ' @post result isnot Nothing
				Return _gameReporter
			End Get
		End Property
#End Region

#End Region

#Region "Helper functions and procedures"

		''' <summary>
		''' Start monitoring the state of a Petri net as semantically expressed by its document and net.
		''' </summary>
		''' <remarks>
		''' The generated report may involve more data than those in the net,
		''' e.g. token creation times, wast time etc.
		''' </remarks>
		Public Sub StartMonitoring(ByVal gs As PNML.PNMLGameState)
			' @pre gs is Nothing or else gs.isInitialized
			' @post isInitialized()

			_gameReporter.Monitor(Nothing) ' Turn off monitoring if on - zou eigenlijk niet besteed moeten zijn aan diepergelegen package
			' Monitoring of any previous game state is switched off first; emptyReports then sets
			' the resources visibility and notice for the new state.
			_gameReporter.Monitor(gs) ' Turn gs monitoring on - idem
			emptyReports()
		End Sub

		Private Sub myInitialize()
			' @pre not isInitialized()
			' @post isInitialized()

			' Display the user configuration controls correctly
			refreshViewConfigurationControls()
			adjustVisibilityToWarning()

			emptyReports()
			' Runs last because emptyReports may change the visibility of the resources box, which
			' decides the proportions.
			reproportionReport()
		End Sub

		' @pre isInitialized()
		Private Sub refreshViewConfigurationControls()

			If ExperimentalMode() Then
				cbAverageTotals.Visible = True
				cbOnlyEmitorToCollector.Visible = True
				cbOnlyComplete.Visible = True
			Else
				' Select the modes that would show detailed statistics in the original series only;
				' ticking the boxes lets their handlers set the flags and report again
				cbOnlyEmitorToCollector.Checked = True
				cbOnlyComplete.Checked = True
				cbAverageTotals.Checked = True

				cbAverageTotals.Visible = False
				cbOnlyEmitorToCollector.Visible = False
				cbOnlyComplete.Visible = False
			End If

			gbReportByCase.Visible = _showCaseList
			cbShowCaseList.Checked = _showCaseList

			cbOnlyEmitorToCollector.Checked = _onlyEmitorToCollector
			cbOnlyComplete.Checked = _onlyComplete
			cbAverageTotals.Checked = _averageTotals
		End Sub

		Public Sub Report()
			' @pre CanReport()
			' @post CanReport() implies latestReportByCase isnot Nothing
			' @post CanReport() and then generateGameReports() implies
			' 	 cbShowCaseList.Checked = gbReportByCase.Visible and
			' 	 cbOnlyEmitorToCollector.Checked = _onlyEmitorToCollector and
			' 	 cbOnlyComplete.Checked = _onlyComplete and
			' 	 cbAverageTotals.Checked = _averageTotals
			If generateGameReports() Then
				fillDataGrids()
			End If
		End Sub

		Public ReadOnly Property CanReport() As Boolean
			Get
				If gameReporter Is Nothing OrElse _
				  gameReporter.GameStateBeingMonitored Is Nothing Then
					Return False
				End If

				' Outside experimental mode this flag is forced True, so a model that cannot move
				' tokens from emitor to collector can never be reported on there.
				If _onlyEmitorToCollector AndAlso _
				    Not gameReporter.GameStateBeingMonitored.Document.MayTransportTokensFromEmitorToCollector Then
					' Not allowed, emitors can not remove tokens from anything
					Return False
				End If

				Return True
			End Get
		End Property

		' @post cannotReport() implies result=False and gameReporter.gameStateBeingMonitored Is Nothing OrElse latestReportByCase is Nothing and latestReportAggregated is Nothing and latestReportOnResources Is Nothing
		Private Function emptyReports() As Boolean
			' Clean up report
			_latestReportByCase = Nothing
			_latestReportAggregated = Nothing
			_latestReportOnResources = Nothing

			dgReportAggregated.DataSource = Nothing
			dgReportByCase.DataSource = Nothing
			dgReportOnResources.DataSource = Nothing

			If gameReporter Is Nothing OrElse _
			  gameReporter.GameStateBeingMonitored Is Nothing Then
				gbReportResources.Visible = False
			Else
				' The resources box is shown only when the document defines roles.
				gbReportResources.Visible = Not CType(gameReporter.GameStateBeingMonitored.Document.Roles, IPNMLRolesRO).IsEmpty
			End If

			' Check precondition
			If Not CanReport Then
				lbWarningNoReport.Text = "The present model cannot be simulated."
				' Called explicitly because TextChanged does not fire when the same message is
				' assigned again.
				adjustVisibilityToWarning()
				Return False
			End If

			lbWarningNoReport.Text = "Run a simulation to obtain a report."
			Return True
		End Function

		' Generate a report with cases if nothing went wrong.
		' @post result=False implies latestReportByCase Is Nothing and latestReportAggregated Is Nothing and latestReportMonitor Is Nothing
		Private Function generateGameReports() As Boolean
			' @pre CanReport()
			' @post CanReport() implies result=latestReportByCase isnot Nothing and latestReportAggregated isnot Nothing and latestReportMonitor isnot Nothing -
			'  				result=cannotReport() implies latestReportByCase Is Nothing and latestReportAggregated Is Nothing and latestReportMonitor Is Nothing or at earlier point
			'  latestReportByCase.hasSameRowsAs(gameReporter.toTable(experimentalMode))

			If Not emptyReports() Then
				Return False
			End If

			Try
				' assert gameReporter.gameStateBeingMonitored isnot Nothing

				Dim rep As PNMLGameReport
				Dim repellips As PNMLGameReport

				' The reporter itself serves as the unfiltered report; Option Strict On only
				' allows this because a PNMLGameReporter converts to a PNMLGameReport by widening.
				rep = gameReporter
				' The case list is built from the unfiltered report, so the complete-only,
				' emitor-to-collector and averaging options never change it.
				_latestReportByCase = rep.ToTable(ExperimentalMode)
				_latestReportByCase.DefaultView.Sort = "case" ' Sort by case initially

				' Filters run before aggregation and averaging after it, so totals are averaged
				' only over the cases that passed the filters.
				repellips = rep
				If _onlyComplete Then
					repellips = repellips.OnlyComplete()
				End If

				If _onlyEmitorToCollector Then
					repellips = repellips.OnlyFromEmitorToCollector()
				End If

				rep = repellips.AggregatedBySourceAndSink()
				If _averageTotals Then
					rep = rep.WithTotalsAveraged()
				End If

				_latestReportAggregated = rep.ToTable(ExperimentalMode)
				_latestReportOnResources = rep.RolesToTable()
				' These sort strings name columns produced by ToTable and RolesToTable; a renamed
				' column throws here and the method returns False.
				_latestReportAggregated.DefaultView.Sort = "from, to"
				_latestReportOnResources.DefaultView.Sort = "% busy DESC"

				' assert (not cannotReport()) implies latestReportByCase isnot Nothing
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function

		' Display dt in dg so that the user can see them. If they cannot be seen, display
		' whatever else so the user understands that there are none (whatever they may
		' be, the user does not need to know). Also, enable the datagrid if the tablified
		' report is not Nothing.
		'
		' @pre dt Is Nothing implies (noReportYet OrElse cannotReport)
		' @post result = (dt Is Nothing)
		Private Function displayTablifiedGameReport(ByVal dt As DataTable, ByVal dg As DataGrid) As Boolean
			If dt Is Nothing Then ' Can not make a report
				dg.DataSource = Nothing
				dg.Enabled = False
				Return False ' Caller may want to warn the user
			End If

			' assert dt isnot Nothing - Make sure to always put non-Nothing DataTable report + corresponding tablifiedGameReport in the grid
			dg.Enabled = True ' If enabled, the user can look at the report
			dg.SuspendLayout() ' Later: add some autoresize command
			dg.DataSource = dt
			dg.ResumeLayout()

			' Checked after assignment because the grid may not accept the table as a data source.
			If dg.DataSource Is Nothing Then ' Could not make a data source out of the report
				dg.Enabled = False
				Return False ' Caller may want to warn the user
			End If

			Return True
		End Function

		' Fill the datagrids and (de/re)activate the nontrivial report (in case some report is nontrivial).
		' @pre gameReporter isnot Nothing
		' @pre not cannotReport
		Private Sub fillDataGrids()
			Try
				If gameReporter Is Nothing OrElse _
				  gameReporter.GameStateBeingMonitored Is Nothing Then
					gbReportResources.Visible = False
				Else
					gbReportResources.Visible = Not CType(gameReporter.GameStateBeingMonitored.Document.Roles, IPNMLRolesRO).IsEmpty
				End If ' assert latestReportByCase Is Nothing implies cannotReport()

				lbWarningNoReport.SuspendLayout() ' No flicker, please...
				' Later assignments overwrite earlier ones, so a message about the aggregated
				' report replaces one about the case list.
				lbWarningNoReport.Text = ""

				If Not displayTablifiedGameReport(_latestReportByCase, dgReportByCase) Then
					lbWarningNoReport.Text = "The case list could not be generated."
				ElseIf _latestReportByCase.Rows.Count = 0 Then
					lbWarningNoReport.Text = "The case list is empty."
				End If

				' The result is ignored, so a missing resource table disables its grid without any
				' warning.
				displayTablifiedGameReport(_latestReportOnResources, dgReportOnResources)

				Dim isEnabled As Boolean = displayTablifiedGameReport(_latestReportAggregated, dgReportAggregated)
				If Not isEnabled OrElse _latestReportAggregated Is Nothing Then
					lbWarningNoReport.Text = "Run a simulation to obtain a report."
					Exit Try
				End If

				If _latestReportAggregated.Rows.Count = 0 Then
					' No consumptions means no token moved anywhere, so an empty report is
					' expected and needs no notice.
					If gameReporter.GameStateBeingMonitored.NrOfConsumptions = 0 Then
						' No cases have gone from anything to anything.  Don't display an annoying warning.
						lbWarningNoReport.Text = ""
					Else
						' Apparently, cases did go from place to place but no case from an emitor to a collector.
						If _onlyComplete Then
							lbWarningNoReport.Text = "The emitor->collector report is empty.  No complete case went from emitor to collector."
						Else
							lbWarningNoReport.Text = "The emitor->collector report is empty.  No case was completed."
						End If
					End If
				End If ' assert gameReporter.GameStateBeingMonitored.NrOfConsumptions = 0 orelse latestReportAggregated.Rows.Count

			Catch ex As Exception
				' treat the dataGrid content as invalidated when an unexpected
				' exception occurs
				emptyReports()
			End Try
			' Outside the Try, so layout resumes after Exit Try and after a caught exception.
			lbWarningNoReport.ResumeLayout()
		End Sub

		' Hide the notice field when no warning is needed.
		Private Sub adjustVisibilityToWarning()
			' The notice is visible exactly when the warning text is non-empty.
			gbWarningNoReport.Visible = (lbWarningNoReport.Text <> "") ' Hide unneeded warnings
		End Sub

		' Set the proportion of the report boxes depending on the number of boxes
		Private Sub reproportionReport()
			If gbReportByCase.Visible Then
				If gbReportResources.Visible Then
					' Case list and resources both shown: with a panel height of 328 each top box
					' gets CInt(109.33) = 109, and the case list fills the rest. CInt rounds
					' halves to even.
					gbReportAggregated.Height = CInt(pnReports.Height / 3) ' May be sloppy
					gbReportResources.Height = CInt(pnReports.Height / 3)
				Else
					gbReportAggregated.Height = CInt(pnReports.Height / 2) ' May be sloppy
				End If
			Else
				If gbReportResources.Visible Then
					gbReportAggregated.Height = CInt(pnReports.Height / 2) ' May be sloppy
				Else
					' Only the aggregated box is visible, so it takes the whole panel.
					gbReportAggregated.Height = pnReports.Height
				End If
			End If
		End Sub


#End Region

#Region "Event handlers"
		' @invar cbShowCaseList.Checked = gbReportByCase.Visible

		' @post gbReportByCase.visible = cbShowCaseList.checked
		Private Sub dgReportByCase_DataSourceChanged(ByVal sender As Object, _
		  ByVal e As System.EventArgs) Handles dgReportByCase.DataSourceChanged
			' Re-applies the checkbox state after every new case list; outside experimental mode
			' this also resets the filter flags to True.
			refreshViewConfigurationControls()
		End Sub

		' @post cbShowCaseList.Checked = gbReportByCase.Visible
		Private Sub cbShowCaseList_CheckedChanged(ByVal sender As Object, _
		  ByVal e As System.EventArgs) Handles cbShowCaseList.CheckedChanged
			' Guards against programmatic Checked assignments that already match the field.
			If _showCaseList = cbShowCaseList.Checked Then
				Return
			End If

			_showCaseList = cbShowCaseList.Checked
			gbReportByCase.Visible = _showCaseList
		End Sub

		' @invar cbOnlyEmitorToCollector.Checked = _onlyEmitorToCollector and gameReporter isnot Nothing

		' @pre CanReport()
		' @post CanReport() and then the other report criteria do not change at all
		Private Sub cbOnlyEmitorToCollector_CheckedChanged(ByVal sender As Object, _
		  ByVal e As System.EventArgs) Handles cbOnlyEmitorToCollector.CheckedChanged
			' Desired to have gb.Visible, EmitorToCollector.Visible and _reportCheckboxReporter.Visible collaborate
			If _onlyEmitorToCollector = cbOnlyEmitorToCollector.Checked Then
				Return
			End If

			_onlyEmitorToCollector = cbOnlyEmitorToCollector.Checked
			' If reporting is no longer allowed, Report still clears the grids and shows the
			' warning through emptyReports.
			Report()
		End Sub

		' @invar cbOnlyComplete.Checked = _onlyComplete and gameReporter isnot Nothing

		' @pre CanReport()
		' @post CanReport() and then the other report criteria do not change at all
		Private Sub cbOnlyComplete_CheckedChanged(ByVal sender As Object, _
		  ByVal e As System.EventArgs) Handles cbOnlyComplete.CheckedChanged
			' Desired to have gb.Visible, OnlyComplete.Visible and _reportCheckboxReporter.Visible collaborate
			If _onlyComplete = cbOnlyComplete.Checked Then
				Return
			End If

			_onlyComplete = cbOnlyComplete.Checked
			Report()
		End Sub

		' @invar cbAverageTotals.Checked = _averageTotals and gameReporter isnot Nothing

		' @pre CanReport()
		' @post CanReport() and then the other report criteria do not change at all
		Private Sub cbAverageTotals_CheckedChanged(ByVal sender As Object, _
		  ByVal e As System.EventArgs) Handles cbAverageTotals.CheckedChanged
			If _averageTotals = cbAverageTotals.Checked Then
				Return
			End If

			_averageTotals = cbAverageTotals.Checked
			Report()
		End Sub

		Private Sub gbReportByCaseVisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gbReportByCase.VisibleChanged
			' @pre True

			' Readjust the visibility of the resources label
			If gbReportByCase.Visible Then
				' With the case list hidden, the resources box fills the bottom half instead of
				' keeping a fixed height.
				gbReportResources.Dock = DockStyle.Top
			Else
				gbReportResources.Dock = DockStyle.Fill
			End If

			reproportionReport()
		End Sub

		Private Sub gbReportResourcesVisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gbReportResources.VisibleChanged
			reproportionReport()
		End Sub

		Private Sub pnReports_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnReports.SizeChanged
			reproportionReport()
		End Sub

		Private Sub lbWarningNoReportTextChanged(ByVal sender As Object, _
		  ByVal e As System.EventArgs) Handles lbWarningNoReport.TextChanged
			adjustVisibilityToWarning()
		End Sub

		Private Sub gbWarningNoReportClick(ByVal sender As Object, _
		  ByVal e As System.EventArgs) Handles gbWarningNoReport.Click, lbWarningNoReport.Click
			' The notice stays hidden until the warning text changes to a non-empty value, because
			' that change fires TextChanged.
			gbWarningNoReport.Visible = False
		End Sub
#End Region

	End Class

End Namespace
