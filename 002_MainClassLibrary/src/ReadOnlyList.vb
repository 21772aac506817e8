''' <summary>
''' Read-only view over a List(Of T) that adds a from-the-end indexer, Last and ToArray.
''' </summary>
Public Class ReadOnlyList(Of T) : Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of T)

    Default Public Overloads ReadOnly Property Item(ByVal index As Integer, ByVal countFromEnd As Boolean) As T
        Get
            ' With countFromEnd, index 0 is the last item; for Count 5, index 1 maps to 3.
            Return MyBase.Item(If(countFromEnd, Me.Count - 1 - index, index))
        End Get
    End Property

    Public Shadows Function Last() As T
        ' On an empty list this reads index -1 and throws.
        Return MyBase.Item(Me.Count - 1)
    End Function

    Public Sub New(ByVal List As List(Of T))
        MyBase.New(List)
    End Sub

    Public Shadows Function ToArray() As T()
        Dim l(Me.Count - 1) As T
        MyBase.CopyTo(l, 0)
        Return l
    End Function

End Class
