' Draws as many processing times as the third argument says from a gamma distribution with the
' mean and deviation of the first two, numbering each draw with an IdFactory and taking an undo
' snapshot before it. Then undoes the last draw and redoes it, printing the draws each time.
Imports PNMLUtilities

Module Program
    ''' <summary>The numbered draws, restorable as a whole.</summary>
    Private Class Draws
        Implements IRestorable
        Public Items As New List(Of String)
        Public Function Backup() As Object Implements IRestorable.Backup
            Return New List(Of String)(Items)
        End Function
        Public Sub Restore(ByVal b As Object) Implements IRestorable.Restore
            Items = New List(Of String)(DirectCast(b, List(Of String)))
        End Sub
    End Class

    Sub Main(ByVal args() As String)
        Dim gamma As New GammaDistribution
        gamma.Mean = CDbl(args(0))
        gamma.Deviation = CDbl(args(1))
        Console.WriteLine("gamma: " & gamma.NrExponentialDraws & " exponential draws of mean " & gamma.ExponentialMean)
        Dim gen As New SeedableUniform01RandomGenerator(1)
        Dim ids As New IdFactory
        Dim draws As New Draws
        Dim undo As New UndoManager(draws)
        Dim sum As Double = 0
        For i As Integer = 1 To CInt(args(2))
            undo.ToUndo()
            Dim t As Double = gamma.Random(gen)
            sum += t
            draws.Items.Add("#" & ids.NextId & " " & t.ToString("0.00"))
        Next
        Console.WriteLine("drawn:   " & String.Join(", ", draws.Items) & " (average " & (sum / draws.Items.Count).ToString("0.00") & ")")
        undo.Undo()
        Console.WriteLine("undone:  " & String.Join(", ", draws.Items))
        undo.Redo()
        Console.WriteLine("redone:  " & String.Join(", ", draws.Items))
    End Sub
End Module
