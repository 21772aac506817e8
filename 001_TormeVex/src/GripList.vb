' Holds an ordered list of grips for a panel, exposed by index or as a read-only view. Clear first
' removes these grips from the panel's selected grips, so none stay selected after clearing.
Imports MainClassLibrary
Public Class GripList
    Private cadPanel As CadPanel
    Private list As MainClassLibrary.List(Of Grip)

    Default Public ReadOnly Property Item(index As Integer) As Grip
        Get
            Return Me.list(index)
        End Get
    End Property

    Public Sub Add(g As Grip)
        list.Add(g, False)
    End Sub
    Public Sub Clear()
        cadPanel.SelectedGrips.RemoveRange(Me.list)
        Me.list.Clear()
    End Sub
    Public Sub New(cp As CadPanel)
        list = New MainClassLibrary.List(Of Grip)()
        cadPanel = cp
    End Sub
    Public Function ReadOnlyList() As ReadOnlyList(Of Grip)
        Return Me.list.ReadOnlyList
    End Function

End Class
