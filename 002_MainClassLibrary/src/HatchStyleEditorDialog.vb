' A modal dialog for choosing a hatch pattern and two colors, which previews every pattern in an
' owner-drawn combo box. ShowDialog seeds the controls from the given style, then sets isLoaded
' and copies the controls into a separate HatchStyle that the HatchStyle property exposes. The
' style passed in is only read. After that, each combo commit or color change copies the controls
' into that style again, whichever button finally closes the dialog.
Imports System.Drawing.Drawing2D
Public Class HatchStyleEditorDialog
    Private hatchBorderPen As New Pen(Color.Black)
    Private lHatchStyle As New HatchStyle
    ''' <summary>
    ''' Stays False until ShowDialog has seeded all three controls, so UpdateHatchStyles ignores any
    ''' change event raised before then and never copies half-loaded values.
    ''' </summary>
    Private isLoaded As Boolean
    ''' <summary>
    ''' A scratch style reused to paint each combo item, so drawing never touches the style handed
    ''' to the caller.
    ''' </summary>
    Private tmpHatchStyle As New HatchStyle

    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub
    Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
    Public Sub New()
        InitializeComponent()
        ' Passes every HatchPatternEnum value together with its name to the combo box.
        cobFill.SetUINames([Enum].GetValues(GetType(HatchPatternEnum)), [Enum].GetNames(GetType(HatchPatternEnum)))

    End Sub

    ReadOnly Property HatchStyle As HatchStyle
        Get
            Return lHatchStyle
        End Get
    End Property

    Overloads Function ShowDialog(owner As IWin32Window, hatchStyle As HatchStyle) As Windows.Forms.DialogResult
        bFillForeColor.SelectedColor = hatchStyle.ForeColor
        bFillBackColor.SelectedColor = hatchStyle.BackColor
        cobFill.SelectedEnumValue = hatchStyle.HatchPattern
        ' Set only after the three controls are loaded, so the call below copies a complete set of
        ' values.
        isLoaded = True
        UpdateHatchStyles()
        Return MyBase.ShowDialog(owner)
    End Function

    Private Sub cobFill_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cobFill.DrawItem
        If (e.State And DrawItemState.Selected) <> 0 Then
            ' A selected item gets a background whose luminance is shifted from the system back
            ' color, instead of the default highlight.
            Using backBrush As Brush = New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 100, -1))
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If

        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If
        ' Insets the swatch from the item bounds, so a 100x20 item gets an 80x16 swatch.
        Dim rect As Rectangle = Rectangle.Inflate(e.Bounds, -10, -2)

        ' Each item is painted with its own pattern but the current button colors, so the list
        ' previews every pattern in the chosen colors.
        tmpHatchStyle.HatchPattern = cobFill.GetEnumValue(e.Index)
        tmpHatchStyle.ForeColor = bFillForeColor.SelectedColor
        tmpHatchStyle.BackColor = bFillBackColor.SelectedColor
        e.Graphics.FillRectangle(tmpHatchStyle.HatchBrush, rect)
        e.Graphics.DrawRectangle(hatchBorderPen, rect)
    End Sub

    Private Sub cob_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cobFill.SelectionChangeCommitted

        UpdateHatchStyles()

    End Sub

    Private Sub bColor_SelectedColorChanged(sender As Object, e As EventArgs) Handles bFillForeColor.SelectedColorChanged, bFillBackColor.SelectedColorChanged
        UpdateHatchStyles()
    End Sub
    Private Sub UpdateHatchStyles()
        If Not isLoaded Then Return
        lHatchStyle.HatchPattern = cobFill.SelectedEnumValue
        lHatchStyle.ForeColor = bFillForeColor.SelectedColor
        lHatchStyle.BackColor = bFillBackColor.SelectedColor
        tmpHatchStyle.HatchPattern = cobFill.SelectedEnumValue
        tmpHatchStyle.ForeColor = bFillForeColor.SelectedColor
        tmpHatchStyle.BackColor = bFillBackColor.SelectedColor
    End Sub
End Class
