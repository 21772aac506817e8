Imports System.Collections.Generic


''' <summary>
''' Class used to compare two primitive values.  
''' </summary>
''' <typeparam name="T">Any primitive datatype like an <see cref="Integer"/>, <see cref="Double"/> or <see cref="String"/>.</typeparam>
Public Class PrimitiveComparer(Of T As IComparable(Of T))
    Implements IComparer(Of T)   ' T is a primitive datatype
    ''' <summary>
    ''' Specifies if the comparator should use descending order.
    ''' </summary>
    Public Property Descending As Boolean
    ''' <summary>
    ''' Compares x and y
    ''' </summary>
  Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
    ' For String, the operand that calls CompareTo must not be Nothing: y when descending, x
    ' otherwise.
    If Descending = True Then
      ' Swapping operands reverses order without negating, so a CompareTo result of
      ' Integer.MinValue still flips correctly.
      Return y.CompareTo(x)
    Else
      Return x.CompareTo(y)
    End If
  End Function
  ''' <summary>
  ''' Default initialization
  ''' </summary>
  Public Sub New()
    ' do nothing
  End Sub

  ''' <summary>
  ''' Creates a new Comparer object.  The comparison can be in ascending or descending order.  
  ''' </summary>
  ''' <param name="descending">  Sort in descending order if set to true.  Otherwise, sort in ascending order.</param>
  Public Sub New(ByVal descending As Boolean)
    Me.Descending = descending
  End Sub

End Class
