' Collects per-case statistics from a Petri net simulation run and turns them into report tables.
' The nested case report accumulates counters, times and costs as consumption and production
' events are reflected into it. The outer report keeps one such record per case in a hashtable,
' plus a separate record for events that belong to no case. Derived reports are built by
' filtering, transforming or merging these records through the private delegates, and they carry
' over the `_original` reporter, which supplies monitoring time, role times and per-case
' collection counts. ToTable and RolesToTable flatten a report into DataTables.
Imports System.Collections.Hashtable
Imports PNML


Public Class PNMLGameReport

#Region "private classes"

	''' <summary>
	''' The three delegate shapes let `aggregated` and the two `filtered` overloads take shared
	''' functions of PNMLCaseReport through AddressOf: a pairwise grouping test, a record transform
	''' and a record predicate.
	''' </summary>
	Private Delegate Function ComparePNMLCaseReportDelegate(ByVal cr1 As PNMLCaseReport, _
			ByVal cr2 As PNMLCaseReport) As Boolean
	Private Delegate Function ModifyPNMLCaseReportDelegate(ByVal cr As PNMLCaseReport) _
			As PNMLCaseReport
	Private Delegate Function SelectPNMLCaseReportDelegate(ByVal cr As PNMLCaseReport) _
			As Boolean

	''' <summary>
	''' Statistics for one case, or the sum of several cases after Combined. A new record stands for
	''' exactly one case that has not been emitted yet. Emission moves that case to emitted, and
	''' completion is counted when a collector fires.
	''' </summary>
	Protected Class PNMLCaseReport
		Private _case As PNMLCase
		Private _lastSink As PNMLTransition
		''' <summary>
		''' Start and end time begin at NegativeInfinity, which Combined and
		''' TotalTimeMonitored-style checks read as "no event seen yet".
		''' </summary>
		Private _startTime As Double
		Private _endTime As Double
		Private _cycleTime As Double
		Private _totalCost As Double
		Private _totalAllocatedProcessingTime As Double
		Private _totalPastWaitingTime As Double
		''' <summary>
		''' Consumptions minus productions gives the number of jobs started but not finished
		''' (nrPendingJobs).
		''' </summary>
		Private _nrConsumptions As Integer
		Private _nrProductions As Integer
		''' <summary>
		''' Unemitted plus emitted gives the number of cases this record stands for. It is 1 for a
		''' fresh record and grows only through Combined.
		''' </summary>
		Private _nrUnemittedCases As Integer
		Private _nrEmittedCases As Integer
		Private _nrCollectedCases As Integer
		Private _nrCompleteCases As Integer
		''' <summary>
		''' Counts collector firings, keyed by collector transition.
		''' </summary>
		Private _nrCollections As IMap2Double
		''' <summary>
		''' Time from which idle time is measured. It is only meaningful after emission.
		''' </summary>
		Private _waitingSince As Double
		Private Function nrCases() As Integer
			Return _nrUnemittedCases + _nrEmittedCases
		End Function
		Private Function nrPendingJobs() As Integer
			Return _nrConsumptions - _nrProductions
		End Function
		''' <summary>
		''' An unused record still holds NegativeInfinity in both times, and subtracting them would
		''' give NaN, so 0 is returned instead.
		''' </summary>
		Public Function TotalTime() As Double
			If Not IsUsed(Me) Then Return 0D
			Return _endTime - _startTime
			'this is simply wrong if there are other, later cases in the report
			'while startTime is min over all cases
		End Function
		Public Function NrCollections() As IMap2Double
			Return _nrCollections
		End Function
		''' <summary>
		''' A Nothing case leaves `_case` unset; this is how the report's uncased record is built.
		''' </summary>
		Public Sub New(ByVal tokenCase As PNMLCase)
			If Not tokenCase Is Nothing Then
				_case = tokenCase
			End If
			_lastSink = Nothing
			_startTime = Double.NegativeInfinity
			_endTime = Double.NegativeInfinity
			_cycleTime = 0
			_totalCost = 0
			_totalAllocatedProcessingTime = 0
			_totalPastWaitingTime = 0
			_nrConsumptions = 0
			_nrProductions = 0
			_nrUnemittedCases = 1
			_nrEmittedCases = 0
			_nrCollectedCases = 0
			'incomplete cases need to be counted separately
			_nrCompleteCases = 0
			_waitingSince = Double.NegativeInfinity
			_nrCollections = New Map2Double(0)
		End Sub
		''' <summary>
		''' Copies every field. `_case` and `_lastSink` remain shared references, while the
		''' collections map is cloned so that later increments do not alias between copies.
		''' </summary>
		Public Function Clone() As PNMLCaseReport
			Dim result As New PNMLCaseReport(_case)
			result._lastSink = _lastSink
			result._startTime = _startTime
			result._endTime = _endTime
			result._cycleTime = _cycleTime
			result._totalCost = _totalCost
			result._totalAllocatedProcessingTime = _totalAllocatedProcessingTime
			result._totalPastWaitingTime = _totalPastWaitingTime
			result._nrConsumptions = _nrConsumptions
			result._nrProductions = _nrProductions
			result._nrUnemittedCases = _nrUnemittedCases
			result._nrEmittedCases = _nrEmittedCases
			result._nrCollectedCases = _nrCollectedCases
			result._nrCompleteCases = _nrCompleteCases
			result._waitingSince = _waitingSince
			result._nrCollections = _nrCollections.Clone
			Return result
		End Function
		''' <summary>
		''' Merges two records into a new one that keeps this record's case. For the same case it
		''' returns a plain clone, so a record combined with itself is not doubled. Start is the
		''' minimum that ignores NegativeInfinity (5 and -inf give 5; 3 and 7 give 3). End is the
		''' plain maximum, since -inf always loses. Counters, costs and collection maps are added
		''' together.
		''' </summary>
		Public Function Combined(ByVal otherCr As PNMLCaseReport) As PNMLCaseReport
			If _case Is otherCr._case Then Return Clone
			Dim result As New PNMLCaseReport(_case)
			If Not _lastSink Is Nothing Then
				result._lastSink = _lastSink
			Else
				result._lastSink = otherCr._lastSink
			End If
			If Double.IsNegativeInfinity(_startTime) Then
				result._startTime = otherCr._startTime
			ElseIf Double.IsNegativeInfinity(otherCr._startTime) Then
				result._startTime = _startTime
			Else
				result._startTime = Math.Min(_startTime, otherCr._startTime)
			End If
			result._endTime = Math.Max(_endTime, otherCr._endTime)
			' Only this side's waiting mark is kept; the other side's mark is dropped.
			result._waitingSince = _waitingSince
			'should only be used to update wait time, *NOT* for anything else (to avoid confusion)
			result._cycleTime = _cycleTime + otherCr._cycleTime
			result._totalCost = _totalCost + otherCr._totalCost
			result._totalAllocatedProcessingTime = _totalAllocatedProcessingTime + otherCr._totalAllocatedProcessingTime
			result._totalPastWaitingTime = _totalPastWaitingTime + otherCr._totalPastWaitingTime
			result._nrConsumptions = _nrConsumptions + otherCr._nrConsumptions
			result._nrProductions = _nrProductions + otherCr._nrProductions
			result._nrUnemittedCases = _nrUnemittedCases + otherCr._nrUnemittedCases
			result._nrEmittedCases = _nrEmittedCases + otherCr._nrEmittedCases
			result._nrCollectedCases = _nrCollectedCases + otherCr._nrCollectedCases
			result._nrCompleteCases = _nrCompleteCases + otherCr._nrCompleteCases
			result._nrCollections = _nrCollections.ElementWise(AddressOf Map2Double.AddDouble, otherCr._nrCollections)
			Return result
		End Function
		''' <summary>
		''' Accumulates idle time only for an emitted, incomplete case with no job in progress. For
		''' example, with a waiting mark of 10, a call at 14 with no pending jobs adds 4. The mark
		''' then moves to now in every case that gets past the guards, so a busy stretch is never
		''' counted later as waiting. Calls with a time at or before the mark change nothing.
		''' </summary>
		Public Sub UpdateWaitingTime(ByVal now As Double)
			If now <= _waitingSince Then Return
			If _nrEmittedCases = 0 Then Return
			'in this case, _waitingSince is meaningless
			If IsComplete(Me) Then Return
			If nrPendingJobs() = 0 Then _totalPastWaitingTime += now - _waitingSince
			'if there is no pending job, then the wait time since the last production is actual wait time
			_waitingSince = now
		End Sub
		''' <summary>
		''' Groups every record with every other; CollapsedIntoSingleCase uses this to fold all
		''' cases into one.
		''' </summary>
		Public Shared Function AlwaysEquivalent(ByVal cr1 As PNMLCaseReport, ByVal cr2 As PNMLCaseReport) As Boolean
			Return True
		End Function
		''' <summary>
		''' Two uncased records match each other. Otherwise both must have the same source object
		''' and the same last sink transition, compared by reference.
		''' </summary>
		Public Shared Function HaveSameSourceAndSink(ByVal cr1 As PNMLCaseReport, _
				ByVal cr2 As PNMLCaseReport) As Boolean
			If cr1._case Is Nothing Then Return cr2._case Is Nothing
			If cr2._case Is Nothing Then Return False
			If Not cr1._case.source Is cr2._case.source Then Return False
			If Not cr1._lastSink Is cr2._lastSink Then Return False
			Return True
		End Function
		''' <summary>
		''' Divides summed totals by the number of cases the record stands for. For example, a merge
		''' of 4 cases with cost 20 gives cost 5. Counters stay unchanged, and a record standing for
		''' zero cases is returned as an undivided clone.
		''' </summary>
		Public Shared Function AverageTotals(ByVal cr As PNMLCaseReport) As PNMLCaseReport
			Dim result As PNMLCaseReport = cr.Clone
			Dim nrCases As Integer = cr.nrCases
			If nrCases = 0 Then Return result
			'suppose any case has the same expected value! (mostly: EV=1)
			With result
				._totalCost /= nrCases
				._totalAllocatedProcessingTime /= nrCases
				._totalPastWaitingTime /= nrCases
				._cycleTime /= nrCases
				'nrCollections stay untouched
				._nrCollections = cr._nrCollections
			End With
			Return result
		End Function
		''' <summary>
		''' True when every case in the record has been emitted and the number collected equals the
		''' number emitted.
		''' </summary>
		Public Shared Function FromEmitorToCollector(ByVal cr As PNMLCaseReport) As Boolean
			If cr._nrUnemittedCases <> 0 Then Return False
			If cr._nrCollectedCases <> cr._nrEmittedCases Then Return False
			Return True
		End Function
		Public Shared Function Everything(ByVal cr As PNMLCaseReport) As Boolean
			Return True
		End Function
		''' <summary>
		''' For a merge of 3 cases where 2 completed, this gives 2 ≠ 3, so the record counts as
		''' incomplete.
		''' </summary>
		Public Shared Function IsComplete(ByVal cr As PNMLCaseReport) As Boolean
			Return cr._nrCompleteCases = cr._nrUnemittedCases + cr._nrEmittedCases
		End Function
		Public Shared Function IsIncomplete(ByVal cr As PNMLCaseReport) As Boolean
			Return Not IsComplete(cr)
		End Function
		''' <summary>
		''' Emitter consumptions return early in ReflectConsumption, so only emission, collection,
		''' consumption or production marks a record as used.
		''' </summary>
		Public Shared Function IsUsed(ByVal cr As PNMLCaseReport) As Boolean
			Return cr._nrEmittedCases > 0 Or cr._nrCollectedCases > 0 Or cr._nrConsumptions > 0 Or cr._nrProductions > 0
		End Function
		''' <summary>
		''' The first event on an unused record sets start, end and the waiting mark to now. Waiting
		''' time is then brought up to date before the job is counted, so the gap before this job
		''' starts counts as wait. Collector consumptions are counted as collections rather than
		''' jobs, so pending jobs are unaffected. Processing time and cost are added in every case
		''' that gets past the emitter check.
		''' </summary>
		Public Sub ReflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, _
				ByVal now As Double, ByVal processingTime As Double)
			If trans.IsEmitter Then Return
			'we are not interested in generation->generation consumptions (e.g. unary labeled)
			If Not IsUsed(Me) Then
				_startTime = now
				_waitingSince = now
				_endTime = now
			End If
			UpdateWaitingTime(now)
			If trans.IsCollector Then
				_nrCollections.Item(trans) += 1
				' Set to 1 rather than incremented, so a single case counts as collected at most
				' once; merged records add these flags together.
				_nrCollectedCases = 1
			Else
				_nrConsumptions += 1
			End If
			_totalAllocatedProcessingTime += processingTime
			_totalCost += trans.ProcessingCost(job, processingTime)
		End Sub
		''' <summary>
		''' Each production moves the end time to now, recomputes cycle time from the start, and
		''' records the transition as the last sink. An emitter moves one case from unemitted to
		''' emitted. Another non-collector closes a job, and idle time starts once no job is
		''' pending. A collector counts a completion only for a real case with nothing pending and
		''' no tokens left.
		''' </summary>
		Public Sub ReflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, _
				ByVal now As Double, ByVal hasAnyTokensLeft As Boolean)
			' Covers a record whose first event is a production.
			If Not IsUsed(Me) Then _startTime = now
			_endTime = now
			_cycleTime = _endTime - _startTime
			'assumes _startTime is correct
			_lastSink = trans
			If trans.IsEmitter Then
				_nrUnemittedCases -= 1
				_nrEmittedCases += 1
				_waitingSince = now   'case waits for the first process
			ElseIf Not trans.IsCollector Then
				_nrProductions += 1
				If nrPendingJobs() = 0 Then _waitingSince = now   'case waits for the next process
			Else
				If Not _case Is Nothing AndAlso nrPendingJobs() = 0 AndAlso Not hasAnyTokensLeft Then _
						_nrCompleteCases += 1
				'this transition helps finishing all cases
			End If
		End Sub
		''' <summary>
		''' Writes one row, filling only the columns the table defines. The uncased record is
		''' skipped while it has seen no event. The "from" column holds the case's source transition
		''' object itself.
		''' </summary>
		Public Sub AddAsTableRows(ByVal dt As DataTable)
			If _case Is Nothing AndAlso Not IsUsed(Me) Then Return
			Dim dr As DataRow = dt.NewRow
			If dt.Columns.Contains("case") Then
				If _case Is Nothing OrElse _case.source Is Nothing Then
					dr("case") = DBNull.Value
				Else
					dr("case") = _case.seqNr
				End If
			End If
			If dt.Columns.Contains("from") Then
				If _case Is Nothing OrElse _case.source Is Nothing Then
					dr("from") = DBNull.Value
				Else
					dr("from") = _case.source
				End If
			End If
			If dt.Columns.Contains("to") Then
				If _lastSink Is Nothing Then
					dr("to") = DBNull.Value
				Else
					dr("to") = _lastSink
				End If
			End If
			If dt.Columns.Contains("completed") Then
				dr("completed") = _nrCompleteCases
			End If
			If dt.Columns.Contains("start time") Then
				dr("start time") = _startTime
			End If
			If dt.Columns.Contains("end time") Then
				dr("end time") = _endTime
			End If
			If dt.Columns.Contains("cycle time") Then
				dr("cycle time") = _cycleTime
			End If
			If dt.Columns.Contains("cost") Then
				dr("cost") = _totalCost
			End If
			If dt.Columns.Contains("work time") Then
				dr("work time") = _totalAllocatedProcessingTime
			End If
			If dt.Columns.Contains("wait time") Then
				dr("wait time") = _totalPastWaitingTime
			End If
			If dt.Columns.Contains("productions") Then
				dr("productions") = _nrProductions
			End If
			If dt.Columns.Contains("pending jobs") Then
				dr("pending jobs") = nrPendingJobs()
			End If
			dt.Rows.Add(dr)
		End Sub

	End Class

#End Region

#Region "private interface"

	''' <summary>
	''' Hashtable does not accept a Nothing key, so events without a case go to the separate
	''' `_uncasedReport` record instead.
	''' </summary>
	Private _caseReports As Hashtable = New Hashtable
	Private _uncasedReport As PNMLCaseReport = New PNMLCaseReport(Nothing)

#End Region

#Region "protected interface"

	Protected ReadOnly Property Cases() As IEnumerable
		Get
			Return _caseReports.Keys
		End Get
	End Property
	''' <summary>
	''' Supplies monitoring time, role times and per-case collections to this report and to every
	''' report derived from it. IsDerived is False only when this object is its own `_original`.
	''' </summary>
	Protected _original As PNMLGameReporter
	Protected _isAggregated As Boolean = False

#End Region

#Region "public interface"

	Public ReadOnly Property IsDerived() As Boolean
		Get
			Return Not _original Is Me
		End Get
	End Property
	Public ReadOnly Property IsAggregated() As Boolean
		Get
			Return _isAggregated
		End Get
	End Property
	''' <summary>
	''' Collapses all cases into one merged record, whose span runs from the earliest start to the
	''' latest end.
	''' </summary>
	Public ReadOnly Property TotalTimeBetweenEvents() As Double
		Get
			Return CollapsedIntoSingleCase.TotalTime
		End Get
	End Property
	''' <summary>
	''' Returns 0 while the reporter has not started, which RolesToTable relies on to avoid dividing
	''' by zero.
	''' </summary>
	Public ReadOnly Property TotalTimeMonitored() As Double
		Get
			If Double.IsNegativeInfinity(_original.StartTime) Then Return 0
			Return _original.Now - _original.StartTime
		End Get
	End Property
	Public Overridable ReadOnly Property TotalRoleTime() As IMap2Double
		Get
			Return _original.TotalRoleTime
		End Get
	End Property
	Public Overridable ReadOnly Property AllocatedRoleTime() As IMap2Double
		Get
			Return _original.AllocatedRoleTime
		End Get
	End Property
#End Region

#Region "protected methods"

	Protected Sub Clear()
		_caseReports.Clear()
		_uncasedReport = New PNMLCaseReport(Nothing)
	End Sub
	''' <summary>
	''' Reading an unseen case creates and stores an empty record, so the getter can add keys. The
	''' loops below only read keys that are already present.
	''' </summary>
	Default Protected Property item(ByVal tokenCase As PNMLCase) As PNMLCaseReport
		Get
			If tokenCase Is Nothing Then Return _uncasedReport
			If Not _caseReports.ContainsKey(tokenCase) Then _
					_caseReports.Add(tokenCase, New PNMLCaseReport(tokenCase))
			Return _caseReports.Item(tokenCase)
		End Get
		Set(ByVal Value As PNMLCaseReport)
			If tokenCase Is Nothing Then
				_uncasedReport = Value
			Else
				If Not _caseReports.ContainsKey(tokenCase) Then
					_caseReports.Add(tokenCase, Value)
				Else
					_caseReports.Item(tokenCase) = Value
				End If
			End If
		End Set
	End Property

#End Region

#Region "public methods"

	''' <summary>
	''' Busy percentage is computed as 100 × (total − allocated role time) / (role count × monitored
	''' time). For example, 50 units over a count of 2 and a monitored time of 100 gives 25%. Roles
	''' with a count of zero or less are skipped. The role object column is hidden, and the display
	''' name is shown instead.
	''' </summary>
	Public Overridable Function RolesToTable() As DataTable
		Dim result As New DataTable("resource usage")
		' A throwaway role is built only to obtain the column type.
		Dim colType As Type = (New PNMLRole("", New PNMLDocument)).GetType
		result.Columns.Add(New DataColumn("role", colType))
		result.Columns.Add(New DataColumn("rolename", Type.GetType("System.String")))
		result.Columns.Add(New DataColumn("% busy", Type.GetType("System.Double")))
		result.Columns("role").ColumnMapping = MappingType.Hidden
		Dim monitoredTime As Double = Me.TotalTimeMonitored
		' Returns the table with its columns but no rows when nothing was monitored.
		If monitoredTime = 0 Then Return result
		Dim busyTimeAllocated As IMap2Double = Me.TotalRoleTime.ElementWise( _
				AddressOf Map2Double.SubtractDouble, Me.AllocatedRoleTime)
		Dim totalRoleBeats As Integer
		For Each role As PNMLRole In busyTimeAllocated.Domain
			totalRoleBeats = role.Count
			If totalRoleBeats <= 0 Then Continue For
			Dim dr As DataRow = result.NewRow
			dr("role") = role
			dr("rolename") = PNMLImaging.Features.NameToDisplay(role)
			dr("% busy") = 100 * busyTimeAllocated.Item(role) / (totalRoleBeats * monitoredTime)
			result.Rows.Add(dr)
		Next
		Return result
	End Function
	''' <summary>
	''' Column choice depends on aggregation and fullMode. Rows come from each case record.
	''' Aggregated reports also get the "uncased" row and a "collected" count per emitter and
	''' collector pair, drawn from the original reporter. Non-aggregated reports show completion as
	''' yes/no.
	''' </summary>
	Public Overridable Function ToTable(ByVal fullMode As Boolean) As DataTable
		'return the the content of a table or view
		Dim result As New DataTable("run results")
		If Not Me.IsAggregated Then
			'"collected" only make sense in aggregated cases
			'all collected tokens come from the parallel (virtual) case above all cases
			result.Columns.Add(New DataColumn("case", Type.GetType("System.Int32")))
		End If
		' A throwaway transition is built only to obtain the column type for "from" and "to".
		Dim colType As Type = (New PNMLTransition( _
				PNMLTransition.e_firingSemantics.discrete, Point.Empty, Size.Empty, _
				New PNMLDocument)).GetType
		result.Columns.Add(New DataColumn("from", colType))
		result.Columns.Add(New DataColumn("to", colType))
		If Me.IsAggregated Then _
				result.Columns.Add(New DataColumn("collected", Type.GetType("System.Int32")))
		If Me.IsAggregated Then
			'here we don't care about which token goes where
			result.Columns.Add(New DataColumn("completed", Type.GetType("System.Int32")))
		Else
			'translate completed in a boolean flag and use for sorting
			result.Columns.Add(New DataColumn("completed", Type.GetType("System.String")))
		End If
		result.Columns.Add(New DataColumn("wait time", Type.GetType("System.Double")))
		result.Columns.Add(New DataColumn("cycle time", Type.GetType("System.Double")))
		result.Columns.Add(New DataColumn("work time", Type.GetType("System.Double")))
		result.Columns.Add(New DataColumn("cost", Type.GetType("System.Double")))
		If fullMode Then
			result.Columns.Add(New DataColumn("start time", Type.GetType("System.Double")))
			result.Columns.Add(New DataColumn("end time", Type.GetType("System.Double")))
			result.Columns.Add(New DataColumn("pending jobs", Type.GetType("System.Int32")))
			result.Columns.Add(New DataColumn("productions", Type.GetType("System.Int32")))
		End If
		For Each [case] As PNMLCase In _caseReports.Keys
			Me([case]).AddAsTableRows(result)
		Next
		If result.Columns.Contains("collected") Then
			' Sums collector counts per source emitter over the original reporter's cases. The
			' first map per emitter is cloned, so the additions do not change the reporter's own
			' maps.
			Dim totalNrCollections As New Hashtable
			'tabulates which complete cases pass through the collector from which emitor
			'this tokens are attributed to the "before everything" case
			For Each [case] As PNMLCase In _original.Cases
				If Not totalNrCollections.ContainsKey([case].source) Then
					totalNrCollections.Add([case].source, _original([case]).NrCollections.Clone)
				Else
					totalNrCollections(([case].source)) = _
							DirectCast(totalNrCollections(([case].source)), _
							IMap2Double).ElementWise(AddressOf Map2Double.AddDouble, _
							_original([case]).NrCollections)
				End If
			Next
			Me(Nothing).AddAsTableRows(result)
			For Each dr As DataRow In result.Rows
				'make sure no double counting happens or completed cases don't pass collector
				Try
					Dim emitor As PNMLTransition = DirectCast(dr("from"), PNMLTransition)
					Dim collector As PNMLTransition = DirectCast(dr("to"), PNMLTransition)
					dr("collected") = CInt(DirectCast(totalNrCollections(emitor), IMap2Double).Item(collector))
					' Zeroing the pair after use keeps the loop below from reporting the same
					' collections again.
					DirectCast(totalNrCollections(emitor), IMap2Double).Item(collector) = 0
				Catch ex As InvalidCastException
				End Try
			Next
			' Emitter and collector pairs are added as their own rows with "completed" set to 0.
			For Each emitor As PNMLTransition In totalNrCollections.Keys
				For Each collector As PNMLTransition In _
						DirectCast(totalNrCollections(emitor), IMap2Double).Domain
					Dim dr As DataRow = result.NewRow
					dr("from") = emitor
					dr("to") = collector
					dr("collected") = _
							DirectCast(totalNrCollections(emitor), IMap2Double).Item(collector)
					dr("completed") = 0
					result.Rows.Add(dr)
				Next
			Next
		End If
		' "completed" is a String column here, so an integer count such as 2 is stored as "2" and
		' CInt reads it back before it is replaced by yes/no.
		If Not Me.IsAggregated Then
			For Each dr As DataRow In result.Rows
				If CInt(dr("completed")) = 0 Then
					dr("completed") = "no"
				Else
					dr("completed") = "yes"
				End If
			Next
			result.Columns("completed").ColumnName = "completed?"
		End If
		Return result
	End Function
	''' <summary>
	''' Groups records using the comparer. Each case is checked against earlier group
	''' representatives, comparing their unmerged records in Me. With no match and no match against
	''' the uncased record, the case starts a new group from a clone. Otherwise it is merged into
	''' the matching group, or into the uncased record when combineWith stays Nothing. With
	''' AlwaysEquivalent, the first case already matches the uncased record, so every case folds
	''' into it.
	''' </summary>
	Private Function aggregated(ByVal comparer As ComparePNMLCaseReportDelegate) _
			As PNMLGameReport
		Dim result As New PNMLGameReport
		result._original = _original
		result._isAggregated = True
		' Shared by reference for now; Combined returns new objects, so this report's record is
		' not mutated.
		result(Nothing) = Me(Nothing)
		Dim enumeratedCases As New Hashtable
		For Each cr As PNMLCase In _caseReports.Keys
			Dim combineWith As PNMLCase = Nothing
			For Each enumCase As PNMLCase In enumeratedCases.Keys
				If Not comparer.Invoke(Me(enumCase), Me(cr)) Then Continue For
				combineWith = enumCase
				Exit For
			Next
			If combineWith Is Nothing AndAlso Not comparer.Invoke(Me(Nothing), Me(cr)) Then
				enumeratedCases.Add(cr, Me(cr))
				result(cr) = Me(cr).Clone
			Else   'combine all cases together
				result(combineWith) = result(combineWith).Combined(Me(cr))
			End If
		Next
		Return result
	End Function
	''' <summary>
	''' Reads the uncased record because AlwaysEquivalent folds every case into it.
	''' </summary>
	Private Function CollapsedIntoSingleCase() As PNMLCaseReport
		Return aggregated(AddressOf PNMLCaseReport.AlwaysEquivalent).item(Nothing)
	End Function
	Public Overridable Function AggregatedBySourceAndSink() As PNMLGameReport
		Return aggregated(AddressOf PNMLCaseReport.HaveSameSourceAndSink)
	End Function
	Public Function WithTotalsAveraged() As PNMLGameReport
		Return filtered(AddressOf PNMLCaseReport.AverageTotals)
	End Function
	''' <summary>
	''' Applies the transform to every case record and to the uncased record, and keeps the
	''' aggregation flag.
	''' </summary>
	Private Overloads Function filtered(ByVal selector As ModifyPNMLCaseReportDelegate) _
			As PNMLGameReport
		Dim result As New PNMLGameReport
		result._original = _original
		result._isAggregated = _isAggregated
		For Each cr As PNMLCase In _caseReports.Keys
			result(cr) = selector.Invoke(Me(cr))
		Next
		result(Nothing) = selector.Invoke(Me(Nothing))
		Return result
	End Function
	''' <summary>
	''' Keeps clones of the records that pass the predicate. If the uncased record fails, the result
	''' keeps its fresh empty one.
	''' </summary>
	Private Overloads Function filtered(ByVal selector As SelectPNMLCaseReportDelegate) _
			As PNMLGameReport
		Dim result As New PNMLGameReport
		result._original = _original
		result._isAggregated = _isAggregated
		For Each cr As PNMLCase In _caseReports.Keys
			If selector.Invoke(Me(cr)) Then _
					result(cr) = Me(cr).Clone
		Next
		If selector.Invoke(Me(Nothing)) Then
			result(Nothing) = Me(Nothing).Clone
		End If
		Return result
	End Function
	''' <summary>
	''' A copy through a predicate that accepts every record.
	''' </summary>
	Public Function Clone() As PNMLGameReport
		Return filtered(AddressOf PNMLCaseReport.Everything)
	End Function
	Public Function OnlyFromEmitorToCollector() As PNMLGameReport
		Return filtered(AddressOf PNMLCaseReport.FromEmitorToCollector)
	End Function
	Public Function OnlyComplete() As PNMLGameReport
		Return filtered(AddressOf PNMLCaseReport.IsComplete)
	End Function
	Public Function OnlyIncomplete() As PNMLGameReport
		Return filtered(AddressOf PNMLCaseReport.IsIncomplete)
	End Function
	''' <summary>
	''' The uncased record is added to the count only when it has seen events.
	''' </summary>
	Public Function Count() As Integer
		'return total number of instances monitored in this report
		If PNMLCaseReport.IsUsed(_uncasedReport) Then Return _caseReports.Count + 1
		Return _caseReports.Count
	End Function

#End Region

End Class
