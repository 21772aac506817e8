''' <summary>
''' Prepares one text format for single-line labels: no wrapping, near-edge start, vertical
''' centring, and an ellipsis where text is cut off.
''' </summary>
Public Class DrawHatchPatternItem

    Private stringFormat As New Drawing.StringFormat

    Public Sub New()
        stringFormat.FormatFlags = Drawing.StringFormatFlags.NoWrap
        stringFormat.Alignment = Drawing.StringAlignment.Near
        stringFormat.LineAlignment = Drawing.StringAlignment.Center
        stringFormat.Trimming = Drawing.StringTrimming.EllipsisCharacter
    End Sub

End Class
