' Stores one spline node: its point, its tangent vector, a linked handle point placed along the
' tangent, and the owning entity. SetTangent keeps the handle in step with the tangent, and
' IsTangentCustom is the only setter here that checks whether the entity is open.
Imports System

Imports MainClassLibrary

Class SplineNode
    Private lEntity As eEntity
    Private lIsTangentCustom As Boolean
    Private lPoint As Vector2d
    Private lTangent As New Vector2d
    Private lTangentPoint As LinkedVector2d

    Property Entity As eEntity
        Get
            Return lEntity
        End Get
        Friend Set(value As eEntity)
            lEntity = value
        End Set
    End Property

    ReadOnly Property Point As Vector2d
        Get
            Return lPoint
        End Get
    End Property

    ReadOnly Property Tangent As Vector2d
        Get
            Return lTangent
        End Get
    End Property

    ReadOnly Property TangentPoint As LinkedVector2d
        Get
            Return lTangentPoint
        End Get
    End Property

    ' asserts that the entity is "open" if needed
    Property IsTangentCustom As Boolean
        Get
            Return lIsTangentCustom
        End Get
        Set(value As Boolean)
            If Not (Entity Is Nothing) AndAlso Not Entity.IsOpen Then _
                Throw New Exception("Not open for editing.")
            lIsTangentCustom = value
        End Set
    End Property

    Shared Function Equal(x As SplineNode, y As SplineNode) As Boolean
        ' Only value fields are compared; the owning entity is ignored, so nodes of different
        ' entities can be equal.
        If Not x.lIsTangentCustom = y.lIsTangentCustom OrElse
            Not x.lPoint = y.lPoint OrElse
            Not x.lTangent = y.lTangent OrElse
            Not x.lTangentPoint = y.lTangentPoint Then Return False
        Return True
    End Function

    Public Sub New(e As eEntity, point As Vector2d)
        lEntity = e
        lPoint = point
        ' The handle starts on the point itself until SetTangent moves it.
        lTangentPoint = New LinkedVector2d(point)
    End Sub

    ' this operation does not verify if nd's entity is open.
    Shared Sub SetTangent(nd As SplineNode, v As Vector2d)
        Vector2d.Assign(v, nd.lTangent)
        ' Validation on the handle is off only while it is moved to point + tangent *
        ' TangentLengthFactor. It is set to True afterwards whatever it was before.
        nd.TangentPoint.CausesValidation = False
        Vector2d.Assign(nd.lPoint + nd.Tangent * eSpline.TangentLengthFactor, nd.TangentPoint)
        nd.TangentPoint.CausesValidation = True
    End Sub

End Class
