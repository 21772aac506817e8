''' <summary>
''' Add, AddRange, Insert, InsertRange and Replace all route through the uniqueness-checking
''' versions in List.
''' </summary>
Public Class UniqueList(Of T) : Inherits List(Of T)

    Public Overloads Function Add(ByVal item As T) As Boolean
        Return Add(item, True)
    End Function

    Public Overloads Function AddRange(ByVal items As IEnumerable(Of T)) As UniqueList(Of T)
        Return MyBase.AddUniqueRange(items)
    End Function

    Public Overloads Function Insert(ByVal Index As Integer, ByVal Item As T) As Boolean
        Return MyBase.Insert(Index, Item, True)
    End Function

    Public Overloads Function InsertRange(ByVal OnlyIfUnique As Boolean, ByVal Index As Integer, ByVal ParamArray Items As T()) As Boolean
        ' Always passes True, whatever OnlyIfUnique says.
        Return MyBase.InsertRange(True, Index, Items)
    End Function

    Public Sub New()
        MyBase.New(New T() {})
    End Sub

    'overload the new constructor to ensure the enumerable we're adding is unique
    Public Sub New(ByVal items As IEnumerable(Of T))
        'create an empty list, then add only the unique items
        MyBase.New(New T() {})
        ' Repeats within items are dropped, keeping the first occurrence.
        MyBase.AddUniqueRange(items)
    End Sub

    Public Overloads Function Replace(ByVal oldItem As T, ByVal newItem As T) As Boolean
        Return MyBase.Replace(oldItem, newItem, True)
    End Function

End Class
