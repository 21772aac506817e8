' Read-only record of one snap candidate: the flag that found it, its entity, the snapped point
' and that point's distance from the point being constrained. When the constraint carries block
' references, the point and distance are mapped out of block-local space by a TransformProvider
' built from those references; otherwise they are kept as given. IsValid flags candidates with a
' usable distance, and SnapSetList.Add drops the rest.
Imports MainClassLibrary

Public Class SnapSet
    Public ReadOnly Property DistanceFromPointToConstrain As Double
        Get
            Return lDistanceFromPointToConstrain
        End Get
    End Property
    Private lDistanceFromPointToConstrain As Double

    Public ReadOnly Property Entity As eEntity
        Get
            Return lEntity
        End Get
    End Property
    Private lEntity As eEntity

    Public ReadOnly Property IsValid As Boolean
        Get
            Return lIsValid
        End Get
    End Property
    Private lIsValid As Boolean

    Public ReadOnly Property SnapFlag As SnapFlagsEnum
        Get
            Return lSnapFlag
        End Get
    End Property
    Private lSnapFlag As SnapFlagsEnum

    Public ReadOnly Property SnappedPoint As Vector2d
        Get
            Return lSnappedPoint
        End Get
    End Property
    Private lSnappedPoint As Vector2d

    Public ReadOnly Property Transform As TransformProvider
        Get
            Return lTransform
        End Get
    End Property
    Private lTransform As TransformProvider

    Public Sub New(ByVal sc As SnapConstraint, ByVal flag As SnapFlagsEnum, ByVal snappedPoint As Vector2d, entity As eEntity)
        lSnapFlag = flag
        lEntity = entity
        ' With no block references the point is taken as already in the constraint's space, and
        ' Transform stays Nothing.
        If sc.BlockReferences.Count = 0 Then
            lSnappedPoint = snappedPoint
            lDistanceFromPointToConstrain = Vector2d.Distance(snappedPoint, sc.PointToConstrain)
        Else
            lTransform = New TransformProvider(sc.BlockReferences)
            lSnappedPoint = TransformProvider.FromLocal(lTransform, snappedPoint)
            ' The distance is measured between the local snapped point and PointToConstrain, then
            ' scaled through FromLocal's Double overload.
            lDistanceFromPointToConstrain = TransformProvider.FromLocal(lTransform, Vector2d.Distance(snappedPoint, sc.PointToConstrain))
        End If
        ' Any NaN or infinite coordinate yields a NaN or infinite distance and marks the candidate
        ' invalid.
        lIsValid = Not Double.IsInfinity(lDistanceFromPointToConstrain) AndAlso Not Double.IsNaN(lDistanceFromPointToConstrain)
    End Sub
End Class
