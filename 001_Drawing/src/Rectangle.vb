' Represents a shape as a center point plus a half-width and half-height, and snaps coordinates to
' a grid. RectangleByC derives its edges from the center and radius, and places square handles at
' the nine positions whose signs HitTesting supplies. It picks the handle under a point and builds
' the Matrix that rescales the shape while a handle is dragged. Grid keeps its origin and spacing
' in one Rectangle, with a per-axis snap tolerance.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Drawing.HitTesting

Public Class RectangleByC
    Public Sub Offset(ByVal dxy As Point)
        CenterX += dxy.X
        CenterY += dxy.Y
    End Sub
    Dim _center As Point
    Property Center() As Point
        Get
            Return _center
        End Get
        Set(ByVal Value As Point)
            _center = Value
        End Set
    End Property
    Dim _radius As Size
    Property Radius() As Size
        Get
            Return _radius
        End Get
        Set(ByVal Value As Size)
            _radius = Value
        End Set
    End Property
    Public Sub New()
    End Sub
    Public Sub New(ByVal c As Point, ByVal r As Size)
        _center = c
        _radius = r
    End Sub
    Public Sub New(ByVal rect As Rectangle)
        ' >> binds looser than +, so this halves the edge sum, rounding toward negative infinity.
        ' A rectangle at X 0 with width 5 becomes center 2 and radius 2, and converts back with
        ' width 4.
        _center = New Point(rect.Left + rect.Right >> 1, rect.Top + rect.Bottom >> 1)
        _radius = New Size(rect.Width >> 1, rect.Height >> 1)
    End Sub
    Shared ReadOnly Property Origin() As RectangleByC
        Get
            Return New RectangleByC(Point.Empty, Size.Empty)
        End Get
    End Property
    ReadOnly Property IsOrigin() As Boolean
        Get
            Return Center.IsEmpty AndAlso Radius.IsEmpty
        End Get
    End Property
    Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not (TypeOf obj Is RectangleByC) Then
            Return False
        End If
        Dim ac As RectangleByC = CType(obj, RectangleByC)
        Return Center.Equals(ac.Center) AndAlso Radius.Equals(ac.Radius)
    End Function
    Property CenterX() As Integer
        Get
            Return _center.X
        End Get
        Set(ByVal Value As Integer)
            _center.X = Value
        End Set
    End Property
    Property CenterY() As Integer
        Get
            Return _center.Y
        End Get
        Set(ByVal Value As Integer)
            _center.Y = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting an edge moves the whole shape and keeps the radius. With center 10 and radius 4,
    ''' setting Left to 0 shifts the center to 4.
    ''' </summary>
    Property Left() As Integer
        Get
            Return CenterX - Radius.Width
        End Get
        Set(ByVal Value As Integer)
            CenterX += Value - Left
        End Set
    End Property
    Property Right() As Integer
        Get
            Return Center.X + Radius.Width
        End Get
        Set(ByVal Value As Integer)
            CenterX += Value - Right
        End Set
    End Property
    Property Top() As Integer
        Get
            Return Center.Y - Radius.Height
        End Get
        Set(ByVal Value As Integer)
            CenterY += Value - Top
        End Set
    End Property
    Property Bottom() As Integer
        Get
            Return Center.Y + Radius.Height
        End Get
        Set(ByVal Value As Integer)
            CenterY += Value - Bottom
        End Set
    End Property
    ReadOnly Property Dimension() As Size
        Get
            Return New Size(Right - Left, Bottom - Top)
        End Get
    End Property
    ReadOnly Property ToRectangle() As Rectangle
        Get
            Return New Rectangle(Left, Top, Right - Left, Bottom - Top)
        End Get
    End Property
    ReadOnly Property Clone() As RectangleByC
        Get
            Return New RectangleByC(Center, Radius)
        End Get
    End Property
    ReadOnly Property Union(ByVal rect As RectangleByC) As RectangleByC
        Get
            ' The bounding box goes back through the Rectangle constructor, so an odd union width
            ' is rounded down by one.
            Return New RectangleByC(Rectangle.Union(ToRectangle, rect.ToRectangle))
        End Get
    End Property
    ''' <summary>
    ''' Maps the shape to where it should be after handle dir is dragged by dxy. It returns the
    ''' identity when nothing would change or dir is Outside, and a plain translation for Inside.
    ''' Otherwise it returns a scale anchored at the opposite edge or corner.
    ''' </summary>
    ReadOnly Property Transform(ByVal dxy As Point, ByVal dir As RectangleHit) As Matrix
        Get
            Dim m As New Matrix()
            If IsOrigin OrElse dxy.IsEmpty Then Return m

            Select Case dir
                Case RectangleHit.Outside
                    Return m
                Case RectangleHit.Inside
                    m.Translate(dxy.X, dxy.Y)
                    Return m
            End Select
            ' p is the signed offset from the center to the dragged handle, so the fixed anchor is
            ' the center minus p.
            Dim p As Point = New Point(Horizontally(dir) * Radius.Width, Vertically(dir) * Radius.Height)
            ' With Append, the steps run in order: move the anchor to the origin, scale, then move
            ' it back, so the anchor stays in place.
            m.Translate(-CenterX + p.X, -CenterY + p.Y, MatrixOrder.Append)
            Dim sx As Single = 1.0!
            ' The diameter is the signed span from the anchor to the dragged handle. With center X
            ' 50 and radius 20, dragging Right by 10 gives a span of 40 and sx of 50/40 = 1.25, so
            ' edge 70 goes to 80 and 30 stays. An edge midpoint has a zero span across, so that
            ' axis keeps scale 1.
            Dim diameter As Point = New Point(2 * p.X, 2 * p.Y)
            If diameter.X <> 0 Then
                sx = CType(CType(diameter.X + dxy.X, Double) / CType(diameter.X, Double), Single)
            End If
            Dim sy As Single = 1.0!
            If diameter.Y <> 0 Then
                sy = CType(CType(diameter.Y + dxy.Y, Double) / CType(diameter.Y, Double), Single)
            End If
            m.Scale(sx, sy, MatrixOrder.Append)
            m.Translate(CenterX - p.X, CenterY - p.Y, MatrixOrder.Append)
            Return m
        End Get
    End Property
    ''' <summary>
    ''' Builds a square of half-size radius centred on the handle point. Inside and Outside both
    ''' yield a square at the shape's center.
    ''' </summary>
    ReadOnly Property Handle(ByVal dir As RectangleHit, ByVal radius As Integer) As RectangleByC
        Get
            Dim s As New Size(radius, radius)
            Dim crect As New RectangleByC(Center, s)
            Dim c As RectangleByC = crect.Clone
            c.Offset(New Point(Me.Radius.Width * Horizontally(dir), Me.Radius.Height * Vertically(dir)))
            Return c
        End Get
    End Property
    ReadOnly Property HandleHit(ByVal p As Point, ByVal radius As Integer) As RectangleHit
        Get
            Dim d As RectangleHit
            ' Handles are tried in RectangleHits order, so a point in the central square reports
            ' Inside before Outside is reached.
            For Each d In RectangleHits
                Dim r As Rectangle = Handle(d, radius).ToRectangle
                If r.Contains(p) Then Return d
            Next d
            If ToRectangle.Contains(p) Then Return RectangleHit.Inside
            Return RectangleHit.Outside
        End Get
    End Property
End Class
Public Class Grid
    Dim _rect As Rectangle = Rectangle.Empty
    Property Offset() As Point
        Get
            Return _rect.Location
        End Get
        Set(ByVal Value As Point)
            _rect.Location = Value
        End Set
    End Property
    Property Size() As Size
        Get
            Return _rect.Size
        End Get
        Set(ByVal Value As Size)
            _rect.Size = Value
        End Set
    End Property
    Dim _snapDistance As Size
    Property SnapDistance() As Size
        Get
            Return _snapDistance
        End Get
        Set(ByVal Value As Size)
            _snapDistance = Value
        End Set
    End Property
    Public Sub New(ByVal os As Point, ByVal sz As Size, ByVal sd As Size)
        Offset = os
        Size = sz
        SnapDistance = sd
    End Sub
    ReadOnly Property Clone() As Grid
        Get
            Return New Grid(Offset, Size, SnapDistance)
        End Get
    End Property
    Private Shared ReadOnly Property diffToGrid(ByVal l As Integer, ByVal spacing As Integer, ByVal offset As Integer, ByVal snapDistance As Integer) As Integer
        Get
            If spacing = 0 Then Return 0
            ' Rounds to the nearest line with Convert.ToInt32, which takes ties to even. With
            ' spacing 10 and offset 0, l 23 gives -3, l 25 gives -5 and l 35 gives +5.
            Dim n As Integer = Convert.ToInt32(CType(l - offset, Double) / CType(spacing, Double)) * spacing + offset - l
            ' A coordinate farther than the tolerance from its nearest line is left alone.
            If Math.Abs(n) > snapDistance Then Return 0
            Return n
        End Get
    End Property
    Private ReadOnly Property hSnapped(ByVal p As Point) As Point
        Get
            Return New Point(p.X + diffToGrid(p.X, Size.Width, Offset.X, SnapDistance.Width), p.Y)
        End Get
    End Property
    Private ReadOnly Property vSnapped(ByVal p As Point) As Point
        Get
            Return New Point(p.X, p.Y + diffToGrid(p.Y, Size.Height, Offset.Y, SnapDistance.Height))
        End Get
    End Property
    ''' <summary>
    ''' With positive spacing, pushes each edge outward onto a grid line: left and top move only
    ''' toward smaller values or stay, and right and bottom only toward larger ones. Edges beyond
    ''' the snap tolerance stay put.
    ''' </summary>
    ReadOnly Property Expanded(ByVal rect As Rectangle) As Rectangle
        Get
            Dim l As Point = rect.Location
            Dim r As Point = New Point(rect.Right, rect.Bottom)
            Dim dx1 As Integer = diffToGrid(l.X, Size.Width, Offset.X, SnapDistance.Width)
            ' A positive shift would pull the left edge inward, so the line one spacing lower is
            ' taken instead. With spacing 10 and tolerance 10, left 27 gives +3, then -7, ending
            ' at 20.
            If dx1 > 0 Then
                dx1 -= Size.Width
            End If
            Dim dy1 As Integer = diffToGrid(l.Y, Size.Height, Offset.Y, SnapDistance.Height)
            If dy1 > 0 Then
                dy1 -= Size.Height
            End If
            Dim dx2 As Integer = diffToGrid(r.X, Size.Width, Offset.X, SnapDistance.Width)
            If dx2 < 0 Then
                dx2 += Size.Width
            End If
            Dim dy2 As Integer = diffToGrid(r.Y, Size.Height, Offset.Y, SnapDistance.Height)
            If dy2 < 0 Then
                dy2 += Size.Height
            End If
            l = New Point(l.X + dx1, l.Y + dy1)
            r = New Point(r.X + dx2, r.Y + dy2)
            Return New Rectangle( _
                New Point(l.X, l.Y), _
                New Size(r.X - l.X, r.Y - l.Y))
        End Get
    End Property
End Class
