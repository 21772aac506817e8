' An owner-drawn drop-down list of installed font families, each row shown in its own face. The
' constructor builds one Font per family into a dictionary, which OnMeasureItem and OnDrawItem
' look up by the FontFamily item and Dispose releases. Row height is the measured font height plus
' 10 pixels.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Windows.Forms

Public Class ComboBoxFontFamily
    Inherits MainClassLibrary.ComboBox

    Private fonts As Dictionary(Of FontFamily, Font)
    ''' <summary>
    ''' Shared by all instances and only ever raised, so a new list starts from the tallest row
    ''' height found by any earlier one.
    ''' </summary>
    Private Shared maxHeight As Single

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        For Each f As Font In fonts.Values
            f.Dispose()
        Next
        MyBase.Dispose(disposing)
    End Sub

    Public Sub New()
        Me.DisplayMember = "Name"
        Me.DropDownStyle = ComboBoxStyle.DropDownList
        ' OwnerDrawVariable makes OnMeasureItem run for each row and lets the ItemHeight
        ' assignment below take effect, since the ComboBox ItemHeight setter ignores values in
        ' Normal mode.
        Me.DrawMode = DrawMode.OwnerDrawVariable
        fonts = New Dictionary(Of FontFamily, Font)

        Dim f As Font = Nothing
        Dim nfont_size As Single = 11.0F
        For Each family As FontFamily In FontFamily.Families
            ' A family already in the dictionary is skipped, since Dictionary.Add would throw on a
            ' duplicate key.
            If family.Name = "Cambria Math" OrElse fonts.ContainsKey(family) Then
                Continue For
            End If
            If family.IsStyleAvailable(FontStyle.Regular) Then
                f = New Font(family, nfont_size)
            Else
                ' Find an available style.
                For Each style As FontStyle In [Enum].GetValues(GetType(FontStyle))
                    If family.IsStyleAvailable(style) Then
                        ' Takes the first style the family supports, at the control's own font
                        ' size rather than 11.
                        f = New Font(family, Font.Size, style)
                        Exit For
                    End If
                Next
                If f Is Nothing Then
                    f = New Font("Arial", nfont_size)
                End If
            End If
            Me.Items.Add(family)
            fonts.Add(family, f)
            ' Keeps the tallest row height seen, so ItemHeight fits the largest font.
            maxHeight = Math.Max(maxHeight, TextRenderer.GetMeasuredHeight(f) + 10)
        Next
        Me.ItemHeight = maxHeight
    End Sub

    Protected Overrides Sub OnDrawItem(e As System.Windows.Forms.DrawItemEventArgs)
        If (e.State And DrawItemState.Selected) <> 0 Then
            Using col As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(col, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If
        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If
        ' The background and focus are still painted for index -1, but there is no family to look
        ' up.
        If e.Index = -1 Then
            Exit Sub
        End If

        Dim family As FontFamily = DirectCast(Items(e.Index), FontFamily)
        Dim f As Font = fonts(family)
        ' Text starts 5 pixels above the row's bottom: for a measured height of 17 and a row from
        ' 0 to 27, y = 27 - 17 - 5 = 5.
        Dim dest As New PointF(3.0F, e.Bounds.Bottom - TextRenderer.GetMeasuredHeight(f) - 5.0F)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        If Me.Enabled = True Then
            Using br As New SolidBrush(e.ForeColor)
                e.Graphics.DrawString(family.Name, f, br, dest, StringFormat.GenericTypographic)
            End Using
        Else
            ' A disabled control draws the names at alpha 155 of the fore color.
            Using br As New SolidBrush(Color.FromArgb(155, e.ForeColor))
                e.Graphics.DrawString(family.Name, f, br, dest, StringFormat.GenericTypographic)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnMeasureItem(ByVal e As System.Windows.Forms.MeasureItemEventArgs)
        If e.Index = -1 Then
            Exit Sub
        End If
        Dim family As FontFamily = DirectCast(Items(e.Index), FontFamily)
        Dim f As Font = fonts(family)
        ' Height follows the constructor's formula, so each row fits its own font.
        e.ItemWidth = DisplayRectangle.Width
        e.ItemHeight = CInt(TextRenderer.GetMeasuredHeight(f) + 10)
    End Sub
End Class
