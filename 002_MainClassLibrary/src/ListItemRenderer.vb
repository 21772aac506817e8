Imports System.Drawing.Drawing2D

''' <summary>
''' Paints the background of a list item for its state: a vertical gradient in a tint of the system
''' highlight color with a darker edge. The tint darkens from Normal over Hot and Selected to
''' Pressed and Clicked.
''' </summary>
Public Class ListItemRenderer

    Public Enum StateEnum
        Normal
        Hot
        Pressed
        Clicked
        Selected
        SelectedNotFocused
    End Enum

    Public Sub DrawBackground(ByVal g As Graphics, ByVal r As Rectangle, ByVal state As StateEnum)
        If r.Width <= 0 OrElse r.Height <= 0 Then Return
        ' Luminescence of the fill's top; the bottom is 8 darker and the edge 30 darker.
        Dim lum As Integer
        Select Case state
            Case StateEnum.Normal : lum = 95
            Case StateEnum.Hot, StateEnum.SelectedNotFocused : lum = 88
            Case StateEnum.Selected : lum = 80
            Case Else : lum = 70
        End Select
        Dim hue, saturation, luminescence As Integer
        Color1.GetHSL(SystemColors.Highlight, hue, saturation, luminescence)
        Using b As New LinearGradientBrush(r, Color1.FromHSL(hue, saturation, lum), Color1.FromHSL(hue, saturation, lum - 8), LinearGradientMode.Vertical),
              p As New Pen(Color1.FromHSL(hue, saturation, lum - 30))
            g.FillRectangle(b, r)
            g.DrawRectangle(p, r.X, r.Y, r.Width - 1, r.Height - 1)
        End Using
    End Sub

End Class
