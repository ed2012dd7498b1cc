' Dragging a shape's handles and snapping it to a grid, through Drawing's RectangleByC and Grid.
Imports System.Drawing.Drawing2D
Imports Drawing
Imports Drawing.HitTesting

Public Class DrawingTests
    <Fact>
    Public Sub DraggingTheRightHandleStretchesAwayFromTheLeftEdge()
        Dim r As New RectangleByC(New Point(50, 50), New Size(20, 10))
        Assert.Equal(RectangleHit.RightMiddle, r.HandleHit(New Point(70, 50), 3))
        Dim pts() As Point = {New Point(30, 50), New Point(70, 50)}
        r.Transform(New Point(10, 0), RectangleHit.RightMiddle).TransformPoints(pts)
        Assert.Equal(New Point(30, 50), pts(0))
        Assert.Equal(New Point(80, 50), pts(1))
    End Sub

    <Fact>
    Public Sub HandleHitPrefersCornersThenInsideThenOutside()
        Dim r As New RectangleByC(New Point(50, 50), New Size(4, 4))
        ' The corner and edge handles overlap at (48, 46): the corner wins.
        Assert.Equal(RectangleHit.LeftTop, r.HandleHit(New Point(48, 46), 3))
        Assert.Equal(RectangleHit.Inside, r.HandleHit(New Point(50, 50), 1))
        Assert.Equal(RectangleHit.Outside, r.HandleHit(New Point(90, 90), 1))
    End Sub

    <Fact>
    Public Sub GridExpandsEdgesOutwardWithinTheSnapDistance()
        Dim g As New Grid(Point.Empty, New Size(10, 10), New Size(10, 2))
        ' X edges move outward to grid lines; Y edges lie farther than 2 from a line and stay.
        Assert.Equal(New Rectangle(20, 25, 20, 10), g.Expanded(New Rectangle(27, 25, 6, 10)))
    End Sub
End Class
