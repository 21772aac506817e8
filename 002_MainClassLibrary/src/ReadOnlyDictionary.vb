''' <summary>
''' Wraps a caller-supplied Dictionary and exposes only reads: count, key lookup, key test and
''' enumeration. The dictionary is held by reference, not copied, so later changes made through the
''' original dictionary show through this wrapper.
''' </summary>
Public Class ReadOnlyDictionary(Of tKey, tValue) : Implements IEnumerable(Of KeyValuePair(Of tKey, tValue))
    Private dict As Dictionary(Of tKey, tValue)

    Public ReadOnly Property Count() As Integer
        Get
            Return dict.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal key As tKey) As tValue
        Get
            ' A missing key throws KeyNotFoundException, so check ContainsKey first.
            Return dict(key)
        End Get
    End Property

    Public Function ContainsKey(ByVal key As tKey) As Boolean
        Return dict.ContainsKey(key)
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of System.Collections.Generic.KeyValuePair(Of tKey, tValue)) _
    Implements System.Collections.Generic.IEnumerable(Of System.Collections.Generic.KeyValuePair(Of tKey, tValue)).GetEnumerator
        Return dict.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator
        Return dict.GetEnumerator
    End Function

    ''' <summary>
    ''' The non-generic GetEnumerator goes through GetEnumerator1 to the same dictionary enumerator.
    ''' </summary>
    Private Function Test() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.GetEnumerator1
    End Function

    Public Sub New(ByVal dict As Dictionary(Of tKey, tValue))
        Me.dict = dict
    End Sub

End Class
