' Maps point indexes of one Series to their labels and draws them. Draw reuses one TextObject for
' every label. For each label it asks Series.GetLabelLocation for the point's anchor and skips the
' label when that returns False. Otherwise it copies the label's text and placement into the
' shared object and draws it, so any style set on LabelProperties applies to all labels.
Imports System.Drawing.Drawing2D

Namespace Charting
Public Class PointLabelCollection

    Private lLabels As New Dictionary(Of Integer, PointLabel)
    Private lSeries As Series
    Private lLabelProperties As New TextObject

    Public ReadOnly Property Indices As Dictionary(Of Integer, PointLabel).KeyCollection
        Get
            Return lLabels.Keys
        End Get
    End Property

    Default Public Property Item(index As Integer) As PointLabel
        Get
            If lLabels.ContainsKey(index) Then
                Return lLabels(index)
            End If
            Return Nothing
        End Get
        Set(value As PointLabel)
            ' Setting adds or replaces the label under the given key, whereas Add throws on a
            ' duplicate index; Draw places each label by its own Index, not by this key.
            If lLabels.ContainsKey(index) Then
                lLabels(index) = value
            Else
                lLabels.Add(index, value)
            End If
        End Set
    End Property

    Public ReadOnly Property LabelProperties As TextObject
        Get
            Return lLabelProperties
        End Get
    End Property

    Public ReadOnly Property PointLabels As Dictionary(Of Integer, PointLabel).ValueCollection
        Get
            Return lLabels.Values
        End Get
    End Property

    Public ReadOnly Property Series As Series
        Get
            Return lSeries
        End Get
    End Property

    Public Sub Add(lbl As PointLabel)
        lLabels.Add(lbl.Index, lbl)
    End Sub

    Public Sub Clear()
        lLabels.Clear()
    End Sub

    Friend Sub Draw(g As Graphics)
        Dim lbl As PointLabel
        For Each lbl In lLabels.Values
            If Series.GetLabelLocation(lSeries, lbl.Index, lLabelProperties.Anchor) Then
                lLabelProperties.Text = lbl.Text
                lLabelProperties.Alignment = lbl.Alignment
                lLabelProperties.Angle = lbl.Angle
                lLabelProperties.Offset = lbl.Offset
                ' Text colour always follows the series marker colour, overriding any fore colour
                ' set on LabelProperties.
                lLabelProperties.TextStyle.ForeColor = lSeries.MarkerColor
                lLabelProperties.Draw(g)
            End If
        Next
    End Sub

    Public Sub New(series As Series)
        lSeries = series
    End Sub
End Class
End Namespace
