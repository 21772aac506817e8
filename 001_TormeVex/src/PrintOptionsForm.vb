' Provides a print options dialog bound to a CadPanel: assigning the panel fills a list with its
' layouts and binds a property editor whose two entries set print colors. The buttons close the
' dialog, open the printer settings editor, or raise PrintMultiple for the owner to handle, and
' selecting a layout enables that button.
Imports MainClassLibrary.PropertyEditor
Imports MainClassLibrary.Printing

Public Class PrintOptionsForm
    Private Shadows lPrintPageEventArgs As PrintPageEventArgs
    Private lCadPanel As CadPanel

    Public Event PrintMultiple As EventHandler

    Public Property CadPanel As CadPanel
        Set(value As CadPanel)
            lCadPanel = value
            ' The list is cleared first so a reassigned panel does not keep layouts from an
            ' earlier one, and a Nothing panel leaves it empty.
            lbLayouts.Items.Clear()

            If lCadPanel IsNot Nothing Then
                For Each layout As Layout In lCadPanel.LayoutDictionary
                    lbLayouts.Items.Add(layout)
                Next
            End If

            propertyEditor.SetBoundItem(value)
        End Set
        Get
            Return lCadPanel
        End Get
    End Property
    Public Property PrintPageEventArgs As PrintPageEventArgs
        Set(value As PrintPageEventArgs)
            lPrintPageEventArgs = value
        End Set
        Get
            Return lPrintPageEventArgs
        End Get
    End Property
    Private Sub bClose_Click(sender As Object, e As EventArgs) Handles bClose.Click
        Close()
    End Sub
    Private Sub bEditPrinterSettings_Click(sender As Object, e As EventArgs) Handles bEditPrinterSettings.Click
        ' PrintPageEventArgs must be set before this button is used, because its print document
        ' supplies the printer settings.
        PrintSetupDialog.ShowPrinterSettingsEditor(lPrintPageEventArgs.PrintDocument.PrinterSettings, Handle)
    End Sub

    Private Sub bPrintMultiple_Click(sender As Object, e As EventArgs) Handles bPrintMultiple.Click
        RaiseEvent PrintMultiple(Me, New EventArgs)
    End Sub
    Private Sub lbLayouts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbLayouts.SelectedIndexChanged
        ' A SelectedIndex of -1 means nothing is selected, which disables multiple printing.
        bPrintMultiple.Enabled = lbLayouts.SelectedIndex >= 0
    End Sub
    Public Sub New()
        InitializeComponent()

        propertyEditor.Add(New CheckBox(propertyEditor, "Use alternate colors", "PrintUsingAlternateColors", "Determines whether alternate colors will be used for printing.", False))
        propertyEditor.Add(New MainClassLibrary.PropertyEditor.ColorPickerButton(propertyEditor, "Back color", "PrintBackColor", "Select back color for printing.", False, True))
    End Sub

End Class
