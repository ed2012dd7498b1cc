' Keeps a list of snapshots taken from one restorable object and moves an index through it to undo
' and redo changes. A wrapper class forwards every call to another undo manager and reports
' availability changes and restorations through two callbacks. Callers take a snapshot with ToUndo
' before each change, and the first Undo after that also stores the current state at the end of
' the list. From then on, the entry just after the index is the state now applied, entries at or
' below the index are undo targets, and later entries are redo targets.
''' <summary>
''' Helper class. Provides undo/redo functionality if the underlying object supports state preservation
''' </summary>
''' <remarks>
''' Stands for UndoManager &lt; IRestorable
''' </remarks>
Public Class UndoManager
    Implements IUndoManager

    ''' <summary>
    ''' _toNextUndoResult is the index of the state the next Undo would restore, or -1 when nothing
    ''' can be undone, which is also its value for an empty list.
    ''' </summary>
    Private _
        _previousStates As New ArrayList, _
        _toNextUndoResult As Integer = -1, _
        _currentState As IRestorable

    ''' <summary>
    ''' Initializes the instance for a given restorable instance
    ''' </summary>
    ''' <param name="cs">An observable instance</param>
    Sub New(ByVal cs As IRestorable)
        _currentState = cs
    End Sub

    ''' <summary>
    ''' Clears all undo/redo states
    ''' </summary>
    Public Sub Clear() Implements IUndoManager.Clear
        _previousStates.Clear()
        _toNextUndoResult = -1
    End Sub

    ''' <summary>
    ''' Is Undo enabled?
    ''' </summary>
    ''' <value>TRUE if there is an action to be undone. FALSE, if not</value>
    Public ReadOnly Property CanUndo() As Boolean Implements IUndoManager.CanUndo
        Get
            Return _toNextUndoResult > -1
        End Get
    End Property

    ''' <summary>
    ''' Is Redo enabled?
    ''' </summary>
    ''' <value>TRUE if there is an action to be redone. FALSE, if not</value>
    Public ReadOnly Property CanRedo() As Boolean Implements IUndoManager.CanRedo
        Get
            ' Redo needs two entries past the index: the one currently applied and one to move to.
            ' Example: states S0,S1,S2 with index 0 means S1 is applied, and 0 < 1 allows a redo
            ' to S2.
            Return _toNextUndoResult < _previousStates.Count - 2
        End Get
    End Property

    ''' <summary>
    ''' Only called whenever a state change has just been made
    ''' </summary>
    Private Sub reallyUndo()
        ' The current state is stored only when the index sits on the last entry, as it does right
        ' after ToUndo, so the state being left can later be redone to.
        If _toNextUndoResult = _previousStates.Count - 1 Then _
            _previousStates.Add(_currentState.Backup)
        _toNextUndoResult -= 1
    End Sub

    ''' <summary>
    ''' If an Undo is available, the current node's state is preserved to the Redo stack
    ''' and the underlying Undo state is applied to the underlying item.
    ''' </summary>
    Public Sub Undo() Implements IUndoManager.Undo
        If Not Me.CanUndo Then Return
        reallyUndo()
        ' After the index moves down, the entry at index+1 is the one to apply. Trace: after two
        ' ToUndo calls the list is S0,S1 with index 1; Undo stores S2, drops the index to 0 and
        ' restores S1.
        _currentState.Restore(_previousStates(_toNextUndoResult + 1))
    End Sub

    ''' <summary>
    ''' Only called whenever a state change has just been made
    ''' </summary>
    Private Sub reallyRedo()
        _toNextUndoResult += 1
    End Sub
    ''' <summary>
    ''' If a Redo is available, the current node's state is preserved to the Undo stack
    ''' and the underlying Redo state is applied to the underlying item.
    ''' </summary>
    Public Sub Redo() Implements IUndoManager.Redo
        If Not Me.CanRedo Then Return
        reallyRedo()
        _currentState.Restore(_previousStates(_toNextUndoResult + 1))
    End Sub

    ''' <summary>
    ''' Undoes to the earliest Undo state. First, current state is preserved in the redo stack.
    ''' </summary>
    Public Sub UndoAll() Implements IUndoManager.UndoAll
        If Not Me.CanUndo Then Return
        ' The loop only moves the index down to -1, storing the current state at most once; a
        ' single Restore of entry 0, the oldest snapshot, follows.
        While Me.CanUndo
            reallyUndo()
        End While
        _currentState.Restore(_previousStates(_toNextUndoResult + 1))
    End Sub

    ''' <summary>
    ''' Redoes to the most recent Redo state.
    ''' Only sensibly called if an UndoAll has been called a previous time.
    ''' </summary>
    Public Sub RedoAll() Implements IUndoManager.RedoAll
        If Not Me.CanRedo Then Return
        While Me.CanRedo
            reallyRedo()
        End While
        _currentState.Restore(_previousStates(_toNextUndoResult + 1))
    End Sub

    ''' <summary>
    ''' Clears all eventual pending redos.
    ''' </summary>
    Private Sub clearRedos()
        ' Removes entries from the end down to index+1 and keeps entries 0 to the index, so every
        ' state that could have been redone is dropped.
        For i As Integer = _previousStates.Count - 1 To _toNextUndoResult + 1 Step -1
            _previousStates.RemoveAt(i)
        Next
    End Sub
    ''' <summary>
    ''' Saves the current restorable's state to the UndoManager's state stack.
    ''' Sensibly called before any change to the restorable's state.
    ''' </summary>
    Public Sub ToUndo() Implements IUndoManager.ToUndo
        ' Dropping redo entries first puts the new snapshot right after the last undo target.
        ' Example: S0,S1,S2 with index 0 becomes S0 and then S0,S1 with index 1.
        clearRedos()
        _previousStates.Add(_currentState.Backup)
        _toNextUndoResult += 1
    End Sub

    ''' <summary>
    ''' If necessary, creates an undo state or clear pending redos
    ''' so that calls to undo are always sensible
    ''' </summary>
    Public Sub UntoUndo() Implements IUndoManager.UntoUndo
        'If there's anything to undo, we're fine.
        If Me.CanRedo Then Return
        'Can't undo. Is there anything to undo to?
        'If it's not the redo that wasn't anticipated, it's the first undo
        If Not Me.CanUndo Then Return
        ' Reached only with an undo available and no redo pending; reallyUndo plus clearRedos drop
        ' the last snapshot without restoring anything. Example: S0,S1 with index 1 grows to
        ' S0,S1,S2 with index 0 and is then cut back to S0 with index 0.
        reallyUndo()
        clearRedos()
    End Sub

End Class

''' <summary>
''' Wraps an undo manager and reports changes in its undo/redo availability and restored states.
''' </summary>
Public Class ObservantUndoManager
    Implements IUndoManager

    Private _observedUndoManager As IUndoManager
    Private _reflectCanUndoOrRedoChanged As ObserverDelegate
    Private _reflectRestored As ObserverDelegate
    ''' <summary>
    ''' Availability as last reported. These flags are compared after each call to decide whether to
    ''' signal, and read before that update to decide whether a restore took place.
    ''' </summary>
    Private _couldUndo As Boolean
    Private _couldRedo As Boolean

    Sub New(ByVal um As IUndoManager, ByVal reflectCanUndoOrRedoChanged As ObserverDelegate, ByVal reflectRestored As ObserverDelegate)
        ' A missing argument is rejected here, so later calls invoke the callbacks without checks.
        If um Is Nothing OrElse reflectCanUndoOrRedoChanged Is Nothing OrElse reflectRestored Is Nothing Then
            Throw New NullReferenceException("BUG: " & Me.GetType.ToString & " constructors don't accept empty arguments")
        End If
        _observedUndoManager = um
        _couldUndo = um.CanUndo
        _couldRedo = um.CanRedo
        _reflectCanUndoOrRedoChanged = reflectCanUndoOrRedoChanged
        _reflectRestored = reflectRestored
    End Sub

    Private Sub signalCanUndoOrRedoIfChanged()
        ' The change callback runs only when CanUndo or CanRedo differ from the cached values, and
        ' at most once per call.
        If _couldUndo = Me.CanUndo AndAlso _couldRedo = Me.CanRedo Then Return
        _couldUndo = Me.CanUndo
        _couldRedo = Me.CanRedo
        _reflectCanUndoOrRedoChanged.Invoke()
    End Sub

    Public ReadOnly Property CanUndo() As Boolean Implements IUndoManager.CanUndo
        Get
            Return _observedUndoManager.CanUndo
        End Get
    End Property

    Public ReadOnly Property CanRedo() As Boolean Implements IUndoManager.CanRedo
        Get
            Return _observedUndoManager.CanRedo
        End Get
    End Property

    Public Sub Clear() Implements IUndoManager.Clear
        _observedUndoManager.Clear()
        signalCanUndoOrRedoIfChanged()
    End Sub

    Public Sub Undo() Implements IUndoManager.Undo
        _observedUndoManager.Undo()
        ' _couldUndo still holds the value from before this call, so the restored callback fires
        ' only if an undo was reported available beforehand.
        If _couldUndo Then _reflectRestored.Invoke()
        signalCanUndoOrRedoIfChanged()
    End Sub

    Public Sub UndoAll() Implements IUndoManager.UndoAll
        _observedUndoManager.UndoAll()
        If _couldUndo Then _reflectRestored.Invoke()
        signalCanUndoOrRedoIfChanged()
    End Sub

    Public Sub Redo() Implements IUndoManager.Redo
        _observedUndoManager.Redo()
        ' Same rule as Undo, using the cached redo availability from before the call.
        If _couldRedo Then _reflectRestored.Invoke()
        signalCanUndoOrRedoIfChanged()
    End Sub

    Public Sub RedoAll() Implements IUndoManager.RedoAll
        _observedUndoManager.RedoAll()
        If _couldRedo Then _reflectRestored.Invoke()
        signalCanUndoOrRedoIfChanged()
    End Sub

    Public Sub ToUndo() Implements IUndoManager.ToUndo
        _observedUndoManager.ToUndo()
        signalCanUndoOrRedoIfChanged()
    End Sub

    Public Sub UntoUndo() Implements IUndoManager.UntoUndo
        _observedUndoManager.UntoUndo()
        signalCanUndoOrRedoIfChanged()
    End Sub
End Class
