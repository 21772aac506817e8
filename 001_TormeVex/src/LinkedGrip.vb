' A grip that reports IsLinked as True and carries two unique lists, its constrained grips and its
' constraining grips, both created empty in the constructor. GripSelection.Add reads these lists
' to decide what a selected linked grip removes or is blocked by.
Imports MainClassLibrary
Public Class LinkedGrip
    'used mainly to connect lines
    'should be a constrained point or another line end
    Inherits Grip
    Private lConstrainedGrips, lConstrainingGrips As UniqueList(Of Grip)
    Public ReadOnly Property ConstrainedGrips As UniqueList(Of Grip)
        Get
            Return Me.lConstrainedGrips
        End Get
    End Property
    Public ReadOnly Property ConstrainingGrips As UniqueList(Of Grip)
        Get
            Return Me.lConstrainingGrips
        End Get
    End Property
    Public Overrides ReadOnly Property IsLinked As Boolean
        Get
            Return True
        End Get
    End Property
    Public Sub New(e As eEntity, index As Integer, point As Vector2d)
        MyBase.New(e, index, point)
        lConstrainedGrips = New UniqueList(Of Grip)
        lConstrainingGrips = New UniqueList(Of Grip)
    End Sub
End Class
