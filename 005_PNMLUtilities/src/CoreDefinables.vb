' Provides definable values that start undefined at a default and become defined when a value is
' assigned. The observable variants also notify registered observers whenever the value or its
' defined state changes. The integer, double and boolean versions share one pattern: a simple
' class stores the value, default and defined flag, and an observable subclass adds an Observatory
' and calls Notify after each effective change. Clones copy the value, defined state and current
' observer list into a new instance, and LtdDoubleObservable wraps another observable double and
' clamps every assigned value into a fixed range.
#Region "Interfaces"

Public Interface IDoubleDefinable
    Property IsDefined() As Boolean
    Property Value() As Double
End Interface

''' <summary>
''' Defines the interface to an observable Double
''' </summary>
Public Interface IDoubleObservable
    Inherits IDoubleDefinable
    Sub AddObserver(ByVal obs As ObserverDelegate)
    Function Clone() As IDoubleObservable
End Interface

Public Interface IIntegerDefinable
    Property IsDefined() As Boolean
    Property Value() As Integer

End Interface
''' <summary>
''' Defines the interface to an observable integer
''' </summary>
Public Interface IIntegerObservable
    Inherits IIntegerDefinable

    Sub AddObserver(ByVal obs As ObserverDelegate)
    Function Clone() As IIntegerObservable
End Interface

''' <summary>
''' Represents a double-valued observable whose definition is subject to certain limits
''' </summary>
Public Class LtdDoubleObservable
    Implements IDoubleObservable

    ''' <summary>
    ''' _doble is the wrapped observable that owns the value, the defined flag and the
    ''' observers; _min and _max are the clamp bounds.
    ''' </summary>
    Private _doble As IDoubleObservable, _min, _max As Double

    Sub New(ByVal doble As IDoubleObservable, ByVal minimum As Double, ByVal maximum As Double)
        _doble = doble
        _min = minimum
        _max = maximum
        ' Reassigning the current value pushes it through the clamp, so a defined wrapped
        ' value outside the range is pulled in at construction. This uses the wrapped Value
        ' setter, which notifies when anything changes; an undefined value stays undefined.
        If IsDefined Then Value = Value
    End Sub

    Public Property IsDefined() As Boolean Implements IDoubleDefinable.IsDefined
        Get
            Return _doble.IsDefined
        End Get
        Set(ByVal value As Boolean)
            _doble.IsDefined = value
        End Set
    End Property

    Public Property Value() As Double Implements IDoubleDefinable.Value
        Get
            ' Clamped here as well, since a change of the defined flag resets the wrapped value
            ' to its own default, which may lie outside the range.
            Return clamp(_doble.Value)
        End Get
        Set(ByVal value As Double)
            _doble.Value = clamp(value)
        End Set
    End Property

    Private Function clamp(ByVal value As Double) As Double
        ' Example with range 0 to 1: 1.5 becomes 1 and -2 becomes 0; if the minimum
        ' exceeds the maximum, every value becomes the maximum.
        Return Math.Min(Math.Max(value, _min), _max)
    End Function

    Public Sub AddObserver(ByVal obs As ObserverDelegate) Implements IDoubleObservable.AddObserver
        _doble.AddObserver(obs)
    End Sub

    Public Function Clone() As IDoubleObservable Implements IDoubleObservable.Clone
        ' The clone wraps a clone of the inner value, so the copies keep separate values but
        ' share the observers registered so far.
        Return New LtdDoubleObservable(_doble.Clone, _min, _max)
    End Function

End Class

#End Region

#Region "Classes"

#Region "Integers"
Public MustInherit Class IntegerDefinable
    Implements IIntegerDefinable

    Public MustOverride Property IsDefined() As Boolean Implements IIntegerDefinable.IsDefined
    Public MustOverride Property Value() As Integer Implements IIntegerDefinable.Value
End Class

''' <summary>
''' Represents a definable integer. 
''' </summary>
''' <remarks>
''' Initially set to the default value and undefined.
''' </remarks>
Public Class SimpleIntegerDefinable
    Inherits IntegerDefinable

    ''' <summary>
    ''' _default is the value restored whenever the defined state changes, and _value is the
    ''' current value.
    ''' </summary>
    Private _
        _value, _default As Integer, _
        _isDefined As Boolean

    ''' <summary>
    ''' Instantiates common integer properties.
    ''' </summary>
    ''' <param name="defaultValue">The default value for this instance.</param>
    ''' <remarks>The instance is initially undefined.</remarks>
    Sub New(ByVal defaultValue As Integer)
        _default = defaultValue
        _value = defaultValue
        _isDefined = False
    End Sub

    ''' <summary>
    ''' The value is defined</summary>
    ''' <value>TRUE when the value has been asigned, FALSE otherwise</value>
    Public Overrides Property IsDefined() As Boolean
        Get
            Return _isDefined
        End Get
        Set(ByVal value As Boolean)
            ' Any real change of the defined flag, in either direction, puts the value back to
            ' the default. Example: default 5 and Value 7, then IsDefined False gives
            ' undefined 5, and IsDefined True then gives defined 5.
            If _isDefined = value Then Exit Property
            _isDefined = value
            _value = _default
        End Set
    End Property

    ''' <summary>
    ''' The value of the IntegerDefinable</summary>
    ''' <value>The eventually defined current value of the Definable</value>
    ''' <remarks>Assigning a value to the property defines the Definable</remarks>
    Public Overrides Property Value() As Integer
        Get
            Return _value
        End Get
        Set(ByVal value As Integer)
            ' Assigning always defines the value, even when it equals the default.
            _isDefined = True
            _value = value
        End Set
    End Property
End Class

''' <summary>
''' Adds notification to SimpleIntegerDefinable: the base class keeps the value and flag, and
''' this class decides when observers hear of a change.
''' </summary>
Public Class IntegerObservable
    Inherits SimpleIntegerDefinable
    Implements IIntegerObservable

    ''' <summary>
    ''' Notification list owned by this instance; clones receive a copy of it.
    ''' </summary>
    Private _observers As New Observatory

    Public Sub New(ByVal defaultValue As Integer)
        MyBase.New(defaultValue)
    End Sub

    ''' <summary>
    ''' Attaches an observer to the current instance(s). 
    ''' The observer gets notified whenever this instance or one of its copies
    ''' modifies the mutable state.
    ''' </summary>
    ''' <param name="obs">The observer to notify when the mutable state changes.</param>
    Public Sub AddObserver(ByVal obs As ObserverDelegate) Implements IIntegerObservable.AddObserver
        _observers.OnChange(obs)
    End Sub

    ''' <summary>
    ''' The value is defined</summary>
    ''' <value>TRUE when the value has been asigned, FALSE otherwise</value>
    Public Overrides Property IsDefined() As Boolean
        Get
            Return MyBase.IsDefined
        End Get
        Set(ByVal value As Boolean)
            ' Observers hear only actual changes of the flag, and the base setter then resets
            ' the value to the default.
            If MyBase.IsDefined = value Then Return
            MyBase.IsDefined = value
            _observers.Notify()
        End Set
    End Property

    ''' <summary>
    ''' The value of the IntegerDefinable</summary>
    ''' <value>The eventually defined current value of the Definable</value>
    ''' <remarks>Assigning a value to the property defines the Definable</remarks>
    Public Overrides Property Value() As Integer
        Get
            Return MyBase.Value
        End Get
        Set(ByVal value As Integer)
            ' The early return skips notification only when the value is already defined and
            ' equal. Otherwise MyBase.Value stores and defines it, so the check below finds it
            ' defined and the Notify branch runs; each effective assignment, including one
            ' that defines an undefined value, notifies once.
            If MyBase.IsDefined AndAlso (MyBase.Value = value) Then Return
            MyBase.Value = value
            If Not MyBase.IsDefined Then
                MyBase.IsDefined = True
            Else
                _observers.Notify()
            End If
        End Set
    End Property

    Public Function Clone() As IIntegerObservable Implements IIntegerObservable.Clone
        ' The clone's default is this instance's current value, not its original default, so
        ' undefining the clone later resets it to that value.
        Dim rv As New IntegerObservable(Me.Value)
        ' IsDefined is set while the clone still has its own empty Observatory, so this step
        ' notifies no one, and copying the observers afterwards keeps it that way.
        rv.IsDefined = Me.IsDefined
        rv._observers = _observers.Clone()
        Return rv
    End Function
End Class
#End Region

#Region "Doubles"
''' <summary>
''' Represents a definable double. 
''' </summary>
''' <remarks>
''' Initially set to the default value and undefined.
''' </remarks>
Public MustInherit Class DoubleDefinable
    Implements IDoubleDefinable

    Public MustOverride Property IsDefined() As Boolean Implements IDoubleDefinable.IsDefined

    Public MustOverride Property Value() As Double Implements IDoubleDefinable.Value
End Class

Public Class SimpleDoubleDefinable
    Inherits DoubleDefinable

    ''' <summary>
    ''' Same layout and rules as SimpleIntegerDefinable, for doubles: a change of the defined
    ''' flag resets to the default, and assigning a value defines it.
    ''' </summary>
    Private _value, _default As Double, _isDefined As Boolean

    ''' <summary>
    ''' Instantiates common double properties
    ''' </summary>
    ''' <param name="defaultValue">The default value for this instance.</param>
    ''' <remarks>The instance is initially undefined.</remarks>
    Sub New(ByVal defaultValue As Double)
        _default = defaultValue
        _value = defaultValue
        _isDefined = False
    End Sub

    ''' <summary>
    ''' The value is defined</summary>
    ''' <value>TRUE when the value has been asigned, FALSE otherwise</value>
    Public Overrides Property IsDefined() As Boolean
        Get
            Return _isDefined
        End Get
        Set(ByVal value As Boolean)
            If _isDefined = value Then Exit Property
            _isDefined = value
            _value = _default
        End Set
    End Property

    ''' <summary>
    ''' The value of the DoubleDefinable</summary>
    ''' <value>The eventually defined current value of the Definable</value>
    ''' <remarks>Assigning a value to the property defines the Definable</remarks>
    Public Overrides Property Value() As Double
        Get
            Return _value
        End Get
        Set(ByVal value As Double)
            _isDefined = True
            _value = value
        End Set
    End Property
End Class

Public Class DoubleObservable
    Inherits SimpleDoubleDefinable
    Implements IDoubleObservable

    Private _observers As New Observatory

    Public Sub New(ByVal defaultValue As Double)
        MyBase.New(defaultValue)
    End Sub

    ''' <summary>
    ''' Attaches an observer to the current instance(s). 
    ''' The observer gets notified whenever this instance or one of its copies
    ''' modifies the mutable state.
    ''' </summary>
    ''' <param name="obs">The observer to notify when the mutable state changes.</param>
    Public Sub AddObserver(ByVal obs As ObserverDelegate) Implements IDoubleObservable.AddObserver
        _observers.OnChange(obs)
    End Sub

    ''' <summary>
    ''' The value is defined</summary>
    ''' <value>TRUE when the value has been asigned, FALSE otherwise</value>
    Public Overrides Property IsDefined() As Boolean
        Get
            Return MyBase.IsDefined
        End Get
        Set(ByVal value As Boolean)
            If MyBase.IsDefined = value Then Exit Property
            MyBase.IsDefined = value
            _observers.Notify()
        End Set
    End Property

    ''' <summary>
    ''' The value of the DoubleDefinable</summary>
    ''' <value>The eventually defined current value of the Definable</value>
    ''' <remarks>Assigning a value to the property defines the Definable</remarks>
    Public Overrides Property Value() As Double
        Get
            Return MyBase.Value
        End Get
        Set(ByVal value As Double)
            ' Same notification rules as IntegerObservable: an equal assignment to a defined
            ' value is silent, and every other assignment or flag change notifies once.
            If MyBase.IsDefined AndAlso (MyBase.Value = value) Then Return
            MyBase.Value = value
            If Not MyBase.IsDefined Then
                MyBase.IsDefined = True
            Else
                _observers.Notify()
            End If
        End Set
    End Property

    Public Function Clone() As IDoubleObservable Implements IDoubleObservable.Clone
        ' As with integers, the clone uses the current value as its default and takes the
        ' observers only after IsDefined is copied, so cloning notifies no one.
        Dim rv As New DoubleObservable(Me.Value)
        rv.IsDefined = Me.IsDefined
        rv._observers = _observers.Clone()
        Return rv
    End Function
End Class


#End Region

#Region "Booleans"
''' <summary>
''' Represents a definable boolean. Initially set to the default value and undefined.
''' </summary>
Public MustInherit Class BooleanDefinable

    ''' <summary>
    ''' Unlike the integer and double bases, BooleanDefinable implements no interface, so
    ''' boolean values are used through these classes directly.
    ''' </summary>
    Public MustOverride Property IsDefined() As Boolean

    Public MustOverride Property Value() As Boolean

End Class

''' <summary>
''' Represents a definable boolean. 
''' </summary>
''' <remarks>
''' Initially set to the default value and undefined.
''' </remarks>
Public Class SimpleBooleanDefinable
    Inherits BooleanDefinable

    Private _value, _default As Boolean, _isDefined As Boolean
    ''' <summary>
    ''' Instantiates common boolean properties
    ''' </summary>
    ''' <param name="defaultValue">The default value for this instance.</param>
    ''' <remarks>The instance is initially undefined.</remarks>
    Sub New(ByVal defaultValue As Boolean)
        _default = defaultValue
        _value = defaultValue
        _isDefined = False
    End Sub

    ''' <summary>
    ''' The value is defined</summary>
    ''' <value>TRUE when the value has been asigned, FALSE otherwise</value>
    Public Overrides Property IsDefined() As Boolean
        Get
            Return _isDefined
        End Get
        Set(ByVal value As Boolean)
            If _isDefined = value Then Exit Property
            _isDefined = value
            _value = _default
        End Set
    End Property

    ''' <summary>
    ''' The value of the BooleanDefinable</summary>
    ''' <value>The eventually defined current value of the Definable</value>
    ''' <remarks>Assigning a value to the property defines the Definable</remarks>
    Public Overrides Property Value() As Boolean
        Get
            Return _value
        End Get
        Set(ByVal value As Boolean)
            _isDefined = True
            _value = value
        End Set
    End Property
End Class

''' <summary>
''' Offers AddObserver and Clone like the other observables but without an interface, and its
''' Clone returns the concrete type.
''' </summary>
Public Class BooleanObservable
    Inherits SimpleBooleanDefinable

    Private _observers As New Observatory

    Public Sub New(ByVal defaultValue As Boolean)
        MyBase.New(defaultValue)
    End Sub

    ''' <summary>
    ''' Attaches an observer to the current instance(s). 
    ''' The observer gets notified whenever this instance or one of its copies
    ''' modifies the mutable state.
    ''' </summary>
    ''' <param name="obs">The observer to notify when the mutable state changes.</param>
    Public Sub AddObserver(ByVal obs As ObserverDelegate)
        _observers.OnChange(obs)
    End Sub

    ''' <summary>
    ''' The value is defined</summary>
    ''' <value>TRUE when the value has been asigned, FALSE otherwise</value>
    Public Overrides Property IsDefined() As Boolean
        Get
            Return MyBase.IsDefined
        End Get
        Set(ByVal value As Boolean)
            If MyBase.IsDefined = value Then Exit Property
            MyBase.IsDefined = value
            _observers.Notify()
        End Set
    End Property

    ''' <summary>
    ''' The value of the BooleanDefinable</summary>
    ''' <value>The eventually defined current value of the Definable</value>
    ''' <remarks>Assigning a value to the property defines the Definable</remarks>
    Public Overrides Property Value() As Boolean
        Get
            Return MyBase.Value
        End Get
        Set(ByVal value As Boolean)
            ' Same rule as the integer and double setters: only an assignment that changes a
            ' defined value, or defines an undefined one, notifies.
            If MyBase.IsDefined AndAlso (MyBase.Value = value) Then Return
            MyBase.Value = value
            If Not MyBase.IsDefined Then
                MyBase.IsDefined = True
            Else
                _observers.Notify()
            End If
        End Set
    End Property

    Function Clone() As BooleanObservable
        ' The With initializer sets IsDefined on the new instance before its observers are
        ' copied on the next line, so, as in the other clones, nothing is notified.
        Dim rv As New BooleanObservable(Me.Value) With {.IsDefined = Me.IsDefined}
        rv._observers = _observers.Clone()
        Return rv
    End Function

End Class

#End Region

#End Region
