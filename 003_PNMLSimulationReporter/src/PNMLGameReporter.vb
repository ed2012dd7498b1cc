' Watches a running PNMLGameState and records each job's consumption and production into the
' per-case reports of its PNMLGameReport base, keeping a running total of processing time per
' role. Monitor must come first: it moves the callbacks from any earlier state to the new one and
' resets the totals, start time and report contents. Table and aggregation requests bring waiting
' times up to the state's current time before handing off, at most once per simulation time.
Option Explicit On
Option Strict On

Imports PNML
Imports PNML.Collections

Public Class PNMLGameReporter
    Inherits PNMLGameReport

    Public ReadOnly Property GameStateBeingMonitored() As PNMLGameState
        Get
            Return _gameState
        End Get
    End Property

    Private _gameState As PNMLGameState
    Private _startTime As Double = Double.NegativeInfinity
    Private _totalRoleTime As IMap2Double = New Map2Double(0#)
    Private _waitingTimesUpdatedAt As Double = Double.NegativeInfinity

    Public Sub New()
        MyBase.New()
        MyBase._original = Me
    End Sub

    Public Sub Monitor(ByVal gameState As PNMLGameState)
        ' Handlers are removed from the old state before the field changes, so that state stops
        ' feeding this reporter.
        If Not _gameState Is Nothing Then
            _gameState.OnConsumptionDont(AddressOf reflectConsumption)
            _gameState.OnProductionDont(AddressOf reflectProduction)
        End If
        _gameState = gameState
        If Not _gameState Is Nothing Then
            _gameState.OnConsumption(AddressOf reflectConsumption)
            _gameState.OnProduction(AddressOf reflectProduction)

            ' Role totals start from the time already allocated when monitoring begins, not from
            ' zero.
            _totalRoleTime = AllocatedRoleTime
            _startTime = _gameState.Now
        Else
            _totalRoleTime = New Map2Double(0#)
            _startTime = Double.NegativeInfinity
        End If
        _waitingTimesUpdatedAt = Double.NegativeInfinity
        Me.Clear()
    End Sub

    Public ReadOnly Property StartTime() As Double
        Get
            Return _startTime
        End Get
    End Property

    Public ReadOnly Property Now() As Double
        Get
            Return _gameState.Now
        End Get
    End Property

    Public Overrides ReadOnly Property TotalRoleTime() As IMap2Double
        Get
            Return _totalRoleTime
        End Get
    End Property

    Public Overrides ReadOnly Property AllocatedRoleTime() As IMap2Double
        Get
            ' This needs a monitored state; the allocation is read at the state's current time.
            Return CType(_gameState.transitionMarking, IPNMLTimedTransitionMarkingRO).AllocatedRoleTime(Me.Now)
        End Get
    End Property

    Private Sub reflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal processingTime As Double)
        If _gameState Is Nothing Then Exit Sub

        ' Jobs with no work or no token case go to the report indexed by Nothing. Processing time
        ' is added to a role only when both worker and role exist.
        Me(If(job.work Is Nothing, Nothing, job.work.tokenCase)).ReflectConsumption(job, trans, _gameState.Now, processingTime)

        If Not job.worker Is Nothing AndAlso Not job.worker.Role Is Nothing Then
            With _totalRoleTime
                .Item(job.worker.Role) += processingTime
            End With
        End If
    End Sub

    Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal processingTime As Double)
        If _gameState Is Nothing Then Exit Sub

        If job.work Is Nothing OrElse job.work.tokenCase Is Nothing Then
            ' The last argument tells the case report whether the place marking still holds some
            ' token for that case.
            Me(Nothing).ReflectProduction(job, trans, _gameState.Now, _gameState.placeMarking.SomeTokenFor(Nothing) IsNot Nothing)
        Else
            Me(job.work.tokenCase).ReflectProduction(job, trans, _gameState.Now, _gameState.placeMarking.SomeTokenFor(job.work.tokenCase) IsNot Nothing)
        End If
    End Sub

    Public Overrides Function ToTable(ByVal fullMode As Boolean) As DataTable
        updateWaitingTimes()
        ' Waiting times are updated on this reporter before the table is built from Clone.
        Return Clone.ToTable(fullMode)
    End Function

    Public Overrides Function RolesToTable() As DataTable
        updateWaitingTimes()
        Return Clone.RolesToTable()
    End Function

    Public Overrides Function AggregatedBySourceAndSink() As PNMLGameReport
        updateWaitingTimes()
        Return MyBase.AggregatedBySourceAndSink()
    End Function

    Private Sub updateWaitingTimes()
        ' Kept per reporter and reset by Monitor, so waiting times are updated at most once for
        ' each simulation time of the monitored state.
        If _gameState.Now > _waitingTimesUpdatedAt Then
            _waitingTimesUpdatedAt = _gameState.Now
            ' The stamp starts at negative infinity after Monitor, so the first request always
            ' updates.
            For Each pnmlCase As PNMLCase In Me.Cases
                Me(pnmlCase).UpdateWaitingTime(_waitingTimesUpdatedAt)
            Next
            ' The report indexed by Nothing is updated apart from the loop over Cases.
            Me(Nothing).UpdateWaitingTime(Me.Now)
        End If
    End Sub
End Class
