''' <summary>
''' Keeps dates and their numbers in two parallel lists, where a date and its number share an index.
''' Every add, remove and clear changes both lists together, so they always have the same length.
''' Access works either by position, through Dates and Numbers, or by date, through Item.
''' Enumeration yields the dates only. AddDates merges another list's dates into this one.
''' </summary>
Public Class DateNumberList
  Implements IEnumerable(Of DateTime)
  Private lDates As List(Of DateTime)
  Private lNumbers As List(Of Double)

  Public Sub New()
    lDates = New List(Of DateTime)({})
    lNumbers = New List(Of Double)({})
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Count = lDates.Count
    End Get
  End Property

  Default Public Property Dates(index As Integer) As DateTime
    Get
      Dates = lDates(index)
    End Get
    Set(newValue As DateTime)
      lDates(index) = newValue
    End Set
  End Property

  ''' <summary>
  ''' IndexOf finds the first equal date, so when dates repeat only the first pair is reached. A
  ''' date that is not present gives -1, and the list indexer then throws.
  ''' </summary>
  Public Property Item(dt As DateTime) As Double
    Get
      Item = lNumbers(lDates.IndexOf(dt))
    End Get
    Set(value As Double)
      lNumbers(lDates.IndexOf(dt)) = value
    End Set
  End Property

  Public ReadOnly Property LastDate As DateTime
    Get
      ' Enumerable.Last throws on an empty list, and LastNumber does the same.
      LastDate = lDates.Last
    End Get
  End Property

  Public ReadOnly Property LastNumber As Double
    Get
      LastNumber = lNumbers.Last
    End Get
  End Property

  Public Overloads Property Numbers(index As Integer) As Double
    Get
      Numbers = lNumbers(index)
    End Get
    Set(value As Double)
      lNumbers(index) = value
    End Set
  End Property

  Public Overloads Sub Add(d As DateTime, number As Double)
    lDates.Add(d, False)
    lNumbers.Add(number, False)
  End Sub

  Public Overloads Sub Add(d As DateTime)
    lDates.Add(d, False)
    ' The number list is padded with 0 so the two lists stay the same length.
    lNumbers.Add(0R, False)
  End Sub

  Public Sub AddDates(ds As DateNumberList)
    For Each d As DateTime In ds
      ' Each date is checked against the list as it grows, so a date that repeats in ds is added
      ' only once. For example, {1 Jan} merged with {1 Jan, 2 Jan, 2 Jan} gives {1 Jan, 2 Jan},
      ' with 0 as the number for 2 Jan.
      If lDates.Contains(d) Then Continue For
      lDates.Add(d, False)
      lNumbers.Add(0R, False)
    Next
  End Sub

  Public Sub Clear()
    lDates.Clear()
    lNumbers.Clear()
  End Sub

  Public Function Contains(dt As DateTime) As Boolean
    Contains = lDates.IndexOf(dt) >= 0
  End Function

  Public Sub GetArrays(ByRef retDates As DateTime(), ByRef retNumbers As Double())
    retDates = lDates.ToArray()
    retNumbers = lNumbers.ToArray()
  End Sub

  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of System.DateTime) Implements System.Collections.Generic.IEnumerable(Of System.DateTime).GetEnumerator
    GetEnumerator = lDates.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    GetEnumerator1 = lDates.GetEnumerator
  End Function

  Public Sub RemoveAt(index As Integer)
    lDates.RemoveAt(index)
    lNumbers.RemoveAt(index)
  End Sub

  Public Sub Sort()
    lDates.SortStacked(lNumbers)
  End Sub

End Class
