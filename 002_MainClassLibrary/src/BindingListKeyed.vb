' Extends BindingList with a dictionary from each item's key, read through GetPropertyValue from
' the property named at construction, so items can be fetched by key. The dictionary is updated in
' OnListChanging after base handlers have had the chance to cancel. Adds with a key already
' present are dropped, removals drop their keys, and replacements re-key the entry. Changing an
' item's key property while it is listed throws, because the dictionary would no longer match.
Imports System.ComponentModel

Public Class BindingListKeyed(Of tKey, tValue As Class)
    Inherits BindingList(Of tValue)

    Protected lCurrentIndex As Int32 = 1
    Protected lDictionary As New Dictionary(Of tKey, tValue)
    Private lKeyPropertyName As String
    Public Event ItemChanged As EventHandler

    Public ReadOnly Property KeyPropertyName As String
        Get
            Return lKeyPropertyName
        End Get
    End Property

    ''' <summary>
    ''' A Nothing key returns False instead of reaching Dictionary.ContainsKey, which rejects null
    ''' keys.
    ''' </summary>
    Public Function ContainsKey(ByVal key As tKey) As Boolean
        If key Is Nothing Then
            Return False
        Else
            Return lDictionary.ContainsKey(key)
        End If
    End Function

    Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As tValue
        Get
            Return MyBase.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' A missing or Nothing key yields Nothing instead of throwing.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal key As tKey) As tValue
        Get
            If ContainsKey(key) Then
                Return lDictionary(key)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indexes the dictionary directly, so a missing key raises KeyNotFoundException.
    ''' </summary>
    Public ReadOnly Property Item1(ByVal key As tKey) As tValue
        Get
            Return lDictionary(key)
        End Get
    End Property

    ''' <summary>
    ''' Goes through RemoveRange so the RemoveItems path also drops every key from the dictionary.
    ''' </summary>
    Public Overloads Sub Clear()
        RemoveRange(0, Count)
    End Sub

    Public Overloads Function Contains(ByVal item As tValue) As Boolean
        Return MyBase.Contains(item)
    End Function

    Private Function GetKey(ByVal item As tValue) As tKey
        Return GetPropertyValue(item, lKeyPropertyName)
    End Function

    Protected Overrides Sub Item_Changed(ByVal sender As Object, e As ObjectChangedEventArgs)
        If e.ChangedPropertyName = lKeyPropertyName Then
            Throw New Exception("The property '" & e.ChangedPropertyName & "' on object '" & e.ChangedObject.ToString & "' changed, corrupting the dictionary.")
        End If
        MyBase.Item_Changed(sender, e)
    End Sub

    Public Sub New(keyPropertyName As String)
        lKeyPropertyName = keyPropertyName
    End Sub

    Protected Overrides Sub OnListChanging(ByVal e As ListChangedEventArgs)
        ' The base runs first, so ListChanging handlers can cancel before the dictionary is
        ' touched.
        MyBase.OnListChanging(e)
        If e.Cancel Then Return
        Select Case e.ListChangedType
            Case ListChangedType.AddItems
                Dim i As Integer
                ' i advances only when an item is kept, because Remove shifts the later items
                ' down. For [a, b] with a's key already present, a is dropped and b, now at 0, is
                ' checked next.
                Do While i < e.ItemsAddedOrRemoved.Count
                    Dim item As tValue = e.ItemsAddedOrRemoved(i)
                    Dim key As tKey = GetKey(item)
                    If lDictionary.ContainsKey(key) Then
                        e.ItemsAddedOrRemoved.Remove(item)
                    Else
                        lDictionary.Add(key, item)
                        i += 1
                    End If
                Loop
                ' An add whose items were all duplicate keys becomes a cancellation.
                e.Cancel = e.ItemsAddedOrRemoved.Count = 0
                Return
            Case ListChangedType.RemoveItems
                For Each Item As tValue In e.ItemsAddedOrRemoved
                    Dim key As tKey = GetKey(Item)
                    lDictionary.Remove(key)
                Next
            Case ListChangedType.ReplaceItem
                Dim newKey As tKey = GetKey(e.NewReplacingItem)
                Dim oldKey As tKey = GetKey(e.OldReplacedItem)
                ' The old key is still present here; a new item with that same key takes its place.
                If lDictionary.ContainsKey(newKey) AndAlso Not lDictionary.Comparer.Equals(newKey, oldKey) Then
                    ' The new key already belongs to a different item, so the replace is refused.
                    e.Cancel = True
                Else
                    lDictionary.Remove(oldKey)
                    lDictionary.Add(newKey, e.NewReplacingItem)
                End If
        End Select
    End Sub

    Protected Sub OnItemChanged(e As EventArgs)
        RaiseEvent ItemChanged(Me, e)
    End Sub

    Private Sub SubItemChanged(sender As Object, e As EventArgs)
        OnItemChanged(e)
    End Sub


End Class
