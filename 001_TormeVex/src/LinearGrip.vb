' A linked grip drawn as a horizontal rectangle that also keeps a reference to an IeAngle entity,
' exposed read-only through AngleEntity.
Imports MainClassLibrary
Public Class LinearGrip
    Inherits LinkedGrip
    Private lAngleEntity As IeAngle
    Public ReadOnly Property AngleEntity As IeAngle
        Get
            Return Me.lAngleEntity
        End Get
    End Property
    Public Sub New(e As eEntity, index As Integer, point As Vector2d, angleEntity As IeAngle)
        MyBase.New(e, index, point)
        Me.lAngleEntity = angleEntity
        MyBase.Appearance = GripAppearanceEnum.HorizRectangle
    End Sub
End Class
