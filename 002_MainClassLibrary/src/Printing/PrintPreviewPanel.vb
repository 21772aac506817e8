' Shows one page of a PrintDocument at a time, with a track bar to choose the page and a label
' reading "Page n of m". RefreshPreview allocates a bitmap the size of the paper, sets the track
' bar range from the document's FromPage and ToPage, and renders the chosen page into the bitmap
' through PrintDocument.Preview. OnPaint scales that bitmap into the panel and draws the page
' outline, margin lines and gutter lines over it. The document must already be paginated so that
' the pages in that range exist. Moving the track bar re-renders the bitmap for the new page.
Imports System.Drawing.Printing

Namespace Printing

    Public Class PrintPreviewPanel
        Inherits System.Windows.Forms.Panel

        ''' <summary>
        ''' Holds the rendered page; each RefreshPreview replaces and disposes it. While it is
        ''' Nothing, OnPaint draws "No Image".
        ''' </summary>
        Private bmp As Bitmap
        Private currentPageNumber As Integer
        ''' <summary>
        ''' Keeps the page-number handler from redrawing during construction, when setting the track
        ''' bar's Value already raises ValueChanged.
        ''' </summary>
        Private isLoaded As Boolean
        ''' <summary>
        ''' Guards against RedrawPanel re-entering itself while a redraw is in progress.
        ''' </summary>
        Private isRedrawing As Boolean
        Private lblPageNumber As System.Windows.Forms.Label
        Private lPrintDocument As PrintDocument
        Private WithEvents tbPageNumber As System.Windows.Forms.TrackBar

        Public Property PrintDocument As PrintDocument
            Get
                Return lPrintDocument
            End Get
            Set(value As PrintDocument)
                lPrintDocument = value
            End Set
        End Property

        Public Sub New()
            'Initialize page number track bar.
            tbPageNumber = New System.Windows.Forms.TrackBar()
            tbPageNumber.TickStyle = Windows.Forms.TickStyle.TopLeft
            tbPageNumber.Value = 1
            tbPageNumber.LargeChange = 1
            tbPageNumber.Minimum = 1
            tbPageNumber.Maximum = 1
            ' Sized from the panel's size at construction; the anchors then keep the track bar
            ' stretched along the bottom edge as the panel resizes.
            tbPageNumber.Width = Me.Width - 110
            tbPageNumber.Location = New Point(Me.Left + 5, Me.Bottom - tbPageNumber.Height - 2)
            tbPageNumber.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            tbPageNumber.Name = "tbPageNumber"
            Me.Controls.Add(tbPageNumber)
            ' The handler runs on both Validated (added here) and ValueChanged (its Handles
            ' clause); comparing against currentPageNumber stops the second call from redrawing
            ' again.
            AddHandler tbPageNumber.Validated, AddressOf tbPageNumber_Validated

            'Initialize page number label.
            lblPageNumber = New System.Windows.Forms.Label()
            lblPageNumber.BorderStyle = Windows.Forms.BorderStyle.None
            lblPageNumber.BackColor = System.Drawing.Color.Transparent
            lblPageNumber.AutoSize = False
            lblPageNumber.TextAlign = Drawing.ContentAlignment.MiddleLeft
            lblPageNumber.Width = 90
            lblPageNumber.Text = ""
            lblPageNumber.Location = New Point(tbPageNumber.Right + 10, tbPageNumber.Top)
            lblPageNumber.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            lblPageNumber.Name = "lblPageNumber"
            Me.Controls.Add(lblPageNumber)

            'Set is loaded flag.
            isLoaded = True
        End Sub

        ''' <summary>
        ''' Refreshes the print preview.
        ''' </summary>
        Public Sub RefreshPreview()
            ' Without a document nothing changes, and the previous bitmap stays on display.
            If lPrintDocument Is Nothing Then Exit Sub

            'Get size of printer page.
            ' The paper size stands for the printable area, which Mono leaves empty.
            Dim printerSize As New SizeF(lPrintDocument.DefaultPageSettings.PaperSize.Width, lPrintDocument.DefaultPageSettings.PaperSize.Height)

            'Create bitmap sized to printer page.
            Dim oldBmp As Bitmap = bmp
            Using panelGraphics As Graphics = CreateGraphics()
                If lPrintDocument.DefaultPageSettings.Landscape Then
                    ' Landscape swaps width and height, as UpdatePageAndMarginBounds does; this
                    ' Bitmap constructor takes its resolution from the panel's graphics.
                    bmp = New Bitmap(printerSize.Height, printerSize.Width, panelGraphics)

                Else
                    bmp = New Bitmap(printerSize.Width, printerSize.Height, panelGraphics)
                End If
            End Using
            ' The old bitmap is disposed only after its replacement has been created.
            If oldBmp IsNot Nothing Then oldBmp.Dispose()

            'Setup and draw to the page number track bar.
            tbPageNumber.Minimum = lPrintDocument.PrinterSettings.FromPage
            ' Changing Minimum or Maximum pulls the track bar's Value into the new range, so the
            ' current page is read after both are set.
            tbPageNumber.Maximum = lPrintDocument.PrinterSettings.ToPage
            currentPageNumber = tbPageNumber.Value

            'Draw to the bitmap.
            RedrawPanel()

        End Sub

        ''' <summary>
        ''' Redraws the panel
        ''' </summary>
        Private Sub RedrawPanel()
            'In case the event is raise completes asynchronously.
            If isRedrawing Then Exit Sub
            isRedrawing = True

            'Set page number string.
            lblPageNumber.Text = "Page " & currentPageNumber.ToString() & " of " & tbPageNumber.Maximum.ToString()

            'Draw to the bitmap.
            Using g As Graphics = Graphics.FromImage(bmp)
                'Set image interpolation to low quality, high speed.
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                g.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                g.CompositingMode = Drawing2D.CompositingMode.SourceOver
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighSpeed
                g.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed

                'Clear background to white.
                g.Clear(Color.White)

                'Draw the page.
                Me.lPrintDocument.Preview(currentPageNumber, g)
            End Using

            ' Refresh repaints synchronously, so OnPaint shows the new bitmap at once.
            Refresh()

            isRedrawing = False
        End Sub

        ''' <summary>
        ''' Redraws the bitmap to the panel.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            'Null property check.
            If bmp Is Nothing Then
                'Draw error text.
                Using textBrush As New SolidBrush(ForeColor)
                    e.Graphics.DrawString("No Image", Font, textBrush, 0, 0)
                End Using
            Else
                'Calculate page width and height based on current page settings.
                'Calculate bounds.
                Dim p As PageSettings = lPrintDocument.DefaultPageSettings
                Dim pageBounds As Rectangle = lPrintDocument.PrintPageEventArgs.PageBounds
                ' Fits the page into the height above the track bar (less 15 pixels) or into the
                ' width, whichever is tighter. Example: an 850 x 1100 page in a 600 x 800 panel
                ' with a 45-pixel track bar gives Min(740/1100, 600/850) = Min(0.673, 0.706) =
                ' 0.673.
                Dim scale As Single = Math.Min((Height - tbPageNumber.Height - 15) / pageBounds.Height, Width / pageBounds.Width)

                'Calculate margins.
                Dim margins As Margins = p.Margins
                Dim marginsInPanelScale As New Margins(margins.Left * scale, margins.Right * scale, margins.Top * scale, margins.Bottom * scale)

                'Calculate page bounds.
                pageBounds = New Rectangle(0, 0, pageBounds.Width * scale, pageBounds.Height * scale)

                'Calculate printable area.
                Dim printableArea As New RectangleF(0, 0, p.PaperSize.Width, p.PaperSize.Height)
                Dim printBounds As New Rectangle(printableArea.X * scale, printableArea.Y * scale, printableArea.Width * scale, printableArea.Height * scale)

                'If landscape reverse width and height.
                If p.Landscape Then
                    ' The bitmap is stretched into the scaled paper rectangle, which is swapped
                    ' for landscape to match the bitmap's shape.
                    printBounds.Size = New Size(printBounds.Height, printBounds.Width)
                End If

                'Draw page as viewed from printer.
                e.Graphics.DrawImage(bmp, printBounds)

                'Draw outlines of printed page.
                e.Graphics.DrawRectangle(Pens.DarkGray, pageBounds)

                'Draw margins.
                e.Graphics.DrawLine(Pens.LightBlue, marginsInPanelScale.Left, pageBounds.Top, marginsInPanelScale.Left, pageBounds.Bottom)
                ' Margin lines are measured inward from the scaled page edges, using the same
                ' scale as the page.
                e.Graphics.DrawLine(Pens.LightBlue, pageBounds.Right - marginsInPanelScale.Right, pageBounds.Top, pageBounds.Right - marginsInPanelScale.Right, pageBounds.Bottom)
                e.Graphics.DrawLine(Pens.LightBlue, pageBounds.Left, marginsInPanelScale.Top, pageBounds.Right, marginsInPanelScale.Top)
                e.Graphics.DrawLine(Pens.LightBlue, pageBounds.Left, pageBounds.Bottom - marginsInPanelScale.Bottom, pageBounds.Right, pageBounds.Bottom - marginsInPanelScale.Bottom)

                'Draw gutter margins.
                Dim gutterMargins As Margins = Me.lPrintDocument.HeaderFooter.GutterMargins
                ' Gutter margins from HeaderFooter are scaled and drawn in the same way as the
                ' page margins.
                e.Graphics.DrawLine(Pens.LightBlue, pageBounds.Left + gutterMargins.Left * scale, pageBounds.Top, pageBounds.Left + gutterMargins.Left * scale, pageBounds.Bottom)
                e.Graphics.DrawLine(Pens.LightBlue, pageBounds.Right - gutterMargins.Right * scale, pageBounds.Top, pageBounds.Right - gutterMargins.Right * scale, pageBounds.Bottom)
                e.Graphics.DrawLine(Pens.LightBlue, pageBounds.Left, pageBounds.Top + gutterMargins.Top * scale, pageBounds.Right, pageBounds.Top + gutterMargins.Top * scale)
                e.Graphics.DrawLine(Pens.LightBlue, pageBounds.Left, pageBounds.Bottom - gutterMargins.Bottom * scale, pageBounds.Right, pageBounds.Bottom - gutterMargins.Bottom * scale)
            End If

            MyBase.OnPaint(e)
        End Sub

        Protected Overrides Sub OnResize(ByVal eventargs As System.EventArgs)
            ' A resize only rescales the existing bitmap on the next paint; the page is not
            ' re-rendered.
            Invalidate()
            MyBase.OnResize(eventargs)
        End Sub

        ''' <summary>
        ''' Redraws only when the value differs from the page on display, and only after
        ''' construction has finished.
        ''' </summary>
        Private Sub tbPageNumber_Validated(sender As Object, e As EventArgs) Handles tbPageNumber.ValueChanged
            'Redraw if page number changes.
            If isLoaded AndAlso currentPageNumber <> tbPageNumber.Value Then
                currentPageNumber = tbPageNumber.Value
                RedrawPanel()
            End If
        End Sub

    End Class

End Namespace
