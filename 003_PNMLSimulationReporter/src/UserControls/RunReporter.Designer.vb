#Region "Namespace imports"

Imports PNML
Imports PNMLUtilities

#End Region

Namespace UserControls

	Partial Class RunReporter
		''' <summary>
		''' Required designer variable.
		''' </summary>
		Private components As System.ComponentModel.IContainer
		Private WithEvents dgReportByCase As AutoResizingDataGrid
		Private WithEvents dgReportAggregated As AutoResizingDataGrid
		Private WithEvents cbOnlyEmitorToCollector As System.Windows.Forms.CheckBox
		Private WithEvents cbOnlyComplete As System.Windows.Forms.CheckBox
		Private WithEvents gbRunReport As System.Windows.Forms.GroupBox
		Private WithEvents cbAverageTotals As System.Windows.Forms.CheckBox
		Private WithEvents cbShowCaseList As System.Windows.Forms.CheckBox
		Private WithEvents gbReportByCase As System.Windows.Forms.GroupBox
		Private WithEvents gbReportAggregated As System.Windows.Forms.GroupBox
		Private WithEvents pnReports As System.Windows.Forms.Panel
		Private WithEvents pnBottomHalf As System.Windows.Forms.Panel
		Private WithEvents splReports As System.Windows.Forms.Splitter
		Private WithEvents splReports2 As System.Windows.Forms.Splitter
		Private WithEvents gbReportResources As System.Windows.Forms.GroupBox
		Private WithEvents dgReportOnResources As AutoResizingDataGrid
		Private WithEvents lbWarningNoReport As System.Windows.Forms.Label
		Private WithEvents gbWarningNoReport As System.Windows.Forms.GroupBox
		Private WithEvents ucCurrentSimulationCounts As CurrentSimulationCounts

#Region "Destruction"
		''' <summary>
		''' Clean up any resources being used.
		''' </summary>
		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If Not (Me.components Is Nothing) Then
					Me.components.Dispose()
				End If
			End If
			MyBase.Dispose(disposing)
		End Sub
#End Region

#Region "Component Designer generated code"
		''' <summary>
		''' This method is required for Windows Forms designer support.
		''' Do not change the method contents inside the source code editor. The Forms designer might
		''' not be able to load this method if it was changed manually.
		''' </summary>
		<System.Diagnostics.DebuggerStepThrough()> _
		Private Sub InitializeComponent()
			Me.components = New System.ComponentModel.Container
			Me.dgReportByCase = New AutoResizingDataGrid(components)
			Me.dgReportAggregated = New AutoResizingDataGrid(components)
			Me.cbShowCaseList = New System.Windows.Forms.CheckBox
			Me.cbOnlyEmitorToCollector = New System.Windows.Forms.CheckBox
			Me.cbOnlyComplete = New System.Windows.Forms.CheckBox
			Me.gbRunReport = New System.Windows.Forms.GroupBox
			Me.gbWarningNoReport = New System.Windows.Forms.GroupBox
			Me.lbWarningNoReport = New System.Windows.Forms.Label
			Me.pnReports = New System.Windows.Forms.Panel
			Me.splReports = New System.Windows.Forms.Splitter
			Me.pnBottomHalf = New System.Windows.Forms.Panel
			Me.splReports2 = New System.Windows.Forms.Splitter
			Me.gbReportByCase = New System.Windows.Forms.GroupBox
			Me.gbReportResources = New System.Windows.Forms.GroupBox
			Me.dgReportOnResources = New AutoResizingDataGrid(components)
			Me.gbReportAggregated = New System.Windows.Forms.GroupBox
			Me.cbAverageTotals = New System.Windows.Forms.CheckBox
			Me.ucCurrentSimulationCounts = New PNMLSimulationReporter.UserControls.CurrentSimulationCounts
			CType(Me.dgReportByCase, System.ComponentModel.ISupportInitialize).BeginInit()
			CType(Me.dgReportAggregated, System.ComponentModel.ISupportInitialize).BeginInit()
			Me.gbRunReport.SuspendLayout()
			Me.gbWarningNoReport.SuspendLayout()
			Me.pnReports.SuspendLayout()
			Me.pnBottomHalf.SuspendLayout()
			Me.gbReportByCase.SuspendLayout()
			Me.gbReportResources.SuspendLayout()
			CType(Me.dgReportOnResources, System.ComponentModel.ISupportInitialize).BeginInit()
			Me.gbReportAggregated.SuspendLayout()
			Me.SuspendLayout()
			'
			'dgReportByCase
			'
			Me.dgReportByCase.BackgroundColor = System.Drawing.SystemColors.Control
			Me.dgReportByCase.BorderStyle = System.Windows.Forms.BorderStyle.None
			Me.dgReportByCase.CaptionBackColor = System.Drawing.SystemColors.Control
			Me.dgReportByCase.CaptionFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
			Me.dgReportByCase.CaptionForeColor = System.Drawing.SystemColors.ControlText
			Me.dgReportByCase.CaptionText = "by case:"
			Me.dgReportByCase.CaptionVisible = False
			Me.dgReportByCase.CausesValidation = False
			Me.dgReportByCase.DataMember = ""
			Me.dgReportByCase.Dock = System.Windows.Forms.DockStyle.Fill
			Me.dgReportByCase.HeaderForeColor = System.Drawing.SystemColors.ControlText
			Me.dgReportByCase.Location = New System.Drawing.Point(3, 16)
			Me.dgReportByCase.Name = "dgReportByCase"
			Me.dgReportByCase.ParentRowsVisible = False
			Me.dgReportByCase.ReadOnly = True
			Me.dgReportByCase.RowHeadersVisible = False
			Me.dgReportByCase.Size = New System.Drawing.Size(598, 123)
			Me.dgReportByCase.TabIndex = 0
			'
			'dgReportAggregated
			'
			Me.dgReportAggregated.BackgroundColor = System.Drawing.SystemColors.Control
			Me.dgReportAggregated.BorderStyle = System.Windows.Forms.BorderStyle.None
			Me.dgReportAggregated.CaptionBackColor = System.Drawing.SystemColors.Control
			Me.dgReportAggregated.CaptionFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
			Me.dgReportAggregated.CaptionForeColor = System.Drawing.SystemColors.ControlText
			Me.dgReportAggregated.CaptionText = "aggregated:"
			Me.dgReportAggregated.CaptionVisible = False
			Me.dgReportAggregated.CausesValidation = False
			Me.dgReportAggregated.DataMember = ""
			Me.dgReportAggregated.Dock = System.Windows.Forms.DockStyle.Fill
			Me.dgReportAggregated.HeaderForeColor = System.Drawing.SystemColors.ControlText
			Me.dgReportAggregated.Location = New System.Drawing.Point(3, 16)
			Me.dgReportAggregated.Name = "dgReportAggregated"
			Me.dgReportAggregated.ParentRowsVisible = False
			Me.dgReportAggregated.ReadOnly = True
			Me.dgReportAggregated.RowHeadersVisible = False
			Me.dgReportAggregated.Size = New System.Drawing.Size(598, 85)
			Me.dgReportAggregated.TabIndex = 9
			'
			'cbShowCaseList
			'
			Me.cbShowCaseList.Location = New System.Drawing.Point(24, 24)
			Me.cbShowCaseList.Name = "cbShowCaseList"
			Me.cbShowCaseList.Size = New System.Drawing.Size(104, 16)
			Me.cbShowCaseList.TabIndex = 1
			Me.cbShowCaseList.Text = "show case list"
			'
			'cbOnlyEmitorToCollector
			'
			Me.cbOnlyEmitorToCollector.Location = New System.Drawing.Point(136, 24)
			Me.cbOnlyEmitorToCollector.Name = "cbOnlyEmitorToCollector"
			Me.cbOnlyEmitorToCollector.Size = New System.Drawing.Size(152, 16)
			Me.cbOnlyEmitorToCollector.TabIndex = 2
			Me.cbOnlyEmitorToCollector.Text = "only emitors -> collectors"
			'
			'cbOnlyComplete
			'
			Me.cbOnlyComplete.Location = New System.Drawing.Point(136, 40)
			Me.cbOnlyComplete.Name = "cbOnlyComplete"
			Me.cbOnlyComplete.Size = New System.Drawing.Size(152, 16)
			Me.cbOnlyComplete.TabIndex = 3
			Me.cbOnlyComplete.Text = "only use complete cases"
			'
			'gbRunReport
			'
			Me.gbRunReport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					  Or System.Windows.Forms.AnchorStyles.Left) _
					  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
			Me.gbRunReport.Controls.Add(Me.gbWarningNoReport)
			Me.gbRunReport.Controls.Add(Me.cbShowCaseList)
			Me.gbRunReport.Controls.Add(Me.pnReports)
			Me.gbRunReport.Controls.Add(Me.cbAverageTotals)
			Me.gbRunReport.Controls.Add(Me.cbOnlyComplete)
			Me.gbRunReport.Controls.Add(Me.cbOnlyEmitorToCollector)
			Me.gbRunReport.Location = New System.Drawing.Point(4, 0)
			Me.gbRunReport.Name = "gbRunReport"
			Me.gbRunReport.Size = New System.Drawing.Size(636, 406)
			Me.gbRunReport.TabIndex = 4
			Me.gbRunReport.TabStop = False
			Me.gbRunReport.Text = "report on the latest automated run"
			'
			'gbWarningNoReport
			'
			Me.gbWarningNoReport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					 Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
			Me.gbWarningNoReport.Controls.Add(Me.lbWarningNoReport)
			Me.gbWarningNoReport.Location = New System.Drawing.Point(16, 16)
			Me.gbWarningNoReport.Name = "gbWarningNoReport"
			Me.gbWarningNoReport.Size = New System.Drawing.Size(312, 96)
			Me.gbWarningNoReport.TabIndex = 13
			Me.gbWarningNoReport.TabStop = False
			Me.gbWarningNoReport.Text = "notice"
			'
			'lbWarningNoReport
			'
			Me.lbWarningNoReport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					  Or System.Windows.Forms.AnchorStyles.Left) _
					  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
			Me.lbWarningNoReport.BackColor = System.Drawing.SystemColors.ControlLightLight
			Me.lbWarningNoReport.Location = New System.Drawing.Point(16, 16)
			Me.lbWarningNoReport.Name = "lbWarningNoReport"
			Me.lbWarningNoReport.Size = New System.Drawing.Size(280, 64)
			Me.lbWarningNoReport.TabIndex = 1
			'
			'pnReports
			'
			Me.pnReports.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					   Or System.Windows.Forms.AnchorStyles.Left) _
					   Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
			Me.pnReports.Controls.Add(Me.splReports)
			Me.pnReports.Controls.Add(Me.pnBottomHalf)
			Me.pnReports.Controls.Add(Me.gbReportAggregated)
			Me.pnReports.Location = New System.Drawing.Point(16, 64)
			Me.pnReports.Name = "pnReports"
			Me.pnReports.Size = New System.Drawing.Size(604, 328)
			Me.pnReports.TabIndex = 12
			'
			'splReports
			'
			Me.splReports.Dock = System.Windows.Forms.DockStyle.Top
			Me.splReports.Location = New System.Drawing.Point(0, 104)
			Me.splReports.Name = "splReports"
			Me.splReports.Size = New System.Drawing.Size(604, 3)
			Me.splReports.TabIndex = 11
			Me.splReports.TabStop = False
			'
			'pnBottomHalf
			'
			Me.pnBottomHalf.Controls.Add(Me.splReports2)
			Me.pnBottomHalf.Controls.Add(Me.gbReportByCase)
			Me.pnBottomHalf.Controls.Add(Me.gbReportResources)
			Me.pnBottomHalf.Dock = System.Windows.Forms.DockStyle.Fill
			Me.pnBottomHalf.Location = New System.Drawing.Point(0, 104)
			Me.pnBottomHalf.Name = "pnBottomHalf"
			Me.pnBottomHalf.Size = New System.Drawing.Size(604, 224)
			Me.pnBottomHalf.TabIndex = 14
			'
			'splReports2
			'
			Me.splReports2.Dock = System.Windows.Forms.DockStyle.Top
			Me.splReports2.Location = New System.Drawing.Point(0, 82)
			Me.splReports2.Name = "splReports2"
			Me.splReports2.Size = New System.Drawing.Size(604, 4)
			Me.splReports2.TabIndex = 14
			Me.splReports2.TabStop = False
			'
			'gbReportByCase
			'
			Me.gbReportByCase.Controls.Add(Me.dgReportByCase)
			Me.gbReportByCase.Dock = System.Windows.Forms.DockStyle.Fill
			Me.gbReportByCase.Location = New System.Drawing.Point(0, 82)
			Me.gbReportByCase.Name = "gbReportByCase"
			Me.gbReportByCase.Size = New System.Drawing.Size(604, 142)
			Me.gbReportByCase.TabIndex = 13
			Me.gbReportByCase.TabStop = False
			Me.gbReportByCase.Text = "case list"
			'
			'gbReportResources
			'
			Me.gbReportResources.Controls.Add(Me.dgReportOnResources)
			Me.gbReportResources.Dock = System.Windows.Forms.DockStyle.Top
			Me.gbReportResources.Location = New System.Drawing.Point(0, 0)
			Me.gbReportResources.Name = "gbReportResources"
			Me.gbReportResources.Size = New System.Drawing.Size(604, 82)
			Me.gbReportResources.TabIndex = 15
			Me.gbReportResources.TabStop = False
			Me.gbReportResources.Text = "resource utilization"
			'
			'dgReportOnResources
			'
			Me.dgReportOnResources.BackgroundColor = System.Drawing.SystemColors.Control
			Me.dgReportOnResources.BorderStyle = System.Windows.Forms.BorderStyle.None
			Me.dgReportOnResources.CaptionBackColor = System.Drawing.SystemColors.Control
			Me.dgReportOnResources.CaptionFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
			Me.dgReportOnResources.CaptionForeColor = System.Drawing.SystemColors.ControlText
			Me.dgReportOnResources.CaptionText = "aggregated:"
			Me.dgReportOnResources.CaptionVisible = False
			Me.dgReportOnResources.CausesValidation = False
			Me.dgReportOnResources.DataMember = ""
			Me.dgReportOnResources.Dock = System.Windows.Forms.DockStyle.Fill
			Me.dgReportOnResources.HeaderForeColor = System.Drawing.SystemColors.ControlText
			Me.dgReportOnResources.Location = New System.Drawing.Point(3, 16)
			Me.dgReportOnResources.Name = "dgReportOnResources"
			Me.dgReportOnResources.ParentRowsVisible = False
			Me.dgReportOnResources.ReadOnly = True
			Me.dgReportOnResources.RowHeadersVisible = False
			Me.dgReportOnResources.Size = New System.Drawing.Size(598, 63)
			Me.dgReportOnResources.TabIndex = 9
			'
			'gbReportAggregated
			'
			Me.gbReportAggregated.Controls.Add(Me.dgReportAggregated)
			Me.gbReportAggregated.Dock = System.Windows.Forms.DockStyle.Top
			Me.gbReportAggregated.Location = New System.Drawing.Point(0, 0)
			Me.gbReportAggregated.Name = "gbReportAggregated"
			Me.gbReportAggregated.Size = New System.Drawing.Size(604, 104)
			Me.gbReportAggregated.TabIndex = 10
			Me.gbReportAggregated.TabStop = False
			Me.gbReportAggregated.Text = "report per emitor-collector pair"
			'
			'cbAverageTotals
			'
			Me.cbAverageTotals.Location = New System.Drawing.Point(24, 40)
			Me.cbAverageTotals.Name = "cbAverageTotals"
			Me.cbAverageTotals.Size = New System.Drawing.Size(96, 16)
			Me.cbAverageTotals.TabIndex = 5
			Me.cbAverageTotals.Text = "average totals"
			'
			'ucCurrentSimulationCounts
			'
			Me.ucCurrentSimulationCounts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
			Me.ucCurrentSimulationCounts.Location = New System.Drawing.Point(344, 16)
			Me.ucCurrentSimulationCounts.Name = "ucCurrentSimulationCounts"
			Me.ucCurrentSimulationCounts.Size = New System.Drawing.Size(280, 40)
			Me.ucCurrentSimulationCounts.TabIndex = 14
			'
			'RunReporter
			'
			Me.Controls.Add(Me.ucCurrentSimulationCounts)
			Me.Controls.Add(Me.gbRunReport)
			Me.Name = "RunReporter"
			Me.Size = New System.Drawing.Size(640, 408)
			CType(Me.dgReportByCase, System.ComponentModel.ISupportInitialize).EndInit()
			CType(Me.dgReportAggregated, System.ComponentModel.ISupportInitialize).EndInit()
			Me.gbRunReport.ResumeLayout(False)
			Me.gbWarningNoReport.ResumeLayout(False)
			Me.pnReports.ResumeLayout(False)
			Me.pnBottomHalf.ResumeLayout(False)
			Me.gbReportByCase.ResumeLayout(False)
			Me.gbReportResources.ResumeLayout(False)
			CType(Me.dgReportOnResources, System.ComponentModel.ISupportInitialize).EndInit()
			Me.gbReportAggregated.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub
#End Region

	End Class

End Namespace
