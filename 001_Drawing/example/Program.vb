' A shape centred at (50, 50), 40 wide and 20 high, is grabbed at the point given by the first two
' arguments and dragged by the last two. Prints the handle that was hit, the shape after the drag,
' and the shape expanded onto a 10 by 10 grid that snaps within 5.
Imports Drawing
Imports Drawing.HitTesting

Module Program
    Sub Main(ByVal args() As String)
        Dim grab As New Point(CInt(args(0)), CInt(args(1)))
        Dim drag As New Point(CInt(args(2)), CInt(args(3)))
        Dim shape As New RectangleByC(New Point(50, 50), New Size(20, 10))
        Dim hit As RectangleHit = shape.HandleHit(grab, 3)
        Console.WriteLine("shape " & shape.ToRectangle.ToString() & ", grabbed at " & grab.ToString() & ": " & hit.ToString())

        Dim corners() As Point = {New Point(shape.Left, shape.Top), New Point(shape.Right, shape.Bottom)}
        shape.Transform(drag, hit).TransformPoints(corners)
        Dim dragged As Rectangle = Rectangle.FromLTRB(corners(0).X, corners(0).Y, corners(1).X, corners(1).Y)
        Console.WriteLine("dragged by " & drag.ToString() & ": " & dragged.ToString())

        Dim grid As New Grid(Point.Empty, New Size(10, 10), New Size(5, 5))
        Console.WriteLine("snapped to the grid: " & grid.Expanded(dragged).ToString())
    End Sub
End Module
