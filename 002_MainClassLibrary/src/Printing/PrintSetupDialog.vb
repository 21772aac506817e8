Imports System.Drawing.Printing

Namespace Printing

    ''' <summary>
    ''' Print dialog of a PrintDocument: printer, paper, orientation, margins (hundredths of an
    ''' inch), header and footer texts, the document's own print options, and a preview of the
    ''' paginated pages. Print prints all pages; Close keeps the settings.
    ''' </summary>
    Public Class PrintSetupDialog
        Inherits Form

        ''' <summary>
        ''' Set by the two-argument ShowDialog before the form appears. Every handler reads and
        ''' writes this document's settings directly, so edits reach it on Apply, Options or Print,
        ''' and Close leaves whatever was last applied.
        ''' </summary>
        Private doc As PrintDocument
        ''' <summary>
        ''' True while ShowDialog fills the controls, so that selecting the document's own printer
        ''' does not pass through cobPrinter_SelectedIndexChanged and write the printer back.
        ''' </summary>
        Private ignoreChanges As Boolean
        Private WithEvents cobPrinter As New ComboBox
        Private WithEvents cobPaper As New ComboBox
        Private WithEvents chkLandscape As New CheckBox
        ''' <summary>
        ''' Index 0 to 3 is left, right, top, bottom, in hundredths of an inch. This is the same
        ''' order as the names array, ShowDialog's m array and the Margins constructor in
        ''' bApply_Click.
        ''' </summary>
        Private nudMargins(3) As NumericUpDown
        ''' <summary>
        ''' Index i matches HeaderFooter.Text(i): 0 to 2 are the header left, center and right
        ''' texts, and 3 to 5 are the footer texts.
        ''' </summary>
        Private tbTexts(5) As TextBox
        Private WithEvents bApply As New System.Windows.Forms.Button
        Private WithEvents bOptions As New System.Windows.Forms.Button
        Private WithEvents bPrint As New System.Windows.Forms.Button
        Private bClose As New System.Windows.Forms.Button
        Private preview As New PrintPreviewPanel

        Public Sub New()
            Text = "Print"
            ClientSize = New Size(820, 600)
            StartPosition = FormStartPosition.CenterParent
            Dim flow As New FlowLayoutPanel
            flow.Dock = DockStyle.Left
            flow.Width = 250
            flow.FlowDirection = FlowDirection.TopDown
            flow.WrapContents = False
            flow.AutoScroll = True
            cobPrinter.DropDownStyle = ComboBoxStyle.DropDownList
            cobPaper.DropDownStyle = ComboBoxStyle.DropDownList
            chkLandscape.Text = "Landscape"
            AddRow(flow, "Printer", cobPrinter)
            AddRow(flow, "Paper", cobPaper)
            flow.Controls.Add(chkLandscape)
            ' The four margin labels come first, then the six text labels, so text box i takes
            ' names(i + 4).
            Dim names() As String = {"Left margin", "Right margin", "Top margin", "Bottom margin",
                                     "Header left", "Header center", "Header right",
                                     "Footer left", "Footer center", "Footer right"}
            For i As Integer = 0 To 3
                nudMargins(i) = New NumericUpDown
                ' The range 0 to 500 (up to five inches) also bounds the margins that ShowDialog
                ' can load into these boxes.
                nudMargins(i).Maximum = 500
                AddRow(flow, names(i), nudMargins(i))
            Next i
            For i As Integer = 0 To 5
                tbTexts(i) = New TextBox
                AddRow(flow, names(i + 4), tbTexts(i))
            Next i
            bApply.Text = "Apply"
            bOptions.Text = "Options..."
            bPrint.Text = "Print"
            bClose.Text = "Close"
            ' A button with a DialogResult closes the modal form without a handler. CancelButton
            ' makes Escape do the same.
            bClose.DialogResult = DialogResult.Cancel
            CancelButton = bClose
            For Each b As System.Windows.Forms.Button In {bApply, bOptions, bPrint, bClose}
                flow.Controls.Add(b)
            Next
            ' The Fill-docked preview is added before the Left-docked flow, so docking gives the
            ' flow its 250 pixels first and the preview takes the rest.
            preview.Dock = DockStyle.Fill
            Controls.Add(preview)
            Controls.Add(flow)
        End Sub

        Private Shared Sub AddRow(ByVal flow As FlowLayoutPanel, ByVal label As String, ByVal c As Control)
            Dim l As New Label
            l.Text = label
            l.AutoSize = True
            ' Every input gets the same width, so the rows line up inside the 250-pixel column.
            c.Width = 220
            flow.Controls.Add(l)
            flow.Controls.Add(c)
        End Sub

        ''' <summary>
        ''' Shows the settings of doc for editing and the preview of its pages.
        ''' </summary>
        Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal doc As PrintDocument) As DialogResult
            Me.doc = doc
            preview.PrintDocument = doc
            ' Options is offered only when the document carries its own print options delegate.
            bOptions.Enabled = doc.CustomPrintOptionsDelegate IsNot Nothing
            ignoreChanges = True
            For Each p As String In PrinterSettings.InstalledPrinters
                cobPrinter.Items.Add(p)
            Next
            ' With ignoreChanges set, this selection does not reach the document or refill the
            ' paper list twice.
            cobPrinter.SelectedItem = doc.PrinterSettings.PrinterName
            FillPaperSizes()
            With doc.DefaultPageSettings
                chkLandscape.Checked = .Landscape
                ' The margins are put in the same order as nudMargins: left, right, top, bottom.
                Dim m() As Integer = {.Margins.Left, .Margins.Right, .Margins.Top, .Margins.Bottom}
                For i As Integer = 0 To 3
                    nudMargins(i).Value = m(i)
                Next i
            End With
            For i As Integer = 0 To 5
                tbTexts(i).Text = doc.HeaderFooter.Text(i)
            Next i
            ignoreChanges = False
            ' bApply_Click runs once the form is shown. It paginates with the loaded settings, so
            ' the preview fills without a click.
            AddHandler Shown, AddressOf bApply_Click
            ' Calls the base overload, which blocks until Close, Escape or a successful Print sets
            ' DialogResult.
            Return ShowDialog(owner)
        End Function

        ''' <summary>
        ''' Edits printer settings in the managed print dialog, owned by the window of ownerHandle.
        ''' </summary>
        Public Shared Function ShowPrinterSettingsEditor(ByVal settings As PrinterSettings, ByVal ownerHandle As IntPtr) As DialogResult
            Using dialog As New PrintDialog
                dialog.PrinterSettings = settings
                ' UseEXDialog asks for the extended system print dialog.
                dialog.UseEXDialog = True
                ' Control.FromHandle gives Nothing when the handle belongs to no WinForms control,
                ' and the dialog then has no given owner.
                Return dialog.ShowDialog(Control.FromHandle(ownerHandle))
            End Using
        End Function

        Private Sub FillPaperSizes()
            cobPaper.Items.Clear()
            ' The paper sizes belong to the document's current printer, which is why a printer
            ' change refills this list.
            For Each ps As PaperSize In doc.PrinterSettings.PaperSizes
                cobPaper.Items.Add(ps.PaperName)
            Next
            cobPaper.SelectedItem = doc.DefaultPageSettings.PaperSize.PaperName
        End Sub

        ''' <summary>
        ''' Puts the edited settings into the document, paginates it again and shows the preview.
        ''' </summary>
        Private Sub bApply_Click(sender As Object, e As EventArgs) Handles bApply.Click
            ' With no paper selected, the document keeps its paper size.
            If cobPaper.SelectedItem IsNot Nothing Then PrintDocument.TrySetPaperName(doc, CStr(cobPaper.SelectedItem))
            With doc.DefaultPageSettings
                .Landscape = chkLandscape.Checked
                .Margins = New Margins(CInt(nudMargins(0).Value), CInt(nudMargins(1).Value), CInt(nudMargins(2).Value), CInt(nudMargins(3).Value))
            End With
            For i As Integer = 0 To 5
                doc.HeaderFooter.Text(i) = tbTexts(i).Text
            Next i
            ' Pagination comes after all settings are applied, so the page count reflects the new
            ' paper, margins and texts.
            doc.Paginate()
            ' On error the preview keeps its previous pages.
            If doc.PaginationError Then
                MessageBox.Show(Me, doc.PaginationErrorMessage, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                ' Setting the range to 1 through MaximumPage lets the preview show every page. For
                ' example, 7 pages gives FromPage 1 and ToPage 7.
                doc.PrinterSettings.FromPage = 1
                doc.PrinterSettings.ToPage = doc.MaximumPage
                preview.RefreshPreview()
            End If
        End Sub

        Private Sub bOptions_Click(sender As Object, e As EventArgs) Handles bOptions.Click
            ' The document is applied again afterward, so the preview reflects the changed
            ' options.
            doc.InvokeCustomOptionsDelegate()
            bApply_Click(sender, e)
        End Sub

        Private Sub bPrint_Click(sender As Object, e As EventArgs) Handles bPrint.Click
            ' Applying first means Print uses the current edits even without Apply. A pagination
            ' error leaves the dialog open and prints nothing.
            bApply_Click(sender, e)
            If doc.PaginationError Then Exit Sub
            ' AllPages ignores the From/To range set during Apply.
            doc.PrinterSettings.PrintRange = PrintRange.AllPages
            doc.Print()
            DialogResult = DialogResult.OK
        End Sub

        Private Sub cobPrinter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cobPrinter.SelectedIndexChanged
            If ignoreChanges Then Exit Sub
            ' The new printer reaches the document at once, but the paper choice is written only
            ' on Apply. FillPaperSizes reselects the document's paper name from the new printer's
            ' list.
            PrintDocument.TrySetPrinterName(doc, CStr(cobPrinter.SelectedItem))
            FillPaperSizes()
        End Sub

    End Class

End Namespace
