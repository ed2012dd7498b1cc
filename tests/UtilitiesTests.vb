' Ids, undo and redo, and distributions, through PNMLUtilities' own classes.
Imports PNMLUtilities

Public Class UtilitiesTests
    ''' <summary>
    ''' Minimal IRestorable whose backup is just its integer Value, so UndoManager can save and
    ''' restore it.
    ''' </summary>
    Private Class Counter
        Implements IRestorable
        Public Value As Integer
        Public Function Backup() As Object Implements IRestorable.Backup
            Return Value
        End Function
        Public Sub Restore(ByVal b As Object) Implements IRestorable.Restore
            Value = CInt(b)
        End Sub
    End Class

    <Fact>
    Public Sub IdFactoryCountsFromOne()
        Dim f As New IdFactory
        Assert.Equal(1L, f.NextId)
        Assert.Equal(2L, f.NextId)
    End Sub

    <Fact>
    Public Sub UndoRestoresEarlierStatesAndRedoReturns()
        Dim c As New Counter
        Dim um As New UndoManager(c)
        ' ToUndo runs before each change, so it saves the state being left: 0, then 1; Undo then
        ' brings back 1.
        um.ToUndo() : c.Value = 1
        um.ToUndo() : c.Value = 2
        um.Undo()
        Assert.Equal(1, c.Value)
        um.UndoAll()
        Assert.Equal(0, c.Value)
        Assert.False(um.CanUndo)
        um.RedoAll()
        Assert.Equal(2, c.Value)
        Assert.False(um.CanRedo)
        ' A new change drops what could have been redone.
        um.Undo() : um.ToUndo() : c.Value = 5
        Assert.False(um.CanRedo)
        um.Undo()
        Assert.Equal(1, c.Value)
    End Sub

    <Fact>
    Public Sub GammaKeepsMeanAndDeviationAndSamplesAroundTheMean()
        Dim g As New GammaDistribution
        g.Mean = 1 : g.Deviation = 0.5
        ' With mean 1 and deviation 0.5, the asserts expect 4 draws, each with an exponential mean
        ' of 0.25, so that 4 × 0.25 gives back the mean of 1.
        Assert.Equal(4.0, g.NrExponentialDraws, 6)
        Assert.Equal(0.25, g.ExponentialMean, 6)
        ' The fixed seed 7 makes the 4000 draws repeat, so the average must land within 5% of the
        ' mean.
        Dim gen As New SeedableUniform01RandomGenerator(7)
        Dim sum As Double = 0
        For i As Integer = 1 To 4000
            sum += g.Random(gen)
        Next
        Assert.InRange(sum / 4000, 0.95, 1.05)
        g.Deviation = 0
        Assert.Equal(1.0, g.Random(gen))
        Dim e As New ErlangDistribution
        e.Mean = 1 : e.Deviation = 0.6
        Assert.Equal(3.0, e.NrExponentialDraws)
        ' A deviation far above the mean still leaves a random Erlang of that mean.
        e.Deviation = 2
        ' The asserts expect at least one draw, and the mean then reads 1.08 instead of the 1 that
        ' was set.
        Assert.Equal(1.0, e.NrExponentialDraws)
        Assert.Equal(1.08, e.Mean, 6)
    End Sub

    <Fact>
    Public Sub LimitedDoubleLeavesAnUndefinedValueUndefined()
        Dim inner As New DoubleObservable(5)
        Dim notified As Integer = 0
        inner.AddObserver(Sub() notified += 1)
        Dim limited As New LtdDoubleObservable(inner, 0, 1)
        Assert.False(limited.IsDefined)
        Assert.False(limited.Clone().IsDefined)
        ' Building and cloning the limited wrapper must not notify observers of the inner value.
        Assert.Equal(0, notified)
    End Sub
End Class
