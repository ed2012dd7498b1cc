' Classifies where a point falls on a rectangle as one of nine handle positions or outside, and
' maps each position to a horizontal and vertical sign. Horizontally and Vertically give -1, 0 or
' 1 per axis. The Left through Bottom tests are derived from those two signs alone, so they always
' agree with them. RectangleHits fixes the order in which handle positions are tried when
' hit-testing.
Public Module HitTesting
    Public Enum RectangleHit
        Outside
        LeftTop
        CenterTop
        RightTop
        LeftMiddle
        Inside
        RightMiddle
        LeftBottom
        CenterBottom
        RightBottom
    End Enum
    ''' <summary>
    ''' Corners come first, then edge midpoints, then Inside, then Outside. HandleHit returns the
    ''' first handle box that contains the point, so where a corner box overlaps an edge box the
    ''' corner wins.
    ''' </summary>
    Private _all() As RectangleHit = New RectangleHit() {RectangleHit.LeftTop, RectangleHit.RightTop, RectangleHit.LeftBottom, RectangleHit.RightBottom, RectangleHit.CenterTop, RectangleHit.LeftMiddle, RectangleHit.RightMiddle, RectangleHit.CenterBottom, RectangleHit.Inside, RectangleHit.Outside}
    ''' <summary>
    ''' Returns the same shared array on every call, so reordering its contents changes the search
    ''' order for every caller.
    ''' </summary>
    ReadOnly Property RectangleHits() As RectangleHit()
        Get
            Return _all
        End Get
    End Property
    ReadOnly Property Horizontally(ByVal dir As RectangleHit) As Integer
        Get
            Select Case dir
                Case RectangleHit.LeftTop, RectangleHit.LeftMiddle, RectangleHit.LeftBottom
                    Return -1
                Case RectangleHit.RightTop, RectangleHit.RightMiddle, RectangleHit.RightBottom
                    Return 1
            End Select
            ' The center column, Inside and Outside all give 0 here.
            Return 0
        End Get
    End Property
    ReadOnly Property Vertically(ByVal dir As RectangleHit) As Integer
        Get
            Select Case dir
                Case RectangleHit.LeftTop, RectangleHit.CenterTop, RectangleHit.RightTop
                    Return -1
                Case RectangleHit.LeftBottom, RectangleHit.CenterBottom, RectangleHit.RightBottom
                    Return 1
            End Select
            Return 0
        End Get
    End Property
    ReadOnly Property Hit(ByVal dir As RectangleHit) As Boolean
        Get
            Select Case dir
                Case RectangleHit.Outside
                    Return False
            End Select
            Return True
        End Get
    End Property
    readonly Property Left(byval dir as RectangleHit) as boolean
        Get
            Return Horizontally(dir) = -1
        End Get
    End Property
    ''' <summary>
    ''' Also true for Inside and Outside, which sit in no column; Middle likewise holds for both.
    ''' </summary>
    readonly Property Center(byval dir as RectangleHit) as boolean
        Get
            Return Horizontally(dir) = 0
        End Get
    End Property
    readonly Property Right(byval dir as RectangleHit) as boolean
        Get
            Return Horizontally(dir) = 1
        End Get
    End Property
    readonly Property Top(byval dir as RectangleHit) as boolean
        Get
            Return Vertically(dir) = -1
        End Get
    End Property
    readonly Property Middle(byval dir as RectangleHit) as boolean
        Get
            Return Vertically(dir) = 0
        End Get
    End Property
    readonly Property Bottom(byval dir as RectangleHit) as boolean
        Get
            Return Vertically(dir) = 1
        End Get
    End Property
End Module
