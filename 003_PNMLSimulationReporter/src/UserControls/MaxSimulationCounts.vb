' Keeps three stop limits for a simulation (maximum time, cases generated and cases completed) in
' step with a radio button and numeric up-down pair for each. Changes to an observable reach the
' UI through the reflect methods, which are registered as observers at construction. User edits
' flow back through the CheckedChanged, ValueChanged and KeyUp handlers. A limit is selected when
' its observable's IsDefined flag is set, and that flag mirrors the radio button.
Imports System.ComponentModel
Imports PNMLUtilities

Namespace UserControls

	''' <summary>
	''' User control for entering UI input: the terminal stop condition of a simulation.
	''' </summary>
	''' <remarks>
	''' A simulation runs until the selected condition, related to maximum time, maximum
	''' number of cases generated or maximum number of cases completed, becomes true.
	''' </remarks>
	Public Class MaxSimulationCounts

#Region "MyProperties"
		''' <summary>
		''' Each backing observable starts at value 0; its IsDefined flag, not its value, marks
		''' whether the limit is active.
		''' </summary>
		Private _maxTime As New DoubleObservable(0)
		Private _maxNrCasesGenerated As New IntegerObservable(0)
		Private _maxNrCasesCompleted As New IntegerObservable(0)

		Public ReadOnly Property MaxTime() As IDoubleObservable
			Get
				Return _maxTime
			End Get
		End Property

		Public ReadOnly Property MaxNrCasesGenerated() As IIntegerObservable
			Get
				Return _maxNrCasesGenerated
			End Get
		End Property

		Public ReadOnly Property MaxNrCasesCompleted() As IIntegerObservable
			Get
				Return _maxNrCasesCompleted
			End Get
		End Property
#End Region

#Region "Code"
		Public Sub New()

			' This call is required by the Windows.Forms Form Designer.
			InitializeComponent()

			' Must run after InitializeComponent, because the observers it registers write to the
			' designer-created controls.
			myInitialize()


		End Sub 'New

		Private Sub myInitialize()

			MaxNrCasesGenerated.AddObserver(AddressOf reflectMaxNrCasesGenerated)
			MaxNrCasesCompleted.AddObserver(AddressOf reflectMaxNrCasesCompleted)
			MaxTime.AddObserver(AddressOf reflectMaxTime)

		End Sub

		''' <summary>
		''' When the limit is defined, shows its value formatted with DoubleFormat and checks the
		''' radio button; otherwise it only unchecks, so the last number stays in the box.
		''' </summary>
		Private Sub reflectMaxTime()
			If MaxTime.IsDefined Then
				nudMaxTime.Text = MaxTime.Value.ToString(DoubleFormat)
				rbMaxTime.Checked = True
			Else
				rbMaxTime.Checked = False
			End If
		End Sub

		Private Sub reflectMaxNrCasesGenerated()
			If MaxNrCasesGenerated.IsDefined Then
				nudMaxNrCasesGenerated.Text = _
				   MaxNrCasesGenerated.Value.ToString(DoubleFormat)
				rbMaxNrCasesGenerated.Checked = True
			Else
				rbMaxNrCasesGenerated.Checked = False
			End If
		End Sub

		Private Sub reflectMaxNrCasesCompleted()
			If MaxNrCasesCompleted.IsDefined Then
				nudMaxNrCasesCompleted.Text = _
				   MaxNrCasesCompleted.Value.ToString(DoubleFormat)
				rbMaxNrCasesCompleted.Checked = True
			Else
				rbMaxNrCasesCompleted.Checked = False
			End If
		End Sub

		Private Sub rbMaxTime_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbMaxTime.CheckedChanged
			' The value is loaded from the up-down before IsDefined turns true, so the limit never
			' becomes active with an old value. Setting IsDefined updates the radio button to the
			' state it already has, so CheckedChanged is not raised again.
			If Not MaxTime.IsDefined Then MaxTime.Value = CDbl(nudMaxTime.Value)
			MaxTime.IsDefined = rbMaxTime.Checked
		End Sub

		Private Sub nudMaxTime_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMaxTime.ValueChanged
			' Edits in the box reach the observable only while this limit is selected.
			If MaxTime.IsDefined Then MaxTime.Value = CDbl(nudMaxTime.Value)
		End Sub

		Private Sub nudMaxTime_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles nudMaxTime.KeyUp
			' Keystrokes reuse the ValueChanged path, so typing also pushes the value.
			nudMaxTime_ValueChanged(sender, e)
		End Sub

		Private Sub cbMaxNrCasesGenerated_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbMaxNrCasesGenerated.CheckedChanged
			' CInt rounds to the nearest integer and takes the even one on ties, so 2.5 becomes 2
			' and 3.5 becomes 4.
			If Not MaxNrCasesGenerated.IsDefined Then MaxNrCasesGenerated.Value = _
			   CInt(nudMaxNrCasesGenerated.Value)
			MaxNrCasesGenerated.IsDefined = rbMaxNrCasesGenerated.Checked
		End Sub

		Private Sub nudMaxNrCasesGenerated_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudMaxNrCasesGenerated.ValueChanged
			If MaxNrCasesGenerated.IsDefined Then MaxNrCasesGenerated.Value = CInt(nudMaxNrCasesGenerated.Value)
		End Sub

		Private Sub nudMaxNrCasesGenerated_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles nudMaxNrCasesGenerated.KeyUp
			nudMaxNrCasesGenerated_ValueChanged(sender, e)
		End Sub

		Private Sub cbMaxNrCasesCompleted_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbMaxNrCasesCompleted.CheckedChanged
			' Same order as for maximum time: load the value first, then set IsDefined from the
			' radio button.
			If Not MaxNrCasesCompleted.IsDefined Then _
			   MaxNrCasesCompleted.Value = CInt(nudMaxNrCasesCompleted.Value)
			MaxNrCasesCompleted.IsDefined = rbMaxNrCasesCompleted.Checked
		End Sub

		Private Sub nudMaxNrCasesCompleted_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudMaxNrCasesCompleted.ValueChanged
			If MaxNrCasesCompleted.IsDefined Then MaxNrCasesCompleted.Value = _
			   CInt(nudMaxNrCasesCompleted.Value)
		End Sub

		Private Sub nudMaxNrCasesCompleted_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles nudMaxNrCasesCompleted.KeyUp
			nudMaxNrCasesCompleted_ValueChanged(sender, e)
		End Sub

		''' <summary>
		''' Does nothing, so a change in visibility does not resync the controls.
		''' </summary>
		Private Sub MaxSimulationCounts_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
		End Sub

#End Region

	End Class

End Namespace
