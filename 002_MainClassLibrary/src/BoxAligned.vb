' Box whose sides run along the axes, with lLocation as the bottom-left corner and lWidth and
' lHeight as its extents. Its edges, corners, outline points and translation-only local/global
' transforms are all derived from those three values.
Partial Public Class BoxAligned
    Inherits Box

    ''' <summary>
    ''' Bottom and Left are the minimum coordinates only while the width and height are not
    ''' negative.
    ''' </summary>
    Public Overrides ReadOnly Property Bottom() As Double 'aka MinY
        Get
            Return lLocation(1)
        End Get
    End Property
    Public Overrides ReadOnly Property Left() As Double 'aka MinX
        Get
            Return lLocation(0)
        End Get
    End Property
    Public Overrides ReadOnly Property Right() As Double 'aka MaxX
        Get
            Return lLocation(0) + lWidth
        End Get
    End Property
    Public Overrides ReadOnly Property Top() As Double 'aka MaxY
        Get
            Return lLocation(1) + lHeight
        End Get
    End Property
    Public Function Clone() As BoxAligned
        Return New BoxAligned(Me.X, Me.Y, Me.Width, Me.Height)
    End Function
    Public Overrides Function Clone1() As IBox
        Return Me.Clone
    End Function
    ''' <summary>
    ''' Example: location (2, 4) with width 6 and height 2 gives center (5, 5).
    ''' </summary>
    Public Function GetCenter() As Vector2d
        Return New Vector2d(lLocation(0) + lWidth / 2, lLocation(1) + lHeight / 2)
    End Function
    Public Overrides Function GetBottomRight() As Vector2d
        Return New Vector2d(lLocation(0) + lWidth, lLocation(1))
    End Function
    ''' <summary>
    ''' Points run bottom-left, bottom-right, top-right, top-left. The closed form repeats the first
    ''' point at the end, and both ends are the same Vector2d instance.
    ''' </summary>
    Public Overrides Function GetPoints(ByVal closed As Boolean) As Vector2d()
        If closed Then
            Dim origin As Vector2d = lLocation.Clone
            Return {origin, _
                    New Vector2d(Me.Right, Me.Bottom), _
                    New Vector2d(Me.Right, Me.Top), _
                    New Vector2d(Me.Left, Me.Top), _
                    origin}
        Else
            Return {New Vector2d(Me.Left, Me.Bottom), _
                    New Vector2d(Right, Bottom), _
                    New Vector2d(Right, Top), _
                    New Vector2d(Left, Top)}
        End If
    End Function
    Public Overrides Function GetTopLeft() As Vector2d
        Return New Vector2d(lLocation(0), lLocation(1) + lHeight)
    End Function
    Public Overrides Function GetTopRight() As Vector2d
        Return New Vector2d(lLocation(0) + lWidth, lLocation(1) + lHeight)
    End Function
    Public Sub New()

    End Sub
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double)
        MyBase.New(x, y, width, height)
    End Sub
    Public Sub New(ByVal location As Vector2d, ByVal width As Double, ByVal height As Double)
        MyBase.New(location, width, height)
    End Sub
    ''' <summary>
    ''' The rotated box gets the same location and size with angle 0.
    ''' </summary>
    Public Function ToBoxRotated() As BoxRotated
        Return New BoxRotated(Me.Location, Me.Width, Me.Height, 0)
    End Function
    ''' <summary>
    ''' No rotation is involved, so local coordinates are just offsets from the bottom-left corner;
    ''' TransformToGlobal undoes this.
    ''' </summary>
    Public Overrides Function TransformToLocal(ByVal point As Vector2d) As Vector2d
        Return point - lLocation
    End Function
    Public Overrides Function TransformToGlobal(ByVal localPoint As Vector2d) As Vector2d
        Return localPoint + lLocation
    End Function
End Class
