' Event arguments that carry the entities affected by a draw-order change, held as a read-only
' list.
Imports MainClassLibrary

''' <summary>
''' D
''' </summary>
''' <remarks></remarks>
Public Class DrawOrderEventArgs
    Inherits EventArgs

    Private lAffectedEntities As ReadOnlyList(Of eEntity)

    ''' <summary>
    ''' E
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AffectedEntities As ReadOnlyList(Of eEntity)
        Get
            Return lAffectedEntities
        End Get
    End Property

    ''' <summary>
    ''' Keeps the given list reference as it is, so a null argument is stored and returned as null.
    ''' </summary>
    Public Sub New(affectedEntities As ReadOnlyList(Of eEntity))
        lAffectedEntities = affectedEntities
    End Sub

End Class
