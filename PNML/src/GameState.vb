' The state of a simulation of a document: the tokens in its places, the jobs its transitions
' are busy with, and the simulated time. Each call of [Step] handles one event: it starts a job
' on a transition chosen at random among those enabled now, or else lets time run to the end of
' the earliest job and lets that job produce its tokens.
Imports PNMLUtilities

Namespace PNML

    ''' <summary>One case: the tokens that an emitter's firing starts and all tokens made from them.</summary>
    Public Class PNMLCase
        Public Sub New(ByVal source As PNMLTransition, ByVal seqNr As Integer)
            Me.source = source
            Me.seqNr = seqNr
        End Sub

        Public ReadOnly Property source As PNMLTransition
        Public ReadOnly Property seqNr As Integer
    End Class

    ''' <summary>A transition at work on a case, played by an actor when the transition has roles.</summary>
    Public Class PNMLJob
        Friend Sub New(ByVal trans As PNMLTransition, ByVal work As PNMLTokenContent, ByVal worker As IPNMLActor, ByVal startTime As Double, ByVal processingTime As Double)
            Me.trans = trans
            Me.work = work
            Me.worker = worker
            Me.endTime = startTime + processingTime
            Me.processingTime = processingTime
        End Sub

        Public ReadOnly Property work As PNMLTokenContent
        Public ReadOnly Property worker As IPNMLActor
        Friend ReadOnly trans As PNMLTransition
        Friend ReadOnly endTime As Double
        Friend ReadOnly processingTime As Double
    End Class

    Public Delegate Sub PNMLJobHandler(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal processingTime As Double)

    ''' <summary>The tokens in each place.</summary>
    Public Class PNMLPlaceMarking
        Private _tokens As New Dictionary(Of PNMLPlace, List(Of PNMLTokenContent))

        Friend Function TokensIn(ByVal place As PNMLPlace) As List(Of PNMLTokenContent)
            If Not _tokens.ContainsKey(place) Then _tokens(place) = New List(Of PNMLTokenContent)
            Return _tokens(place)
        End Function

        ''' <summary>A token of the case in any place, or Nothing when no place holds one.</summary>
        Public Function SomeTokenFor(ByVal tokenCase As PNMLCase) As PNMLTokenContent
            For Each tokens As List(Of PNMLTokenContent) In _tokens.Values
                For Each token As PNMLTokenContent In tokens
                    If token.tokenCase Is tokenCase Then Return token
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Interface IPNMLTimedTransitionMarkingRO
        ''' <summary>For each role, the time its actors are still allotted to after now.</summary>
        Function AllocatedRoleTime(ByVal now As Double) As IMap2Double
    End Interface

    ''' <summary>The jobs the transitions are busy with.</summary>
    Public Class PNMLTimedTransitionMarking
        Implements IPNMLTimedTransitionMarkingRO

        Friend ReadOnly Jobs As New List(Of PNMLJob)

        Public Function AllocatedRoleTime(ByVal now As Double) As IMap2Double Implements IPNMLTimedTransitionMarkingRO.AllocatedRoleTime
            Dim result As New Map2Double(0.0)
            For Each job As PNMLJob In Jobs
                If job.worker IsNot Nothing AndAlso job.endTime > now Then
                    result(job.worker.Role) = result(job.worker.Role) + job.endTime - now
                End If
            Next
            Return result
        End Function
    End Class

    Public Class PNMLGameState
        Private _consumptionHandlers As PNMLJobHandler
        Private _productionHandlers As PNMLJobHandler
        Private _random As IUniform01RandomGenerator = New Uniform01RandomGenerator()

        Public ReadOnly Property Document As PNMLDocument
        Public ReadOnly Property Now As Double
        Public ReadOnly Property placeMarking As New PNMLPlaceMarking()
        Public ReadOnly Property transitionMarking As New PNMLTimedTransitionMarking()
        Public ReadOnly Property Cases As New List(Of PNMLCase)
        Public ReadOnly Property NrOfConsumptions As Integer
        Public ReadOnly Property NrOfCasesCompleted As Integer

        ''' <summary>Starts at time 0 with the initial marking of the document's places.</summary>
        Public Sub New(ByVal doc As PNMLDocument)
            Document = doc
            For Each place As PNMLPlace In doc.AllNodes().OfType(Of PNMLPlace)()
                placeMarking.TokensIn(place).AddRange(place.Marking)
            Next
        End Sub

        Public Sub OnConsumption(ByVal handler As PNMLJobHandler)
            _consumptionHandlers = DirectCast([Delegate].Combine(_consumptionHandlers, handler), PNMLJobHandler)
        End Sub

        Public Sub OnConsumptionDont(ByVal handler As PNMLJobHandler)
            _consumptionHandlers = DirectCast([Delegate].Remove(_consumptionHandlers, handler), PNMLJobHandler)
        End Sub

        Public Sub OnProduction(ByVal handler As PNMLJobHandler)
            _productionHandlers = DirectCast([Delegate].Combine(_productionHandlers, handler), PNMLJobHandler)
        End Sub

        Public Sub OnProductionDont(ByVal handler As PNMLJobHandler)
            _productionHandlers = DirectCast([Delegate].Remove(_productionHandlers, handler), PNMLJobHandler)
        End Sub

        ''' <summary>Handles the next event; False when nothing can happen any more.</summary>
        Public Function [Step]() As Boolean
            ' The first enabled one in a random order is a random choice among the enabled ones.
            For Each trans As PNMLTransition In Document.AllNodes().OfType(Of PNMLTransition)().OrderBy(Function(t) _random.NextDouble)
                If tryToStart(trans) Then Return True
            Next
            If transitionMarking.Jobs.Count = 0 Then Return False
            Dim job As PNMLJob = transitionMarking.Jobs.OrderBy(Function(j) j.endTime).First()
            transitionMarking.Jobs.Remove(job)
            _Now = Math.Max(_Now, job.endTime)
            finish(job)
            Return True
        End Function

        Private Function freeActor(ByVal trans As PNMLTransition) As IPNMLActor
            For Each role As PNMLRole In trans.PossibleRoles()
                For Each actor As IPNMLActor In role.Actors
                    If Not transitionMarking.Jobs.Any(Function(j) j.worker Is actor) Then Return actor
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The tokens an input arc takes for the case: tokens of that case first, and in a place
        ''' that is not case-sensitive any other tokens after them. Nothing when there are too few.
        ''' </summary>
        Private Function tokensFor(ByVal arc As PNMLTransPlaceArc, ByVal tokenCase As PNMLCase) As List(Of PNMLTokenContent)
            Dim place As PNMLPlace = arc.PlaceNode.MyPlace
            Dim tokens As List(Of PNMLTokenContent) = placeMarking.TokensIn(place)
            Dim taken As List(Of PNMLTokenContent) = tokens.Where(Function(t) t.tokenCase Is tokenCase).ToList()
            If Not place.IsCaseSensitive Then taken.AddRange(tokens.Where(Function(t) t.tokenCase IsNot tokenCase))
            If taken.Count < arc.NrTokensConsumed Then Return Nothing
            Return taken.GetRange(0, arc.NrTokensConsumed)
        End Function

        ''' <summary>
        ''' Starts a job when the transition is enabled: an emitter that is not busy starts a new
        ''' case; another transition needs the tokens of one case on all its input arcs, or on one
        ''' of them when it is an XOR transition; with roles it also needs a free actor.
        ''' </summary>
        Private Function tryToStart(ByVal trans As PNMLTransition) As Boolean
            Dim worker As IPNMLActor = freeActor(trans)
            If worker Is Nothing AndAlso Not trans.PossibleRoles().IsEmpty() Then Return False
            Dim work As PNMLTokenContent = Nothing
            Dim consumed As New List(Of KeyValuePair(Of PNMLPlace, List(Of PNMLTokenContent)))
            If trans.IsEmitter Then
                If transitionMarking.Jobs.Any(Function(j) j.trans Is trans) Then Return False
                Dim newCase As New PNMLCase(trans, Cases.Count + 1)
                Cases.Add(newCase)
                work = New PNMLTokenContent() With {.tokenCase = newCase}
            Else
                Dim inputs As IEnumerable(Of PNMLTransPlaceArc) = trans.InputArcs()
                If Not inputs.Any() Then Return False
                Dim candidates As IEnumerable(Of PNMLCase) = inputs.SelectMany(Function(a) placeMarking.TokensIn(a.PlaceNode.MyPlace)).Select(Function(t) t.tokenCase).Distinct()
                For Each candidate As PNMLCase In candidates
                    Dim arcsToUse As IEnumerable(Of PNMLTransPlaceArc) = inputs
                    If trans.firingSemantics = PNMLTransition.e_firingSemantics.xor Then
                        arcsToUse = inputs.Where(Function(a) tokensFor(a, candidate) IsNot Nothing).Take(1)
                    End If
                    If arcsToUse.Any() AndAlso arcsToUse.All(Function(a) tokensFor(a, candidate) IsNot Nothing) Then
                        For Each a As PNMLTransPlaceArc In arcsToUse
                            consumed.Add(New KeyValuePair(Of PNMLPlace, List(Of PNMLTokenContent))(a.PlaceNode.MyPlace, tokensFor(a, candidate)))
                        Next
                        work = consumed(0).Value(0)
                        Exit For
                    End If
                Next
                If work Is Nothing Then Return False
            End If
            For Each pair As KeyValuePair(Of PNMLPlace, List(Of PNMLTokenContent)) In consumed
                For Each token As PNMLTokenContent In pair.Value
                    placeMarking.TokensIn(pair.Key).Remove(token)
                Next
            Next
            Dim distribution As New GammaDistribution()
            distribution.Mean = trans.ProcessingTimeMean
            distribution.Deviation = trans.ProcessingTimeDeviation
            Dim processingTime As Double = Math.Max(0.0, distribution.Random(_random))
            Dim job As New PNMLJob(trans, work, worker, _Now, processingTime)
            transitionMarking.Jobs.Add(job)
            _NrOfConsumptions += 1
            If _consumptionHandlers IsNot Nothing Then _consumptionHandlers(job, trans, processingTime)
            Return True
        End Function

        ''' <summary>
        ''' Produces the job's tokens, of the job's case: on every output arc, or on one output
        ''' chosen by the output weights when the transition is an XOR transition.
        ''' </summary>
        Private Sub finish(ByVal job As PNMLJob)
            Dim outputs As IEnumerable(Of PNMLTransPlaceArc) = job.trans.OutputArcs()
            If job.trans.firingSemantics = PNMLTransition.e_firingSemantics.xor AndAlso outputs.Any() Then
                Dim draw As Double = _random.NextDouble * outputs.Sum(Function(a) job.trans.OutputWeight(a.PlaceNode))
                Dim chosen As PNMLTransPlaceArc = outputs.Last()
                For Each a As PNMLTransPlaceArc In outputs
                    draw -= job.trans.OutputWeight(a.PlaceNode)
                    If draw < 0 Then
                        chosen = a
                        Exit For
                    End If
                Next
                outputs = {chosen}
            End If
            For Each a As PNMLTransPlaceArc In outputs
                For i As Integer = 1 To a.NrTokensProduced
                    placeMarking.TokensIn(a.PlaceNode.MyPlace).Add(New PNMLTokenContent() With {.tokenCase = job.work.tokenCase})
                Next
            Next
            Dim tokenCase As PNMLCase = job.work.tokenCase
            If job.trans.IsCollector AndAlso tokenCase IsNot Nothing AndAlso placeMarking.SomeTokenFor(tokenCase) Is Nothing _
                    AndAlso Not transitionMarking.Jobs.Any(Function(j) j.work.tokenCase Is tokenCase) Then _NrOfCasesCompleted += 1
            If _productionHandlers IsNot Nothing Then _productionHandlers(job, job.trans, job.processingTime)
        End Sub
    End Class

End Namespace
