Imports MainClassLibrary

''' <summary>
''' Compares entities by the centers of their bounding boxes
''' as determined by the SortModeEnum.
''' </summary>
''' <remarks>
''' As the CadPanel's coordinate system is Cartesian, the
''' vertical sort compares Y first with larger Y being nearer the Top, and secondly compares X.
''' </remarks>
Public Class BoundingBoxComparer : Implements IComparer(Of eEntity)
  Public Enum SortModeEnum
    Vertical
    Horizontal
  End Enum

  Private lSortMode As SortModeEnum

  Public Property SortMode() As SortModeEnum
    Get
      Return lSortMode
    End Get
    Set(ByVal value As SortModeEnum)
      lSortMode = value
    End Set
  End Property

  Public Function Compare(ByVal xe As eEntity, ByVal ye As eEntity) As Integer Implements System.Collections.Generic.IComparer(Of eEntity).Compare
    Dim c As Integer
    ' Each BoundingBox must be a BoxAligned, or CType throws.
    Dim x = CType(xe.BoundingBox, BoxAligned).GetCenter : Dim y = CType(ye.BoundingBox, BoxAligned).GetCenter
    ' An entity without a box center compares equal to everything.
    If x Is Nothing OrElse y Is Nothing Then Return 0
    If lSortMode = SortModeEnum.Vertical Then
      ' Vertical mode puts larger Y first, then smaller X. For centers (5,10) and (1,2), vertical
      ' sorts (5,10) first and horizontal sorts (1,2) first.
      c = y(1).CompareTo(x(1))
      If c = 0 Then
        Return x(0).CompareTo(y(0))
      Else
        Return c
      End If
    Else
      c = x(0).CompareTo(y(0))
      If c = 0 Then
        Return x(1).CompareTo(y(1))
      Else
        Return c
      End If
    End If
  End Function

  Public Sub New(ByVal sortMode As SortModeEnum)
    lSortMode = sortMode
  End Sub

End Class
