Imports System.Collections.Generic
Imports System.Linq

Public Class Dictionary(Of TKey, TValue)
	Inherits System.Collections.Generic.Dictionary(Of TKey, TValue)
	Implements ICloneable

	''' <summary>
	''' Entries are copied one by one into a new dictionary that uses the default key comparer.
	''' Reference-type values are shared with the source, not duplicated.
	''' </summary>
	Public Function Clone() As Dictionary(Of TKey, TValue)
		Dim newDict As Dictionary(Of TKey, TValue)

		newDict = New Dictionary(Of TKey, TValue)

		For Each item As KeyValuePair(Of TKey, TValue) In Me
			newDict.Add(item.Key, item.Value)
		Next

		Return newDict
	End Function

	Public Function Clone1() As Object Implements ICloneable.Clone
		Return Clone()
	End Function

	''' <summary>
	''' Returns a key value based on the value provided.  
	''' If the value is duplicated, only the first key value returned.
	''' </summary>
	''' <param name="value"></param>
	''' <returns></returns>
	Public Function GetKey(value As TValue) As TKey
		Dim ie As IEnumerator(Of TKey)
		Dim iev As IEnumerator(Of TValue)

		ie = Me.Keys.GetEnumerator
		iev = Me.Values.GetEnumerator

		' Keys and Values enumerate in the same order, so moving both in step pairs each value
		' with its key. With no match the result is the default of TKey.
		While iev.MoveNext
			ie.MoveNext()
			If Object.Equals(iev.Current, value) Then
				Return ie.Current
			End If
		End While

		Return Nothing
	End Function

	Public Function ReadOnlyDictionary() As ReadOnlyDictionary(Of TKey, TValue)
		Return New ReadOnlyDictionary(Of TKey, TValue)(Me)
	End Function

	''' <summary>
	''' Changes the key value for an existing entry to a different key value.
	''' </summary>
	''' <param name="oldKey"></param>
	''' <param name="newKey"></param>
	''' <returns>True if the operation was successful otherwise False.  
	''' Possible false conditions include no such entry and a new key already being present.</returns>
	Public Function Rekey(oldKey As TKey, newKey As TKey) As Boolean
		Dim value As TValue

		' Both checks run before anything is removed, so a false result leaves the dictionary
		' unchanged.
		If Not Me.ContainsKey(oldKey) Then Return False
		If Me.ContainsKey(newKey) Then Return False

		value = Me(oldKey)
		Me.Remove(oldKey)
		Me.Add(newKey, value)

		Return True
	End Function

	Public Function ToArrayValues() As TValue()
		' The upper bound is Count - 1, so an empty dictionary gives a zero-length array.
		Dim a(Me.Count - 1) As TValue

		Me.Values.CopyTo(a, 0)
		Return a
	End Function

	Public Function ToArrayKeys() As TKey()
		Dim a(Me.Count - 1) As TKey

		Me.Keys.CopyTo(a, 0)
		Return a
	End Function
End Class
