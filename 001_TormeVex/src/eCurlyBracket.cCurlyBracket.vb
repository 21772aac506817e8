' Supplies the class-level behavior for curly-bracket entities. Drawing, bounds, indexing, hit
' testing and snapping all pass through to the entity's two splines. Edits that move the end
' points (Assign, Mirror and grip transforms) turn point validation off while the points change,
' then call SyncPoint so the control point and tangents follow the new ends. Grip transforms
' depend on call order: PreTransform must run before the grips move and PostTransform after,
' because only PostTransform turns validation back on and resyncs. Only the two end points are
' named for IO, and no class-specific data is read or written.
Imports MainClassLibrary
Partial Public Class eCurlyBracket
    Inherits eEntity
    Public Class cCurlyBracket : Inherits cEntity
        ''' <summary>
        ''' Returned by IOPropertyNames; these match the Point0 and Point1 properties of the entity.
        ''' </summary>
        Private lIOPropertyNames As String() = {"Point0", "Point1"}

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Annotation
            End Get
        End Property
        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                ' A new editor bound to this class's CadPanel is built on every read of the
                ' property.
                Return New EntityEditorCurlyBracket(CadPanel)
            End Get
        End Property
        Public Overrides ReadOnly Property eType As System.Type
            Get
                Return GetType(eCurlyBracket)
            End Get
        End Property

#Region " Methods "

        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            Dim b1 As eCurlyBracket = source
            Dim b2 As eCurlyBracket = dest
            ' Validation is off on each destination point while its value is overwritten and on
            ' again afterwards; SyncPoint then rebuilds the control point and tangents once both
            ' ends hold the source values.
            b2.Point0.CausesValidation = False
            Vector2d.Assign(b1.Point0, b2.Point0)
            b2.Point0.CausesValidation = True
            b2.Point1.CausesValidation = False
            Vector2d.Assign(b1.Point1, b2.Point1)
            b2.Point1.CausesValidation = True
            SyncPoint(b2)
        End Sub

        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim cb As eCurlyBracket = e
            ' The bracket's box is the union of the two spline boxes: spline0's box is copied
            ' first, then enlarged to envelope spline1's box.
            Box.Assign(cb.spline0.BoundingBox, cb.BoundingBox)
            MainClassLibrary.BoundingBox.Envelope(cb.BoundingBox, cb.spline1.BoundingBox)
        End Sub

        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
            Dim cb As eCurlyBracket = e
            ' With masking on, both halves are drawn twice: first with the mask pen and brush,
            ' then with the caller's own pen and brush on top.
            If cb.Mask Then
                Dim p As Pen = args.LinePen, b As SolidBrush = args.FillBrush
                args.LinePen = DrawArgs.GetMaskPen(e.CadPanel, args)
                args.FillBrush = DrawArgs.GetMaskBrush(e.CadPanel, args)
                cb.spline0.EntityClass.DrawClassSpecific(cb.spline0, args)
                cb.spline1.EntityClass.DrawClassSpecific(cb.spline1, args)
                ' The caller's pen and brush are put back in args before the second pass, so later
                ' drawing that uses args is not left with the mask pen and brush.
                args.LinePen = p
                args.FillBrush = b
                cb.spline0.EntityClass.DrawClassSpecific(cb.spline0, args)
                cb.spline1.EntityClass.DrawClassSpecific(cb.spline1, args)
            Else
                cb.spline0.EntityClass.DrawClassSpecific(cb.spline0, args)
                cb.spline1.EntityClass.DrawClassSpecific(cb.spline1, args)
            End If
        End Sub

        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            'Purpose: Create, initialize, and return a new eCurlyBracket
            '         entity using the specified entity list.
            Return New eCurlyBracket(eLst)
        End Function

        Protected Friend Overrides Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean
            Dim cb As eCurlyBracket = e
            ' Either half touching the box is enough to index the whole bracket.
            If cb.spline0.EntityClass.Indexes(cb.spline0, b) Then Return True
            If cb.spline1.EntityClass.Indexes(cb.spline1, b) Then Return True
            Return False
        End Function

        Public Overrides Sub Mirror(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d)
            Dim t1 As eCurlyBracket = child
            Dim t2 As eCurlyBracket = parent
            t1.lPoint0.CausesValidation = False
            t1.lPoint1.CausesValidation = False
            ' The mirrored ends are stored swapped (parent Point0 goes to child Point1). SyncPoint
            ' places the bulge from the direction Point0 to Point1, so swapping the ends reverses
            ' that direction and puts the bulge on the mirrored side.
            Vector2d.Assign(Vector2d.GetMirrored(t2.lPoint0, point0, point1), t1.lPoint1)
            Vector2d.Assign(Vector2d.GetMirrored(t2.lPoint1, point0, point1), t1.lPoint0)
            t1.lPoint0.CausesValidation = True
            t1.lPoint1.CausesValidation = True
            ' Resyncing is done explicitly because validation was off while the ends were written.
            SyncPoint(t1)
        End Sub
        Public Overrides Sub Mirror(ByVal selectedParentGrips As IList(Of Grip), ByVal child As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d)
            ' Mirroring by selected grips uses the base implementation unchanged.
            MyBase.Mirror(selectedParentGrips, child, point0, point1)
        End Sub

        Public Sub New(ByVal cp As CadPanel)
            'Purpose: Initialize class variables.
            MyBase.New(cp, "CurlyBracket")
        End Sub

        Protected Friend Overrides Sub PostTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            'After a change to an entity's grip positions this subroutine is called to sync
            '   the entity points to its new positions.
            Dim g1 As Grip
            ' Must pair with PreTransform: turning validation back on for each gripped point and
            ' then calling SyncPoint reshapes both splines to the moved grips.
            For Each g1 In child.Grips
                g1.GrippedPoint.CausesValidation = True
            Next
            SyncPoint(child)
        End Sub
        Protected Friend Overrides Sub PreTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            'Before a change to an entity's grip positions is made, this subroutine is called
            '   to turn off grip validation.
            Dim g1 As Grip
            ' Validation stays off for every gripped point until PostTransform runs, so points can
            ' move without triggering validation during the transform.
            For Each g1 In child.Grips
                g1.GrippedPoint.CausesValidation = False
            Next
        End Sub
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim cb As eCurlyBracket = e
            ' The bracket is hit when either half is hit; the same check appears in each Selects
            ' overload.
            If cb.spline0.EntityClass.Selects(cb.spline0, point0, point1) Then Return True
            If cb.spline0.EntityClass.Selects(cb.spline1, point0, point1) Then Return True
            Return False
        End Function
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As MainClassLibrary.Vector2d, ByVal radius As Double) As Boolean
            Dim cb As eCurlyBracket = e
            If cb.spline0.EntityClass.Selects(cb.spline0, point, radius) Then Return True
            If cb.spline0.EntityClass.Selects(cb.spline1, point, radius) Then Return True
            Return False
        End Function
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As MainClassLibrary.IBox, ByVal crossing As Boolean) As Boolean
            Dim cb As eCurlyBracket = e
            If cb.spline0.EntityClass.Selects(cb.spline0, b, crossing) Then Return True
            If cb.spline0.EntityClass.Selects(cb.spline1, b, crossing) Then Return True
            Return False
        End Function
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            ' An entity that is open for editing never snaps; otherwise a snap on either spline
            ' counts.
            If e.IsOpen Then Return False
            Dim cb As eCurlyBracket = e
            If cb.spline0.EntityClass.Snap(cb.spline0, sc) Then Return True
            If cb.spline0.EntityClass.Snap(cb.spline1, sc) Then Return True
            Return False
        End Function

#End Region

#Region " Properties "

        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
#End Region

#Region " IO "
        ''' <summary>
        ''' The bracket reports no extra dependencies. Reading class-specific data does nothing and
        ''' always reports success, and writing does nothing.
        ''' </summary>
        Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
            Return
        End Sub
        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Return True
        End Function
        Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As System.IO.TextWriter, ioContext As IOContextEnum)
            Return
        End Sub
#End Region
    End Class
End Class
