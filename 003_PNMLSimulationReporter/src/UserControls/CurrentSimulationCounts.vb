' Shows simulation progress in three labels: current time, cases generated and cases completed.
' Callers write through the three observable properties, and the reflect methods, registered as
' observers during construction, copy each defined value into its label.
Imports PNMLUtilities

Namespace UserControls
Public Class CurrentSimulationCounts

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        myInitialize()

    End Sub

#Region "Initialization"

    ''' <summary>
    ''' Runs after InitializeComponent, so the labels that the reflect methods write already exist
    ''' when they are registered. The backing observables come from field initializers, which run
    ''' before the constructor body.
    ''' </summary>
    Private Sub myInitialize()
        CurrentNrCasesGenerated.AddObserver(AddressOf reflectCurrentNrCasesGenerated)
        CurrentNrCasesCompleted.AddObserver(AddressOf reflectCurrentNrCasesCompleted)
        CurrentTime.AddObserver(AddressOf reflectCurrentTime)
    End Sub

#End Region

#Region "interface to Simulation Cases"
    ''' <summary>
    ''' Each backing observable starts at zero and is reached from outside only through its
    ''' interface-typed property.
    ''' </summary>
    Private _currentTime As New DoubleObservable(0.0)
    Public ReadOnly Property CurrentTime() As IDoubleObservable
        Get
            Return _currentTime
        End Get
    End Property
    Private _currentNrCasesGenerated As New IntegerObservable(0)
    Public ReadOnly Property CurrentNrCasesGenerated() As IIntegerObservable
        Get
            Return _currentNrCasesGenerated
        End Get
    End Property
    Private _currentNrCasesCompleted As New IntegerObservable(0)
    Public ReadOnly Property CurrentNrCasesCompleted() As IIntegerObservable
        Get
            Return _currentNrCasesCompleted
        End Get
    End Property
#End Region

#Region "Reflect"
    ''' <summary>
    ''' An undefined value leaves the label showing its previous text.
    ''' </summary>
    Private Sub reflectCurrentTime()
        If CurrentTime.IsDefined Then
            lbNow.Text = CurrentTime.Value.ToString(DoubleFormat)
        End If
    End Sub
    Private Sub reflectCurrentNrCasesGenerated()
        If CurrentNrCasesGenerated.IsDefined Then
            lbNrCasesGenerated.Text = CurrentNrCasesGenerated.Value.ToString(DoubleFormat)
        End If
    End Sub
    Private Sub reflectCurrentNrCasesCompleted()
        If CurrentNrCasesCompleted.IsDefined Then
            lbNrCasesCompleted.Text = CurrentNrCasesCompleted.Value.ToString(DoubleFormat)
        End If
    End Sub
#End Region

End Class
End Namespace
