' Holds a 2D placement made of a scale, a rotation angle in radians, a mirror flag and a
' translation, and converts distances, points, boxes and arcs between local and global
' coordinates. It also keeps the 3×3 matrix and its inverse built from those components. Each
' property setter stores the proposed value and raises Validating so a listener can cancel. It
' then either restores the old value and raises NotValidated, or rebuilds both matrices through
' OnValidated and raises Validated. Events of the translation vector are forwarded into the same
' path by handlers added in the constructor, and SetMatrix goes the other way, splitting a matrix
' into the components under one validation.
Imports System.ComponentModel
Imports MainClassLibrary

Public Class TransformProvider
    Implements IValidation

#Region "FIELDS"
    Private lAngle As Double
    Private lCausesValidation As Boolean
    Private lIsMirrored As Boolean
    ''' <summary>
    ''' Homogeneous transform whose translation sits in column 2; CalculateTransform rebuilds it
    ''' from the component fields, and the FromLocal point overloads apply it.
    ''' </summary>
    Private lMatrix As Matrix = Matrix.Identity(2)
    ''' <summary>
    ''' Kept as the inverse of lMatrix and used by the ToLocal point overloads.
    ''' </summary>
    Private lMatrixInv As Matrix = Matrix.Identity(2)
    Private lScale As Double = 1
    ''' <summary>
    ''' Mutable vector handed out through TranslationVector; its own validation events feed back
    ''' into this object's events.
    ''' </summary>
    Private lTranslationVector As New Vector2d
#End Region

#Region "EVENTS"
    ''' <summary>
    ''' A change normally raises Validating, then either Validated or NotValidated; none of the
    ''' three is raised while CausesValidation is False.
    ''' </summary>
    Public Event NotValidated As ValidatingEventHandler Implements IValidation.NotValidated
    Public Event Validated As ValidatingEventHandler Implements IValidation.Validated
    Public Event Validating As ValidatingEventHandler Implements IValidation.Validating
#End Region

#Region "PROPERTIES"
    <Units("rad")>
    Public Property Angle As Double
        Get
            Return lAngle
        End Get
        Set(ByVal value As Double)
            ' Wrapping happens before the event, so listeners and the stored value both see the
            ' wrapped angle; 7 becomes about 0.717.
            value = WrapAngle(value)

            'The following triggers an event
            Dim eventArgs As New ValidatingEventArgs(lAngle, value)
            ' The new value is stored before Validating so handlers that read Angle see the
            ' proposed value; a cancel puts OldValue back.
            lAngle = value
            OnValidating(eventArgs)
            If eventArgs.Cancel Then
                lAngle = eventArgs.OldValue
                OnNotValidated(eventArgs)
            Else
                OnValidated(eventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turns off only this object's three events; OnValidated still rebuilds the matrices while it
    ''' is False.
    ''' </summary>
    Public Property CausesValidation() As Boolean Implements IValidation.CausesValidation
        Set(value As Boolean)
            lCausesValidation = value
        End Set
        Get
            Return lCausesValidation
        End Get
    End Property

    Public Property IsMirrored As Boolean
        Get
            Return lIsMirrored
        End Get
        Set(ByVal value As Boolean)
            'The following triggers an event
            Dim eventArgs As New ValidatingEventArgs(lIsMirrored, value)
            lIsMirrored = value
            OnValidating(eventArgs)
            If eventArgs.Cancel Then
                lIsMirrored = eventArgs.OldValue
                OnNotValidated(eventArgs)
            Else
                OnValidated(eventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored matrix object itself, the same one that CalculateTransform and Assign
    ''' write into.
    ''' </summary>
    Public ReadOnly Property Matrix As Matrix
        Get
            Return lMatrix
        End Get
    End Property

    Public ReadOnly Property MatrixInv As Matrix
        Get
            Return lMatrixInv
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
    Public Property Scale As Double
        Get
            Return lScale
        End Get
        Set(ByVal value As Double)
            ' Zero and negative scales raise an exception before any event, so listeners never see
            ' them; mirroring is carried by IsMirrored instead of a negative scale.
            If value <= 0.0 Then
                Throw New ArgumentOutOfRangeException("Scale must be greater than zero.")
            End If

            'The following triggers an event
            Dim eventArgs As New ValidatingEventArgs(lScale, value)
            lScale = value
            OnValidating(eventArgs)
            If eventArgs.Cancel Then
                lScale = eventArgs.OldValue
                OnNotValidated(eventArgs)
            Else
                OnValidated(eventArgs)
            End If
        End Set
    End Property

    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property TranslationVector As Vector2d
        Get
            ' The reference cannot be replaced, but the coordinates can change, and such changes
            ' reach this object through the handlers added in New.
            Return lTranslationVector
        End Get
    End Property
#End Region

#Region "SHARED METHODS"
    ''' <summary>
    ''' Copies into dest's existing matrix and vector objects without raising dest's events; the
    ''' translation's CausesValidation is switched off around the copy and then put back to dest's
    ''' previous setting.
    ''' </summary>
    Public Shared Sub Assign(ByVal source As TransformProvider, ByVal dest As TransformProvider)
        dest.lAngle = source.lAngle
        dest.lIsMirrored = source.lIsMirrored
        dest.lScale = source.lScale

        Matrix.Assign(source.lMatrix, dest.lMatrix)
        Matrix.Assign(source.lMatrixInv, dest.lMatrixInv)
        Dim causesValidation1 As Boolean = dest.lTranslationVector.CausesValidation
        dest.lTranslationVector.CausesValidation = False
        Vector2d.Assign(source.lTranslationVector, dest.lTranslationVector)
        dest.lTranslationVector.CausesValidation = causesValidation1
    End Sub
#End Region

#Region "PRIVATE METHODS"
    ''' <summary>
    ''' Builds the matrix in a fixed order: scale with x negated for a mirror, then rotation by
    ''' lAngle, then the translation written into column 2, then the inverse. With scale 2, no
    ''' mirror, angle 0 and translation (5, 3), the rows are [2, 0, 5], [0, 2, 3], [0, 0, 1].
    ''' </summary>
    Private Sub CalculateTransform()
        If IsMirrored Then
            Matrix.SetValues(lMatrix, {-lScale, 0, 0, 0, lScale, 0, 0, 0, 1})
        Else
            Matrix.SetValues(lMatrix, {lScale, 0, 0, 0, lScale, 0, 0, 0, 1})
        End If
        Vector2d.Rotate(lMatrix, lAngle)

        ' Written after the rotation so the offset itself is neither rotated nor scaled.
        lMatrix(0, 2) = lTranslationVector(0)
        lMatrix(1, 2) = lTranslationVector(1)

        lMatrixInv = Matrix.Inverse(lMatrix)
    End Sub
#End Region

#Region "PUBLIC METHODS"
    ''' <summary>
    ''' The copy's matrices are copied, not rebuilt, and its constructor has already hooked its own
    ''' translation handlers; its translation events are off during the copy and then set to True.
    ''' </summary>
    Public Function Clone() As TransformProvider
        Dim t As New TransformProvider
        t.lAngle = lAngle
        t.lIsMirrored = lIsMirrored
        t.lScale = lScale
        t.lTranslationVector.CausesValidation = False
        Vector2d.Assign(lTranslationVector, t.lTranslationVector)
        t.lTranslationVector.CausesValidation = True

        Matrix.Assign(lMatrix, t.lMatrix)
        Matrix.Assign(lMatrixInv, t.lMatrixInv)
        Return t
    End Function
#End Region

#Region "FRIEND METHODS"
    ''' <summary>
    ''' Angles use a fixed 0.001 rad tolerance and scales 0.0001; only the translation uses fuzz,
    ''' and the matrices are not compared.
    ''' </summary>
    Public Shared Function Eq(ByVal tr1 As TransformProvider, ByVal tr2 As TransformProvider, ByVal fuzz As Double) As Boolean
        If Math.Abs(tr1.lAngle - tr2.lAngle) > 0.001 Then Return False
        If Math.Abs(tr1.lScale - tr2.lScale) > 0.0001 Then Return False
        If tr1.lIsMirrored <> tr2.lIsMirrored Then Return False
        If Not Vector2d.Eq(tr1.lTranslationVector, tr2.lTranslationVector, fuzz) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Forwarding the translation's events lets a change made directly on TranslationVector be
    ''' validated and rebuild the matrices like any property change.
    ''' </summary>
    Public Sub New()
        lCausesValidation = True
        AddHandler TranslationVector.Validating, AddressOf Translation_Validating
        AddHandler TranslationVector.Validated, AddressOf Translation_Validated
        AddHandler TranslationVector.NotValidated, AddressOf Translation_NotValidated
    End Sub

    ''' <summary>
    ''' Chains the block references' transforms by multiplying their matrices in list order,
    ''' starting from a clone of the first one.
    ''' </summary>
    Friend Sub New(ByVal blockReferences As List(Of IeBlockReference))
        Me.New()
        Dim tr As TransformProvider
        Dim ifirst As Boolean
        Dim m As Matrix = Nothing

        ifirst = True
        For i As Integer = 0 To blockReferences.Count - 1
            tr = blockReferences(i).Transform
            If ifirst Then
                m = tr.Matrix.Clone
                ifirst = False
            Else
                m *= tr.Matrix
            End If
        Next
        ' SetMatrix fills angle, scale, mirror and translation from the product; the product then
        ' replaces the matrix rebuilt from those values, and the inverse is recomputed to match.
        SetMatrix(m)
        lMatrix = m
        lMatrixInv = Matrix.Inverse(lMatrix)
    End Sub

    ''' <summary>
    ''' Returns to the identity by writing fields directly, with no event for angle, scale or
    ''' mirror; with suppressValidation True the translation's events are also off while it is
    ''' zeroed.
    ''' </summary>
    Public Sub Reset(suppressValidation As Boolean)
        Me.lAngle = 0.0
        Me.lIsMirrored = 0.0
        Me.lScale = 1

        Matrix.Assign(Matrix.Identity(2), Me.lMatrix)
        Matrix.Assign(Matrix.Identity(2), Me.lMatrixInv)

        If suppressValidation Then Me.lTranslationVector.CausesValidation = False
        Me.lTranslationVector.SetValues(0, 0)
        If suppressValidation Then Me.lTranslationVector.CausesValidation = True
    End Sub

    ''' <summary>
    ''' Decomposes m into the components and reports the outcome through one set of events with
    ''' default arguments, rolling every component back together on a cancel.
    ''' </summary>
    Public Sub SetMatrix(ByVal m As Matrix)
        Dim angle1, det, scale1 As Double
        Dim isMirrored1 As Boolean
        Dim origin1 As Vector2d
        Dim eventArgs As ValidatingEventArgs

        angle1 = lAngle
        scale1 = lScale
        isMirrored1 = lIsMirrored
        origin1 = lTranslationVector.Clone

        ' Scale is the length of the first row's 2×2 part; for [[0, -2], [2, 0]] it is 2.
        lScale = Math.Sqrt(m(0, 0) ^ 2 + m(0, 1) ^ 2)
        ' Only the diagonal product is tested; when it is zero, as in the example above, the sign
        ' of m(0,1)·m(1,0) decides: -2 × 2 is negative, so that matrix counts as not mirrored.
        det = m(0, 0) * m(1, 1)
        If det = 0.0 Then
            lIsMirrored = (m(0, 1) * m(1, 0)) > 0.0
        Else
            lIsMirrored = det < 0
        End If
        If lIsMirrored Then
            lAngle = -Vector2d.Angle(New Vector2d(-m(0, 0), m(1, 0)))
        Else
            lAngle = Vector2d.Angle(New Vector2d(m(0, 0), m(1, 0)))
        End If

        ' Translation events are off for this write so the whole change is validated once, through
        ' this method's own events.
        lTranslationVector.CausesValidation = False
        lTranslationVector.SetValues(m(0, 2), m(1, 2))
        lTranslationVector.CausesValidation = True

        eventArgs = New ValidatingEventArgs
        ' A zero scale would make the rebuilt matrix singular, so it is cancelled without asking
        ' listeners.
        If lScale = 0.0 Then
            eventArgs.Cancel = True
        Else
            OnValidating(eventArgs)
        End If

        ' lMatrix was not touched on this path, because only OnValidated rebuilds it, so restoring
        ' the components is enough.
        If eventArgs.Cancel Then
            lAngle = angle1
            lIsMirrored = isMirrored1
            lScale = scale1
            lTranslationVector.CausesValidation = False
            Vector2d.Assign(origin1, lTranslationVector)
            lTranslationVector.CausesValidation = True
            OnNotValidated(eventArgs)
        Else
            ' On success lMatrix is rebuilt from the decomposed values, not copied from m.
            OnValidated(eventArgs)
        End If
    End Sub
#End Region

#Region "PRIVATE METHODS"
    ''' <summary>
    ''' These pass on the translation's own arguments, and an accepted translation change reaches
    ''' OnValidated and so rebuilds the matrices.
    ''' </summary>
    Private Sub Translation_NotValidated(sender As Object, e As ValidatingEventArgs)
        OnNotValidated(e)
    End Sub

    Private Sub Translation_Validated(sender As Object, e As ValidatingEventArgs)
        OnValidated(e)
    End Sub

    Private Sub Translation_Validating(sender As Object, e As ValidatingEventArgs)
        OnValidating(e)
    End Sub

    Protected Sub OnValidating(ByVal e As ValidatingEventArgs)
        If lCausesValidation Then
            RaiseEvent Validating(Me, e)
        End If
    End Sub

    Protected Sub OnValidated(ByVal e As ValidatingEventArgs)
        ' The rebuild comes before Validated and runs even with events off, so Validated handlers
        ' read the updated Matrix.
        CalculateTransform()
        If lCausesValidation Then
            RaiseEvent Validated(Me, e)
        End If
    End Sub

    Protected Sub OnNotValidated(ByVal e As ValidatingEventArgs)
        If lCausesValidation Then
            RaiseEvent NotValidated(Me, e)
        End If
    End Sub
#End Region

#Region "STATIC METHODS"
    ''' <summary>
    ''' Lengths change by Scale alone, since rotation and mirroring keep them: 3 with scale 2 gives
    ''' 6.
    ''' </summary>
    Public Shared Function FromLocal(ByVal t As TransformProvider, ByVal distance As Double) As Double
        Return distance * t.Scale
    End Function

    ''' <summary>
    ''' Uses the whole matrix including its translation; with the matrix from CalculateTransform's
    ''' example, (1, 1) maps to (7, 5).
    ''' </summary>
    Public Shared Function FromLocal(ByVal t As TransformProvider, ByVal x As Double, ByVal y As Double) As Vector2d
        Dim p As New Vector2d(x, y)
        Dim m As Matrix = t.Matrix

        Return m * p
    End Function

    Public Shared Function FromLocal(ByVal t As TransformProvider, ByVal p As Vector2d) As Vector2d
        Dim m As Matrix = t.Matrix

        Return m * p
    End Function

    Public Shared Function FromLocal(ByVal t As TransformProvider, ByVal points() As Vector2d) As Vector2d()
        Dim p(points.Length - 1) As Vector2d

        For i As Integer = 0 To (points.Length - 1)
            p(i) = FromLocal(t, points(i))
        Next

        Return p
    End Function

    ''' <summary>
    ''' Maps the box corners and rebuilds it as a rotated box; width and height only scale.
    ''' </summary>
    Public Shared Function FromLocal(ByVal t As TransformProvider, ByVal b As IBox) As BoxRotated
        Dim loc, tr, tl, uvx As Vector2d
        Dim w, h, angle As Double
        Dim m As Matrix

        loc = FromLocal(t, b.Location)
        tr = FromLocal(t, b.GetBottomRight)
        uvx = FromLocal(t, b.GetTopRight) - loc

        w = FromLocal(t, b.Width)
        h = FromLocal(t, b.Height)

        ' A negative z of the cross product means the mapped corners now turn clockwise, as after
        ' a mirror, so location and bottom-right corner are swapped and the top-left corner
        ' supplies the diagonal.
        If Vector2d.Cross(tr - loc, uvx)(2) < 0.0 Then
            ' Not counterclockwise
            tl = loc
            loc = tr
            tr = tl
            uvx = FromLocal(t, b.GetTopLeft) - loc
        End If

        ' Read row by row, the matrix from w, -h, h, w turns a unit direction into the box
        ' diagonal, so its inverse turns the diagonal back into a direction at the box angle: w =
        ' 2, h = 1 and diagonal (2, 1) give (1, 0), angle 0.
        m = Matrix.Inverse(Matrix.ConvertFrom(1, 1, {w, -h, h, w}))
        uvx = m * uvx
        angle = Vector2d.Angle(uvx)

        Return New BoxRotated(loc, w, h, angle)
    End Function

    Public Shared Sub FromLocal(ByVal t As TransformProvider, ByVal centerLocal As Vector2d, ByVal radiusLocal As Double,
                            ByVal startAngleLocal As Double, ByVal sweepAngleLocal As Double, ByRef centerGlobal As Vector2d,
                            ByRef radiusGlobal As Double,
                            ByRef startAngleGlobal As Double, ByRef sweepAngleGlobal As Double)
        centerGlobal = FromLocal(t, centerLocal)
        radiusGlobal = FromLocal(t, radiusLocal)

        ' A mirror reverses the sweep and measures the start angle backwards from t.Angle plus a
        ' half turn.
        If t.IsMirrored Then
            sweepAngleGlobal = -sweepAngleLocal
            startAngleGlobal = t.Angle + Math.PI - startAngleLocal
        Else
            sweepAngleGlobal = sweepAngleLocal
            startAngleGlobal = t.Angle + startAngleLocal
        End If

        ' Only one turn is added or removed, so the result lands in [0, 2π) only when the raw sum
        ' is within one turn of that range; angle 3π/2 plus start π gives 5π/2, stored as π/2.
        If startAngleGlobal < 0.0 Then
            startAngleGlobal += 2 * Math.PI
        ElseIf startAngleGlobal >= 2 * Math.PI Then
            startAngleGlobal -= 2 * Math.PI
        End If
    End Sub

    ''' <summary>
    ''' Brings an angle into [0, 2π), so -π/2 gives 3π/2.
    ''' </summary>
    Private Shared Function WrapAngle(value As Double) As Double
        Do While value < 0.0
            value += 2 * Math.PI
        Loop
        Do While value >= 2.0 * Math.PI
            value -= 2 * Math.PI
        Loop
        Return value
    End Function

    Public Shared Sub Rotate(t As TransformProvider, center As Vector2d, angle As Double)
        ' The angle is added and wrapped to [0, 2π) without raising a Validating event for the
        ' angle; a cancelled offset change puts the old angle back.
        Dim angle1 As Double = t.lAngle
        Dim cancelled As Boolean = False
        Dim onCancel As ValidatingEventHandler = Sub(sender As Object, e As ValidatingEventArgs) cancelled = True
        ' The angle is written before the translation moves, so the rebuild that follows an
        ' accepted translation change already uses the new angle.
        t.lAngle = WrapAngle(t.lAngle + angle)
        AddHandler t.lTranslationVector.NotValidated, onCancel
        Vector2d.Rotate(t.lTranslationVector, center, angle)
        ' Removed at once so it records a cancel from this rotation only.
        RemoveHandler t.lTranslationVector.NotValidated, onCancel
        If cancelled Then t.lAngle = angle1
    End Sub

    ''' <summary>
    ''' Scales a copy so a cancelled SetMatrix leaves lMatrix unchanged; SetMatrix then decomposes
    ''' the scaled matrix and validates the change once.
    ''' </summary>
    Public Shared Sub ScaleAt(ByVal t As TransformProvider, ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
        Dim m1 As Matrix

        m1 = t.lMatrix.Clone

        Vector2d.Scale(m1, basePoint, scaleFactor)

        t.SetMatrix(m1)
    End Sub

    ''' <summary>
    ''' Divides by Scale, undoing the distance FromLocal: 6 with scale 2 gives 3.
    ''' </summary>
    Public Shared Function ToLocal(ByVal t As TransformProvider, ByVal distance As Double) As Double
        Return distance / t.Scale
    End Function

    ''' <summary>
    ''' Uses MatrixInv, so it undoes the point FromLocal: (7, 5) returns to (1, 1) in the earlier
    ''' example.
    ''' </summary>
    Public Shared Function ToLocal(ByVal t As TransformProvider, ByVal x As Double, ByVal y As Double) As Vector2d
        Dim p As New Vector2d(x, y)
        Dim m As Matrix = t.MatrixInv

        Return m * p
    End Function

    Public Shared Function ToLocal(ByVal t As TransformProvider, ByVal p As Vector2d) As Vector2d
        Dim m As Matrix = t.MatrixInv

        Return m * p
    End Function

    Public Shared Function ToLocal(ByVal t As TransformProvider, ByVal points() As Vector2d) As Vector2d()
        Dim p(points.Length - 1) As Vector2d

        For i As Integer = 0 To (points.Length - 1)
            p(i) = ToLocal(t, points(i))
        Next

        Return p
    End Function

    Public Shared Function ToLocal(ByVal t As TransformProvider, ByVal b As IBox) As BoxRotated
        Dim w, h, angle As Double
        Dim ymTransl, tr, tl, uvx As Vector2d
        Dim m As Matrix

        ymTransl = ToLocal(t, b.Location)
        tr = ToLocal(t, b.GetBottomRight)
        w = ToLocal(t, b.Width)
        h = ToLocal(t, b.Height)
        uvx = ToLocal(t, b.GetTopRight) - ymTransl

        If Vector2d.Cross(tr - ymTransl, uvx)(2) < 0.0 Then
            ' Not counterclockwise
            tl = ymTransl
            ymTransl = tr
            tr = tl
            uvx = ToLocal(t, b.GetTopLeft) - ymTransl
        End If

        ' With w = 0 this matrix equals the inverse used below times the positive factor h², so
        ' uvx keeps the same angle.
        If w = 0.0 Then
            m = Matrix.ConvertFrom(1, 1, {0, h, -h, 0})
        Else
            m = Matrix.Inverse(Matrix.ConvertFrom(1, 1, {w, -h, h, w}))
        End If
        uvx = m * uvx
        angle = Vector2d.Angle(uvx)

        Return New BoxRotated(ymTransl, w, h, angle)
    End Function

    Public Shared Sub ToLocal(ByVal t As TransformProvider, ByVal centerGlobal As Vector2d, ByVal radiusGlobal As Double,
                            ByVal startAngleGlobal As Double, ByVal sweepAngleGlobal As Double, ByRef centerLocal As Vector2d,
                            ByRef radiusLocal As Double,
                            ByRef startAngleLocal As Double, ByRef sweepAngleLocal As Double)
        centerLocal = ToLocal(t, centerGlobal)
        radiusLocal = ToLocal(t, radiusGlobal)

        ' The mirrored formula matches FromLocal because reflecting about the same axis undoes
        ' itself; the plain case subtracts t.Angle instead of adding it.
        If t.IsMirrored Then
            sweepAngleLocal = -sweepAngleGlobal
            startAngleLocal = t.Angle + Math.PI - startAngleGlobal
        Else
            sweepAngleLocal = sweepAngleGlobal
            startAngleLocal = startAngleGlobal - t.Angle
        End If

        If startAngleLocal < 0.0 Then
            startAngleLocal += 2 * Math.PI
        ElseIf startAngleLocal >= 2 * Math.PI Then
            startAngleLocal -= 2 * Math.PI
        End If
    End Sub
#End Region
End Class
