''' <summary>
''' Keeps a CadPanel's block definitions and decides whether one may be removed by searching for
''' entities that depend on it. New items are created bound to this dictionary, and IO uses
''' single-class mode.
''' </summary>
Public Class BlockDictionary
    Inherits ReferenceDictionary(Of BlockDefinition)


    ''' <summary>
    ''' Removal is refused at the first dependent entity. Every layout's entity list is searched
    ''' first, then the entities inside every block definition, and msg names the first hit. The
    ''' result is True only when both searches find nothing.
    ''' </summary>
    Protected Overrides Function CanRemoveInternal(ByVal item As BlockDefinition, Optional ByRef msg As String = "") As Boolean
        For Each ll As Layout In CadPanel.LayoutDictionary
            For Each e As eEntity In ll.EntityList
                If e.EntityClass.DependentOnBlock(e, item) Then
                    msg = String.Concat("There is at least one entity referring to block definition '", item.Name, "' in layout '", ll.Name, "' so it cannot be removed.")
                    Return False
                End If
            Next
        Next
        For Each lbd As BlockDefinition In CadPanel.BlockDictionary
            For Each e As eEntity In lbd
                ' Inside block definitions only entities whose class name is BlockReference are
                ' tested, so nested references are what keep a definition alive.
                If e.EntityClass.Name = "BlockReference" Then
                    Dim br As eBlockReference = e
                    If e.EntityClass.DependentOnBlock(e, item) Then
                        msg = String.Concat("There is at least one entity referring to block definition '", item.Name, "' in block definition '", lbd.Name, "' so it cannot be removed.")
                        Return False
                    End If
                End If
            Next
        Next
        Return True
    End Function

    Public Overrides Function GetNewItem() As IReference
        Return New BlockDefinition(Me)
    End Function

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "BlockDictionary")
    End Sub

#Region "IO"

    Public Overrides ReadOnly Property IOPropertyNames() As String()
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Function GetIOMode(ByVal fileVersion As Version) As IOModeEnum
        Return IOModeEnum.SingleClass
    End Function
#End Region

End Class
