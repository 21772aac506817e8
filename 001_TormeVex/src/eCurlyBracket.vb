' Defines a curly-bracket annotation drawn between two end points as two splines that share a
' control point set off to one side of the midpoint. The end points and the control point are the
' same Vector2d objects used as the spline nodes, so SyncPoint can reshape both halves just by
' updating them and their tangents. SyncPoint runs when an end point validates, when the bracket
' closes, and when the list's annotation scale changes. The splines are opened and closed along
' with the bracket.
Imports MainClassLibrary
''' <summary>
''' Provides a way to group two entities.
''' </summary>
Public Class eCurlyBracket : Inherits eEntity : Implements IeMask

#Region " Fields "
    ''' <summary>
    ''' Masking starts on, so new brackets draw the mask pass.
    ''' </summary>
    Private lMask As Boolean = True
    Private lPoint0 As New Vector2d
    Private lPoint1 As New Vector2d
    Private controlPoint As New Vector2d
    Private spline0, spline1 As eSpline
#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets whether or not to mask entities under the bracket.
    ''' </summary>
    Public Property Mask As Boolean Implements IeMask.Mask
        Get
            Return lMask
        End Get
        Set(value As Boolean)
            ' Mask can be changed only while the entity is open; otherwise an exception is thrown.
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            lMask = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the first point of the curly bracket.
    ''' </summary>
    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Point0 As Vector2d
        Get
            Return lPoint0
        End Get
    End Property
    ''' <summary>
    ''' Gets the second point of the curly bracket.
    ''' </summary>
    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Point1 As Vector2d
        Get
            Return lPoint1
        End Get
    End Property

#End Region

#Region " Methods "

    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' Coincident end points are invalid; SyncPoint skips this same case, so no shape is built
        ' for it.
        If VectorBase.Eq(Point0, Point1, 0D) Then
            msg = "Zero length line at " & CadPanel.LengthFormatTracking.GetFormattedString(lPoint0) & "."
            Return False
        End If
        Return True
    End Function

    Protected Overrides Sub CreateGrips()
        ' Grips 0 and 1 wrap the end-point objects themselves, so moving a grip moves lPoint0 or
        ' lPoint1.
        lGrips.Clear()
        lGrips.Add(New Grip(Me, 0, lPoint0))
        lGrips.Add(New Grip(Me, 1, lPoint1))
        OnGripsCreated(New EventArgs)
    End Sub

    Private Sub EntityList_AnnotationScaleChanged(sender As Object, e As EventArgs)
        ' If the bracket is closed, the splines are opened just for the resync and closed again
        ' afterwards.
        If IsOpen Then
            SyncPoint(Me)
        Else
            spline0.Open()
            spline1.Open()
            SyncPoint(Me)
            spline0.Close()
            spline1.Close()
        End If
    End Sub

    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cCurlyBracket)))
        EntityClass.AddValidationHandlers(Me, lPoint0)
        EntityClass.AddValidationHandlers(Me, lPoint1)
        ' Once an end point has validated, both splines are reshaped.
        AddHandler lPoint0.Validated, AddressOf Point_Validated
        AddHandler lPoint1.Validated, AddressOf Point_Validated
        spline0 = New eSpline(eLst)
        spline0.Open()
        spline0.AddPoint(lPoint0)
        spline0.AddPoint(controlPoint)
        ' Custom tangents on the nodes let the values set by SyncPoint take effect.
        spline0(lPoint0).IsTangentCustom = True
        spline0(controlPoint).IsTangentCustom = True
        spline0.Close()
        spline1 = New eSpline(eLst)
        spline1.Open()
        spline1.AddPoint(lPoint1)
        spline1.AddPoint(controlPoint)
        spline1(lPoint1).IsTangentCustom = True
        spline1(controlPoint).IsTangentCustom = True
        spline1.Close()
        CreateGrips()
    End Sub

    Protected Overrides Sub OnHandleChanged(ByVal e As HandleChangedEventArgs)
        ' The handler is added when the handle goes from zero to non-zero and removed when it goes
        ' back to zero, so at most one subscription is held.
        If Handle = 0 Then
            If e.OldHandle <> 0 Then
                RemoveHandler EntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
            End If
        ElseIf e.OldHandle = 0 Then
            AddHandler EntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
        End If
        MyBase.OnHandleChanged(e)
    End Sub

    Protected Friend Overrides Sub OnClosing()
        ' The shape is synced while the splines are still open, before they close.
        SyncPoint(Me)
        spline0.Close()
        spline1.Close()
        MyBase.OnClosing()
    End Sub

    Protected Overrides Sub OnOpened(e As EventArgs)
        spline0.Open()
        spline1.Open()
        MyBase.OnOpened(e)
    End Sub

    Private Sub Point_Validated(sender As Object, e As ValidatingEventArgs)
        SyncPoint(Me)
    End Sub

    Private Shared Sub SyncPoint(ByVal cb As eCurlyBracket)
        ' Equal points are skipped; otherwise d would be zero and have no unit vector.
        If VectorBase.Eq(cb.Point0, cb.Point1, 0D) Then Exit Sub
        ' Example: ends (0,0) and (4,0) at scale 1 give d=(2,0); the rotated norm lies along the y
        ' axis with length 1, so the control point sits 0.2 off the midpoint (2,0).
        Dim d As Vector2d = (cb.lPoint1 - cb.lPoint0) * 0.5
        Dim norm As Vector2d = cb.EntityList.AnnotationScale * Vector2d.UnitVector(d)
        Vector2d.Rotate90(norm, True)
        Vector2d.Assign(cb.lPoint0 + d + 0.2 * norm, cb.controlPoint)
        ' For that example, 2*2/1 = 4 is passed to Math1.Bounded with the limits 0.6 and 0.8, and
        ' norm is scaled by the result.
        Dim x As Double = Math1.Bounded(2 * VectorBase.Magnitude(d) / cb.EntityList.AnnotationScale, 0.6, 0.8)
        norm *= x
        ' The two control nodes and the two end nodes all get the same scaled normal as their
        ' tangent.
        SplineNode.SetTangent(cb.spline0(cb.controlPoint), norm)
        SplineNode.SetTangent(cb.spline1(cb.controlPoint), norm)
        SplineNode.SetTangent(cb.spline0(cb.lPoint0), norm)
        SplineNode.SetTangent(cb.spline1(cb.lPoint1), norm)
    End Sub
#End Region
End Class
