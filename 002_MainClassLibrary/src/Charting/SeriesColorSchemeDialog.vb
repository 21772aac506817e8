Namespace Charting

    ''' <summary>
    ''' A dialog box in which the user picks the marker and line style of a series with a
    ''' SeriesColorSchemeControl.
    ''' </summary>
    Public Class SeriesColorSchemeDialog
        Inherits Form

        Private lSeriesColorSchemeControl As New SeriesColorSchemeControl

        Public ReadOnly Property SeriesColorSchemeControl() As SeriesColorSchemeControl
            Get
                Return lSeriesColorSchemeControl
            End Get
        End Property

        Public Sub New()
            Dim bOK As New System.Windows.Forms.Button, bCancel As New System.Windows.Forms.Button
            Text = "Series Color Scheme"
            ' Created with the field, so its size is known when the constructor sizes the form
            ' around it.
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            ' Room for the control plus a 40-pixel strip below it for the buttons.
            ClientSize = New Size(lSeriesColorSchemeControl.Width, lSeriesColorSchemeControl.Height + 40)
            bOK.Text = "OK" : bOK.DialogResult = DialogResult.OK
            ' OK sits 170 and Cancel 85 pixels left of the right edge, both 32 pixels above the
            ' bottom.
            bOK.Location = New Point(ClientSize.Width - 170, ClientSize.Height - 32)
            bCancel.Text = "Cancel" : bCancel.DialogResult = DialogResult.Cancel
            bCancel.Location = New Point(ClientSize.Width - 85, ClientSize.Height - 32)
            ' Enter and Esc press OK and Cancel, and each button's DialogResult is what ShowDialog
            ' returns.
            AcceptButton = bOK : CancelButton = bCancel
            Controls.AddRange(New Control() {lSeriesColorSchemeControl, bOK, bCancel})
        End Sub

    End Class

End Namespace
