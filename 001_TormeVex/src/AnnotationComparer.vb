' Orders annotation entities by their text location for sorting, in one of two modes set at
' construction or through SortMode. Entities that are not IeAnnotation, or that have no text
' location, compare equal to anything.
Imports System
Imports System.Collections.Generic
Imports MainClassLibrary

Public Class AnnotationComparer
    Implements IComparer(Of eEntity)
    Public Enum SortModeEnum As Integer
        Vertical = 0
        Horizontal = 1
    End Enum

    Private lSortMode As SortModeEnum

    Public Property SortMode() As SortModeEnum
        Get
            Return lSortMode
        End Get
        Set(value As SortModeEnum)
            lSortMode = value
        End Set
    End Property

    Public Function Compare(xe As eEntity, ye As eEntity) As Integer Implements IComparer(Of eEntity).Compare
        Dim b As Integer
        Dim eAnnotation1 As IeAnnotation
        Dim eAnnotation2 As IeAnnotation

        Dim annotationType As Type = GetType(IeAnnotation)
        ' Returning 0 makes such pairs tie, so their relative order is left to the sort algorithm.
        If Not annotationType.IsAssignableFrom(xe.GetType) OrElse _
            Not annotationType.IsAssignableFrom(ye.GetType) Then Return 0

        eAnnotation1 = CType(xe, IeAnnotation)
        eAnnotation2 = CType(ye, IeAnnotation)

        If eAnnotation1.TextLocation Is Nothing OrElse
            eAnnotation2.TextLocation Is Nothing Then Return 0

        If lSortMode = SortModeEnum.Vertical Then
            ' The operands are swapped so component 1 sorts descending: values 10 and 4 give
            ' 4.CompareTo(10) < 0, which puts the 10 first. Ties fall back to component 0
            ' ascending.
            b = eAnnotation2.TextLocation(1).CompareTo(eAnnotation1.TextLocation(1))
            If b = 0 Then
                Return eAnnotation1.TextLocation(0).CompareTo(eAnnotation2.TextLocation(0))
            Else
                Return b
            End If
        Else        ' This is for horizontal sort
            ' Horizontal mode sorts by component 0 ascending, then by component 1 ascending.
            b = eAnnotation1.TextLocation(0).CompareTo(eAnnotation2.TextLocation(0))
            If b = 0 Then
                Return eAnnotation1.TextLocation(1).CompareTo(eAnnotation2.TextLocation(1))
            Else
                Return b
            End If
        End If
    End Function

    Public Sub New(ByVal sortMode As SortModeEnum)
        lSortMode = sortMode
    End Sub
End Class
