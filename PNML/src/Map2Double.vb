' A map from any object to a number, reading a default value for keys it has not been given.
Namespace PNML

    ''' <summary>
    ''' The operator that ElementWise applies to a pair of values, one taken from each map;
    ''' AddDouble and SubtractDouble below fit it.
    ''' </summary>
    Public Delegate Function DoubleOperator(ByVal x As Double, ByVal y As Double) As Double

    Public Interface IMap2Double
        Default Property Item(ByVal key As Object) As Double
        ReadOnly Property Domain As IEnumerable
        Function Clone() As IMap2Double
        Function ElementWise(ByVal op As DoubleOperator, ByVal other As IMap2Double) As IMap2Double
    End Interface

    Public Class Map2Double
        Implements IMap2Double

        Private _default As Double
        ''' <summary>
        ''' Holds only the keys that have been set. Keys match through the Hashtable's Equals and
        ''' GetHashCode, so two distinct objects are two keys unless their type overrides those.
        ''' </summary>
        Private _values As New Hashtable()

        Public Sub New(ByVal defaultValue As Double)
            _default = defaultValue
        End Sub

        Default Public Property Item(ByVal key As Object) As Double Implements IMap2Double.Item
            Get
                ' Reading a missing key gives the default but stores nothing, so it does not grow
                ' the Domain.
                If _values.ContainsKey(key) Then Return CDbl(_values(key))
                Return _default
            End Get
            Set(ByVal value As Double)
                ' Setting a key adds it to the Domain even when the value equals the default.
                _values(key) = value
            End Set
        End Property

        ''' <summary>The keys that have been given a value.</summary>
        Public ReadOnly Property Domain As IEnumerable Implements IMap2Double.Domain
            Get
                ' Returns a copy of the keys, so a caller may set values while looping over it.
                Return New ArrayList(_values.Keys)
            End Get
        End Property

        Public Function Clone() As IMap2Double Implements IMap2Double.Clone
            Dim result As New Map2Double(_default)
            For Each key As Object In _values.Keys
                result._values(key) = _values(key)
            Next
            Return result
        End Function

        ''' <summary>Applies op to the values of both maps on the union of their domains.</summary>
        Public Function ElementWise(ByVal op As DoubleOperator, ByVal other As IMap2Double) As IMap2Double Implements IMap2Double.ElementWise
            ' The result's default is op applied to both defaults. The other map's default is read
            ' through a new Object, which no Map2Double has as a key. Example with SubtractDouble:
            ' defaults 0 and 2 give -2, and a key set to 5 only in the other map gives 0 - 5 = -5.
            Dim result As New Map2Double(op(_default, other.Item(New Object())))
            For Each key As Object In Domain
                result(key) = op(Item(key), other(key))
            Next
            ' A key in both domains is written twice, with the same value both times.
            For Each key As Object In other.Domain
                result(key) = op(Item(key), other(key))
            Next
            Return result
        End Function

        Public Shared Function AddDouble(ByVal x As Double, ByVal y As Double) As Double
            Return x + y
        End Function

        Public Shared Function SubtractDouble(ByVal x As Double, ByVal y As Double) As Double
            Return x - y
        End Function
    End Class

End Namespace
