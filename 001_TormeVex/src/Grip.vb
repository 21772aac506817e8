' Represents a draggable point belonging to an entity, and supplies both its drawing and the bulk
' geometry operations applied to grips. Drawing starts at Draw, which picks a context from the
' grip's selection flag and its entity's GripsSelectable. It then takes the pen, brush and size
' from the entity panel's GripStyle and hands off to DrawInternal, which maps the point and builds
' the polygon for the grip's Appearance. The shared Mirror, Rotate, Scale and pair-based Translate
' read each key grip's point and write the result into the paired value grip's point. The
' list-based Translate and Transform move the given grips' own points instead.
Imports MainClassLibrary
Partial Public Class Grip
    ''' <summary>
    ''' Highlighted and Unselected take the implicit values 1 and 2, while Selected and Locked are
    ''' set to 4 and 8; the contexts are only compared for equality, never combined.
    ''' </summary>
    Private Enum DrawGripContextEnum
        Normal
        Highlighted
        Unselected
        Selected = &H4
        Locked = &H8
    End Enum
    'internal members
    Private lAppearance As GripAppearanceEnum
    Private lEntity As eEntity
    Private lGrippedPoint As Vector2d
    Private lIsSelected As Boolean
    Private lIndex As Integer
    'properties
    Public Property Appearance() As GripAppearanceEnum
        Get
            Return lAppearance
        End Get
        Set(ByVal g As GripAppearanceEnum)
            lAppearance = g
        End Set
    End Property
    Public ReadOnly Property Entity() As eEntity
        Get
            Return Me.lEntity
        End Get
    End Property
    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property GrippedPoint() As Vector2d
        Get
            Return Me.lGrippedPoint
        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return lIndex
        End Get
    End Property
    ''' <summary>
    ''' LinkedGrip overrides this to True, and GripSelection.Add checks this flag before casting a
    ''' grip to LinkedGrip.
    ''' </summary>
    Public Overridable ReadOnly Property IsLinked As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The setter is reachable only inside the assembly; GripSelection sets the flag on add and
    ''' clears it on remove, clear and filtering, so the flag follows membership there.
    ''' </summary>
    Public Property IsSelected() As Boolean
        Get
            Return Me.lIsSelected
        End Get
        Friend Set(ByVal GrpIsSelectedVal As Boolean)
            Me.lIsSelected = GrpIsSelectedVal
        End Set
    End Property
    'ctors
    Public Sub New(ByVal entity As eEntity, ByVal index As Integer, ByVal point As Vector2d)
        Me.lEntity = entity
        lIndex = index
        Me.lGrippedPoint = point
    End Sub
    ''' <summary>
    ''' Rebinds the grip to another entity or index, leaving its point, appearance and selection
    ''' flag as they are.
    ''' </summary>
    Public Sub SetEntityAndIndex(e As eEntity, i As Integer)
        Me.lEntity = e
        lIndex = i
    End Sub
    ''' <summary>
    ''' Needs a non-null entity attached to a panel, since the point is formatted with that panel's
    ''' tracking length format.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return lGrippedPoint.ToString(Me.lEntity.CadPanel.LengthFormatTracking.Format)
    End Function
    'draw
    Friend Shared Sub Draw(grp As Grip, g As Drawing.Graphics, t As ITransformPCS)
        Dim context As DrawGripContextEnum = DrawGripContextEnum.Unselected
        If grp.IsSelected Then
            context = DrawGripContextEnum.Selected
        ElseIf Not grp.Entity.GripsSelectable Then
            context = DrawGripContextEnum.Locked
        End If
        Draw(grp, g, t, context)
    End Sub
    Private Shared Sub Draw(grp As Grip, g As Drawing.Graphics, t As ITransformPCS, ByVal drawOption As DrawGripContextEnum)
        Dim brush As SolidBrush, pen As Pen, sz As Single
        With grp.Entity.CadPanel.GripStyle
            Select Case drawOption
                Case DrawGripContextEnum.Normal
                    pen = .defaultPen
                    brush = .defaultBrush
                    sz = .Size
                Case DrawGripContextEnum.Unselected
                    pen = .defaultPen
                    brush = .defaultBrush
                    sz = .Size
                Case DrawGripContextEnum.Highlighted
                    pen = .highlightedPen
                    brush = .highlightedBrush
                    sz = CSng(.Size * 1.5)
                Case DrawGripContextEnum.Selected
                    pen = .selectedPen
                    brush = .selectedBrush
                    sz = .Size
                ' Locked grips get no brush, so DrawInternal draws only their outline.
                Case DrawGripContextEnum.Locked
                    pen = .lockedPen
                    brush = Nothing
                    sz = .Size
                ' Any context outside the handled cases draws nothing.
                Case Else
                    Return
            End Select
            ' CInt rounds the size half to even: a highlighted grip with style Size 5 becomes 7.5
            ' and is drawn at 8, while Size 7 becomes 10.5 and is drawn at 10.
            DrawInternal(grp, g, t, CInt(sz), pen, brush)
        End With
    End Sub
    ''' <summary>
    ''' Draws the grip centred on its point, size pixels across: a square, a rectangle twice as
    ''' wide, or a triangle pointing left or right. With no brush only the outline is drawn.
    ''' </summary>
    Private Shared Sub DrawInternal(grp As Grip, g As Drawing.Graphics, t As ITransformPCS, size As Integer, pen As Pen, brush As SolidBrush)
        ' The offsets below are added after the transform, so the grip's size does not depend on
        ' the transform's scale.
        Dim c As PointF = t.ToPCS(grp.GrippedPoint)
        Dim h As Single = size / 2.0F
        Dim pts() As PointF
        Select Case grp.Appearance
            Case GripAppearanceEnum.HorizRectangle
                ' With size 8 (h = 4) around c = (100, 50), the rectangle runs from x 92 to 108
                ' and from y 46 to 54, making it 16 by 8.
                pts = {New PointF(c.X - size, c.Y - h), New PointF(c.X + size, c.Y - h), New PointF(c.X + size, c.Y + h), New PointF(c.X - size, c.Y + h)}
            Case GripAppearanceEnum.LeftArrow
                pts = {New PointF(c.X - h, c.Y), New PointF(c.X + h, c.Y - h), New PointF(c.X + h, c.Y + h)}
            Case GripAppearanceEnum.RightArrow
                pts = {New PointF(c.X + h, c.Y), New PointF(c.X - h, c.Y - h), New PointF(c.X - h, c.Y + h)}
            Case Else
                pts = {New PointF(c.X - h, c.Y - h), New PointF(c.X + h, c.Y - h), New PointF(c.X + h, c.Y + h), New PointF(c.X - h, c.Y + h)}
        End Select
        ' Filling before outlining keeps the outline on top of the fill.
        If brush IsNot Nothing Then g.FillPolygon(brush, pts)
        g.DrawPolygon(pen, pts)
    End Sub
    Friend Shared Sub DrawHighlighted(grp As Grip, g As Drawing.Graphics, t As ITransformPCS)
        Draw(grp, g, t, DrawGripContextEnum.Highlighted)
    End Sub
    Friend Shared Sub DrawSelected(grp As Grip, g As Drawing.Graphics, t As ITransformPCS)
        Draw(grp, g, t, DrawGripContextEnum.Selected)
    End Sub
    ''' <summary>
    ''' Tracking grips bypass the context logic and always use the style's tracking pen and brush at
    ''' the normal size.
    ''' </summary>
    Friend Shared Sub DrawTracking(grp As Grip, g As Drawing.Graphics, t As ITransformPCS)
        Dim brush As SolidBrush, pen As Pen, sz As Single
        With grp.Entity.CadPanel.GripStyle
            sz = .Size
            pen = .trackingPen
            brush = .trackingBrush
        End With
        DrawInternal(grp, g, t, CInt(sz), pen, brush)
    End Sub
    ''' <summary>
    ''' Reflects each key grip's point across the line through basePoint in the direction of
    ''' toPoint: with v the offset from basePoint and u the unit direction, the result is basePoint
    ''' + 2(v·u)u - v.
    ''' </summary>
    Shared Sub Mirror(gripPairs As IEnumerable(Of KeyValuePair(Of Grip, Grip)), basePoint As Vector2d, toPoint As Vector2d)
        Dim unitVector As Vector2d = Vector2d.UnitVector(toPoint - basePoint)
        Dim oldG, newG As Grip
        Dim v As Vector2d
        For Each grpPr As KeyValuePair(Of Grip, Grip) In gripPairs
            oldG = grpPr.Key
            newG = grpPr.Value
            ' For basePoint (0,0), toPoint (1,0) and a point (2,3): v·u = 2, so the result is
            ' (4,0) - (2,3) = (2,-3).
            v = oldG.GrippedPoint - basePoint
            Vector2d.Assign(
        basePoint + 2 * (Vector2d.Dot(v, unitVector) * unitVector) - v,
        newG.GrippedPoint)
        Next
    End Sub
    ''' <summary>
    ''' Applies the standard rotation matrix [cos -sin; sin cos] to each key point's offset from
    ''' center; angle is in radians unless inRadians is False, in which case it is converted from
    ''' degrees. Rotating (1,0) by 90 degrees about (0,0) gives (0,1).
    ''' </summary>
    Shared Sub Rotate(gripPairs As IEnumerable(Of KeyValuePair(Of Grip, Grip)),
                      center As Vector2d, angle As Double, Optional inRadians As Boolean = True)
        Dim m As New Matrix(1, 1)
        If Not inRadians Then
            angle = angle * Math.PI / 180
        End If
        m(0, 0) = Math.Cos(angle)
        m(0, 1) = -Math.Sin(angle)
        m(1, 0) = Math.Sin(angle)
        m(1, 1) = Math.Cos(angle)
        Dim oldG, newG As Grip
        For Each grpPr As KeyValuePair(Of Grip, Grip) In gripPairs
            oldG = grpPr.Key
            newG = grpPr.Value
            Vector2d.Assign(
        center + m * (oldG.GrippedPoint - center),
        newG.GrippedPoint)
        Next
    End Sub
    Shared Sub Scale(gripPairs As IEnumerable(Of KeyValuePair(Of Grip, Grip)), basePoint As Vector2d, scaleFactor As Double)
        Dim oldG, newG As Grip
        ' Precomputing basePoint*(1-k) lets each point use v0 + k*p, which equals basePoint + k*(p
        ' - basePoint); for basePoint (2,0), k = 3 and p = (3,0), v0 is (-4,0) and the result is
        ' (5,0).
        Dim v0 As Vector2d = basePoint * (1 - scaleFactor)
        For Each grpPr As KeyValuePair(Of Grip, Grip) In gripPairs
            oldG = grpPr.Key
            newG = grpPr.Value
            Vector2d.Assign(v0 + scaleFactor * oldG.GrippedPoint, newG.GrippedPoint)
        Next
    End Sub

    ''' <summary>
    ''' Unlike the pair overloads, this moves the listed grips' own points by v.
    ''' </summary>
    Shared Sub Translate(grips As IList(Of Grip), v As Vector2d)
        For i As Integer = 0 To grips.Count - 1
            Vector2d.Translate(grips(i).GrippedPoint, v)
        Next
    End Sub

    ''' <summary>
    ''' Each value grip's point becomes its key grip's point plus v, component by component.
    ''' </summary>
    Shared Sub Translate(gripPairs As IEnumerable(Of KeyValuePair(Of Grip, Grip)), v As Vector2d)
        Dim oldG, newG As Grip
        For Each pr As KeyValuePair(Of Grip, Grip) In gripPairs
            oldG = pr.Key
            newG = pr.Value
            newG.GrippedPoint.SetValues(oldG.GrippedPoint(0) + v(0),
                                         oldG.GrippedPoint(1) + v(1))
        Next
    End Sub
    ''' <summary>
    ''' Applies the matrix to every grip's own point through Vector2d.Transform.
    ''' </summary>
    Shared Sub Transform(Grips As IEnumerable(Of Grip), m As Matrix)
        For Each elm As Grip In Grips
            Vector2d.Transform(elm.GrippedPoint, m)
        Next
    End Sub
End Class
