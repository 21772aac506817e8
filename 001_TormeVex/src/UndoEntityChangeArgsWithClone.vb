''' <summary>
''' Records how to undo a change to an entity: the base keeps the entity, and the subclass snapshots
''' it when constructed, before the change, and copies that snapshot back in Undo.
''' </summary>
Public MustInherit Class UndoEntityChangeArgs
    Private lSubject As eEntity

    Public ReadOnly Property Subject As eEntity
        Get
            Return lSubject
        End Get
    End Property

    Public Sub New(subject As eEntity)
        lSubject = subject
    End Sub

    Protected Friend MustOverride Sub Undo()
End Class

Public Class UndoEntityChangeArgsWithClone
    Inherits UndoEntityChangeArgs
    Private lUnmodifiedClone As eEntity

    Public ReadOnly Property UnmodifiedClone As eEntity
        Get
            Return lUnmodifiedClone
        End Get
    End Property

    Public Sub New(subject As eEntity)
        MyBase.New(subject)
        lUnmodifiedClone = subject.Clone
    End Sub

    Protected Friend Overrides Sub Undo()
        eEntity.Assign(lUnmodifiedClone, Me.Subject)
    End Sub
End Class
