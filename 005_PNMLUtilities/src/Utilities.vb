' Gathers contracts and small helpers used across the library: undo and restore interfaces,
' uniform random generators that feed gamma and Erlang sampling, an observer list and message
' loggers. GammaDistribution stores a shape and a scale and converts between them and the mean and
' deviation that callers set. Its Random property draws a sample from whatever uniform generator
' is passed in. Observatory is the notification list used by the observable values, and
' ErrorLogger pairs an error log with a separate non-fatal log.
#Region "Application Actions"
''' <summary>
''' Provides access to the Undo/Redo functionality of an underlying item
''' </summary>
Public Interface IUndoManager

    ReadOnly Property CanUndo() As Boolean
    ReadOnly Property CanRedo() As Boolean

    Sub Undo()
    Sub Redo()
    Sub UndoAll()
    Sub RedoAll()
    Sub ToUndo()
    Sub UntoUndo()
    Sub Clear()

End Interface

''' <summary>
''' Allows easy implementation of Undo/Redo facilities
''' </summary>
Public Interface IRestorable

    ''' <summary>
    ''' Returns a value that is getting consumed by <see cref="Restore">Restore</see>
    ''' </summary>
    Function Backup() As Object
    ''' <summary>
    ''' Reinstantiates an internal state from a previous value yielded by <see cref="Backup">Backup</see>  
    ''' </summary>
    ''' <param name="backup">A previously generated value by <see cref="Backup">Backup</see></param>
    Sub Restore(ByVal backup As Object)

End Interface
#End Region

#Region "Statistical object facilities"
''' <summary>
''' Defines the interface to the most basic uniform(0,1) generator
''' </summary>
Public Interface IUniform01RandomGenerator
    ReadOnly Property [Next]() As Integer
    ReadOnly Property NextDouble() As Double
End Interface

''' <summary>
''' Defines the interface to a seedable basic uniform(0,1) generator
''' </summary>
Public Interface ISeedableUniform01RandomGenerator
    Inherits IUniform01RandomGenerator
    Property Seed() As Integer
End Interface

''' <summary>
''' Uniform01 pseudo-random number generator (internally the Random class) (objectified)
''' </summary>
Public Class Uniform01RandomGenerator
    Implements IUniform01RandomGenerator

    Private _rg As New Random()

    ''' <summary>
    ''' Replaces the underlying Random, so the sequence restarts from the given seed, and the
    ''' same seed gives the same sequence.
    ''' </summary>
    Protected Sub SetSeed(ByVal seed As Integer)
        _rg = New Random(seed)
    End Sub

    ''' <summary>
    ''' Implemented privately, so Next and NextDouble are reachable only through the interface,
    ''' for example as the generator argument of GammaDistribution.Random.
    ''' </summary>
    Private ReadOnly Property [Next]() As Integer Implements IUniform01RandomGenerator.Next
        Get
            Return _rg.Next
        End Get
    End Property

    Private ReadOnly Property NextDouble() As Double Implements IUniform01RandomGenerator.NextDouble
        Get
            Return _rg.NextDouble
        End Get
    End Property
End Class

''' <summary>
''' Extends the uniform(0,1) pseudo-random number generator by typifying a seed property (objectified)
''' </summary>
Public Class SeedableUniform01RandomGenerator
    Inherits Uniform01RandomGenerator
    Implements ISeedableUniform01RandomGenerator

    Sub New(ByVal seed As Integer)
        ' MyClass.New runs the parameterless constructor first, and then the newly seeded
        ' Random replaces the base class's unseeded one.
        MyClass.New()
        SetSeed(seed)
        _seed = seed
    End Sub

    Sub New()
        ' Seed reads back _seed, which is still 0 here, so an instance built this way reports
        ' Seed 0 while drawing from the unseeded Random created by the base class.
        _seed = Seed
    End Sub


    Private _seed As Integer

    Public Property Seed() As Integer Implements ISeedableUniform01RandomGenerator.Seed
        Get
            Return _seed
        End Get
        Set(ByVal value As Integer)
            SetSeed(value)
            _seed = value
        End Set
    End Property
End Class

''' <summary>
''' Represents a probability distribution with a certain mean and deviation
''' and a random method of generating indicative values. (objectified)
''' </summary>
Public Interface IProbabilityDistribution
    Property Mean() As Double
    Property Deviation() As Double
End Interface

''' <summary>
''' The gamma distribution (GammaDeviate(NrExponentialDraws, ExponentialMean))
''' </summary>
''' <remarks>
''' Calculations are based on GammaDeviate(NrExponentialDraws, ExponentialMean) 
''' and DevroyeGammaDeviate([NrExponentialDraws])
''' </remarks>
Public Class GammaDistribution
    Implements IProbabilityDistribution

    ''' <summary>
    ''' Shape and scale of the gamma: Mean is their product and Deviation is the square root of
    ''' the shape times the scale. A shape of 0 stands for a fixed value, where Mean equals the
    ''' scale and Deviation is 0.
    ''' </summary>
    Private _exponentialMean, _nrExponentialDraws As Double

    ''' <summary>
    ''' Starts as the fixed value 1: the Mean setter finds shape 0 and stores 1 as the scale,
    ''' and Deviation is already 0, so its setter returns at once.
    ''' </summary>
    Public Sub New()
        Mean = 1
        Deviation = 0
    End Sub

    Public Overridable Property NrExponentialDraws() As Double
        Get
            Return _nrExponentialDraws
        End Get
        Set(ByVal value As Double)
            ' With a zero scale the shape is held at 0, so a shape can only be raised after a
            ' positive scale is set; negative shapes become 0.
            If Me.ExponentialMean = 0 Then
                _nrExponentialDraws = 0
            Else
                If value < 0 Then value = 0
                _nrExponentialDraws = value
            End If
        End Set
    End Property
    Public Overridable Property ExponentialMean() As Double
        Get
            Return _exponentialMean
        End Get
        Set(ByVal value As Double)
            ' Zero or negative scales become 0 and also reset the shape, which turns the
            ' distribution into the fixed value 0.
            If value <= 0 Then value = 0
            _exponentialMean = value
            If _exponentialMean = 0 Then _
                _nrExponentialDraws = 0
        End Set
    End Property

    Public Property Mean() As Double Implements IProbabilityDistribution.Mean
        Get
            If Me.NrExponentialDraws = 0 Then Return Me.ExponentialMean
            Dim result As Double
            Try
                result = ExponentialMean * NrExponentialDraws
            Catch exc As OverflowException
                result = Double.PositiveInfinity
            End Try
            Return result
        End Get
        Set(ByVal value As Double)
            If value < 0 Then value = 0
            If Mean = value Then Return
            ' A fixed distribution only moves its value. Otherwise the scale is rescaled for
            ' the new mean and the old deviation is reapplied, which recomputes both scale and
            ' shape. Example: shape 4, scale 2 (mean 8, deviation 4); setting Mean 10 gives
            ' scale 2.5, and then Deviation 4 sets scale 16/10=1.6 and shape (4/1.6)^2=6.25.
            If NrExponentialDraws = 0 Then
                ExponentialMean = value
            Else
                Dim dev As Double = Deviation
                Try
                    ExponentialMean = value / NrExponentialDraws
                Catch exc As OverflowException
                    ExponentialMean = value
                End Try
                Deviation = dev
            End If
        End Set
    End Property

    Public Property Deviation() As Double Implements IProbabilityDistribution.Deviation
        Get
            Return Math.Sqrt(NrExponentialDraws) * ExponentialMean
        End Get
        Set(ByVal value As Double)
            If value < 0 Then value = 0
            If Deviation = value Then Return
            ' A zero deviation keeps the current mean as a fixed value: the shape drops to 0
            ' and the mean is written back as the scale.
            If value = 0 Then
                Dim m As Double = Mean
                NrExponentialDraws = 0
                Mean = m
                Return
            End If
            ' With a zero scale the mean is 0 and no deviation can be held, so the
            ' distribution stays fixed at 0.
            If ExponentialMean = 0 Then
                NrExponentialDraws = 0
            Else
                Try
                    ' Solves mean = shape*scale and deviation = sqrt(shape)*scale, giving
                    ' scale = deviation^2/mean and shape = (deviation/scale)^2. Example: mean
                    ' 1 and deviation 0.5 give scale 0.25 and shape 4.
                    ExponentialMean = value ^ 2 / Mean
                Catch exc As OverflowException
                    ExponentialMean = Double.PositiveInfinity
                End Try
                Try
                    NrExponentialDraws = (value / ExponentialMean) ^ 2
                Catch exc As Exception
                    ' Any exception from the overridable shape setter, such as a value too
                    ' large for ErlangDistribution to convert, leaves the shape at 0.
                    NrExponentialDraws = 0
                End Try
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property Random(ByVal gen As IUniform01RandomGenerator) As Double
        Get
            ' A fixed distribution returns its mean without drawing. Otherwise Mean/shape
            ' equals the scale, so the result is a unit-scale gamma draw of the current shape
            ' stretched by the scale; any exception during the draw falls back to the mean.
            If Deviation = 0 Then Return Mean
            Dim tmp As Double
            Try
                tmp = Mean * unScaledRandomDevroyeGamma(NrExponentialDraws, gen) / NrExponentialDraws
            Catch exc As Exception
                tmp = Mean
            End Try
            Return tmp
        End Get
    End Property

    Private Shared Function unscaledRandomErlang(ByVal draws As Integer, _
                                                 ByVal gen As IUniform01RandomGenerator) As Double
        ' Adds up exponential(1) values, each -ln(1-U). Using 1-U keeps the argument in (0,1]
        ' because NextDouble stays below 1, so the log is finite; zero or negative counts
        ' return 0.
        Dim sum As Double = 0
        For i As Integer = 1 To draws
            sum -= Math.Log(1 - gen.NextDouble)
        Next
        Return sum
    End Function

    ' Based on Devroye(1986), chapter IX, rejection algorithms for the gamma distribution.
    Private Shared Function unScaledRandomDevroyeGamma(ByVal draws As Double, _
                                                       ByVal gen As IUniform01RandomGenerator) As Double
        Dim a As Double = draws
        If a = 0 Then Return 0
        ' For shapes up to 1, pairs are drawn until b+c <= 1, and the accepted b is multiplied
        ' by a shape-2 draw from the branch below. At shape exactly 1 the exponent 1/(1-a) is
        ' infinite, so c is 0 and the first pair is kept.
        If a <= 1 Then
            Dim u, v, b, c As Double
            Do
                u = gen.NextDouble
                v = gen.NextDouble
                b = u ^ (1 / a)
                c = v ^ (1 / (1 - a))
            Loop Until b + c <= 1
            Return b * unScaledRandomDevroyeGamma(2, gen)
        Else
            ' For shapes above 1, each round builds a candidate x = (a-1)+y from two uniforms
            ' and discards it when negative. A candidate is accepted by the cheap bound first
            ' and the exact log comparison second, and rejected rounds repeat.
            Dim _
                b As Double = a - 1, _
                c As Double = 3 * a - 0.75, _
                u, _
                v, _
                w, _
                y, _
                z, _
                x As Double
            Do
                u = gen.NextDouble
                v = gen.NextDouble
                w = u * (1 - u)
                y = Math.Sqrt(c / w) * (u - 0.5)
                x = b + y
                If (x >= 0) Then
                    z = 64 * w ^ 3 * v ^ 2
                    If z <= 1 - (2 * y ^ 2 / x) _
                        OrElse Math.Log(z) <= 2 * (b * Math.Log(x / b) - y) _
                        Then Return x
                End If
            Loop
        End If
    End Function

End Class

''' <summary>
''' The Erlang distribution. Only integer shapes make gamma into Erlang.
''' </summary>
Public Class ErlangDistribution
    Inherits GammaDistribution

    Sub New()
    End Sub
    Public Overrides Property NrExponentialDraws() As Double
        Get
            Return MyBase.NrExponentialDraws
        End Get
        Set(ByVal value As Double)
            ' Shapes are rounded to whole numbers with Convert.ToInt32, which rounds halves to
            ' even (2.5 becomes 2) and throws outside the Int32 range. The Deviation setter
            ' computes a fractional shape, so results land near the requested values: mean 1
            ' with deviation 0.6 gives scale 0.36 and shape 2.78, rounded to 3, so the mean
            ' then reads 1.08. A positive shape that would round to 0, the fixed value, becomes
            ' 1 with the scale multiplied by the shape, so the mean stays as it was.
            If value > 0 AndAlso Convert.ToInt32(value) = 0 Then
                ExponentialMean *= value
                value = 1
            End If
            MyBase.NrExponentialDraws = Convert.ToInt32(value)
        End Set
    End Property
End Class
#End Region

Public Delegate Sub ObserverDelegate()

Public Delegate Function Predicate() As Boolean

''' <summary>
''' Keeps a set of observers and notifies them of changes.
''' </summary>
Public Class Observatory
    Private _observers As New ArrayList

    Sub New()
    End Sub

    ''' <summary>
    ''' Null delegates are ignored, and duplicates are found by delegate equality, so
    ''' registering the same method on the same target twice still notifies it only once.
    ''' </summary>
    Public Sub OnChange(ByVal obs As ObserverDelegate)
        If obs IsNot Nothing AndAlso Not _observers.Contains(obs) Then
            _observers.Add(obs)
        End If
    End Sub

    Public Sub Notify()
        Dim obs As ObserverDelegate
        ' Iterating over a copy lets an observer register further observers during
        ' notification without breaking the loop; observers added then are first called on the
        ' next Notify.
        For Each obs In CType(_observers.Clone(), ArrayList)
            obs.Invoke()
        Next
    End Sub

    ''' <summary>
    ''' The copy holds the same delegates, but the two lists are independent afterwards:
    ''' observers added to one are not seen by the other.
    ''' </summary>
    Public Function Clone() As Observatory
        Dim rv As New Observatory
        Dim obs As ObserverDelegate
        For Each obs In _observers
            rv._observers.Add(obs)
        Next
        Return rv
    End Function
End Class


Public Class StringLogger
    Private _msgs As New Specialized.StringCollection, _activity As String

    Public ReadOnly Property Activity() As String
        Get
            Return _activity
        End Get
    End Property

    Sub New(ByVal activity As String)
        _activity = activity
    End Sub

    Sub Log(ByVal msg As String)
        _msgs.Add(msg)
    End Sub

    Public ReadOnly Property Logs() As IEnumerable
        Get
            Return _msgs
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _msgs.Count
        End Get
    End Property

    Default Public ReadOnly Property JoinedLogs(ByVal terminator As String) As String
        Get
            ' Every message, the last one included, is followed by the terminator. Messages a
            ' and b with ';' give 'a;b;', and an empty log gives an empty string.
            Dim result As String = ""
            Dim msg As String
            For Each msg In _msgs
                result &= msg & terminator
            Next
            Return result
        End Get
    End Property


End Class
Public Class ErrorLogger
    Inherits StringLogger

    ''' <summary>
    ''' Separate log for non-fatal messages that shares the activity name; messages logged
    ''' directly on this instance form the main log.
    ''' </summary>
    Private _warnings As StringLogger

    Public ReadOnly Property NonFatal() As StringLogger
        Get
            Return _warnings
        End Get
    End Property

    Sub New(ByVal activity As String)
        MyBase.New(activity)
        _warnings = New StringLogger(activity)
    End Sub

End Class
