''' <summary>
''' Modal dialog hosting a ColorPickerControl with OK and Cancel; opened by ColorPickerButton.
''' </summary>
Public Class ColorPickerDialog
    Inherits Form

    Private lColorPickerControl As New ColorPickerControl

    Public ReadOnly Property ColorPickerControl() As ColorPickerControl
        Get
            Return lColorPickerControl
        End Get
    End Property

    Public Sub New()
        Dim bOK As New Button
        Dim bCancel As New Button
        ' A 12-pixel margin around the control; the buttons and the form size are computed from
        ' its bounds.
        lColorPickerControl.Location = New Point(12, 12)
        bOK.Text = "OK"
        bOK.DialogResult = DialogResult.OK
        ' OK ends 6 pixels left of Cancel, whose right edge lines up with the control's; both sit
        ' 8 pixels below it.
        bOK.Location = New Point(lColorPickerControl.Right - 2 * bOK.Width - 6, lColorPickerControl.Bottom + 8)
        bCancel.Text = "Cancel"
        bCancel.DialogResult = DialogResult.Cancel
        bCancel.Location = New Point(lColorPickerControl.Right - bCancel.Width, bOK.Top)
        Me.Controls.AddRange(New Control() {lColorPickerControl, bOK, bCancel})
        Me.AcceptButton = bOK
        Me.CancelButton = bCancel
        ' Set after the buttons are placed, since it adds the 12-pixel margin right of the control
        ' and below OK.
        Me.ClientSize = New Size(lColorPickerControl.Right + 12, bOK.Bottom + 12)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

End Class
