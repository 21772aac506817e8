' Extends the framework PrintDocument so that a document is first split into pages by a
' caller-supplied pagination delegate, then previewed one page at a time or printed from that page
' table. A single PrintPageEventArgs object, created with the document, holds the page table and
' is reused by pagination, preview and printing; Print and Preview set its Context, and each
' caller gives it its own Graphics. Paginate has to run before Print or Preview. It fills the
' table and records the last page number as MaximumPage, which Preview checks and OnPrintPage uses
' to limit the print range. The constructor loads settings from the per-user file and falls back
' to the default file, and ShowPrintDialog writes them back. Settings files hold "name = value"
' lines between a begin marker and an end marker, followed by a header/footer section.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports IO1

Namespace Printing


#Region " PrintDocument "

    ''' <summary>
    ''' ALROLIO PrintDocument.
    ''' </summary>
    ''' <remarks>
    ''' <para>This class is a wrapper for the standard .NET <see cref="System.Drawing.Printing.PrintDocument"/> class with added properties
    ''' to enhance the object model and provide better integration into applications.</para>
    ''' </remarks>
    Public Class PrintDocument
        Inherits System.Drawing.Printing.PrintDocument

        'Delegate        
        Public Delegate Sub RequestDocumentPathEventHandler(sender As Object, e As RequestDocumentPathArgs)

        'Events
        Public Event RequestDocumentPath As RequestDocumentPathEventHandler

#Region " Private Variables "
        ''' <summary>
        ''' Set by OnBeginPrint and cleared by the first OnPrintPage of a job, so that range setup
        ''' and the choice of starting page happen once per job while later pages only advance.
        ''' </summary>
        Private firstPage As Boolean
        Private lCurrentPage As Integer
        ''' <summary>
        ''' UI number given to physical page 1 when Initialize resets the pages; MaximumPageUI is
        ''' offset by it.
        ''' </summary>
        Private lFirstPageNumber As Integer = 1
        Private lHeaderFooter As New HeaderFooter
        Private lCustomPrintOptionsDelegate As PrintPageEventHandler
        Private lIsPaginating As Boolean
        ''' <summary>
        ''' Physical page count from the last successful Paginate; Reset puts it back to 1.
        ''' </summary>
        Private lMaximumPage As Integer = 1
        Private lMaximumPageUI As Integer = 1
        Private lPaginationDelegate As PrintPageEventHandler
        Private lPaginationError As Boolean
        Private lPaginationErrorMessage As String
        Private lPaginationObject As Object
        ''' <summary>
        ''' Shared by pagination, preview and printing; its page dictionary is what Paginate fills
        ''' and what Preview and OnPrintPage look pages up in.
        ''' </summary>
        Private lPrintPageEventArgs As New PrintPageEventArgs(Me)
#End Region 'Private Variables

#Region " Properties "

        ''' <summary>
        ''' Current physical page number.
        ''' </summary>
        Public Property CurrentPage() As Integer
            Get
                Return lCurrentPage
            End Get
            Set(value As Integer)
                ' Pages are numbered from 1, so zero and negative values are rejected.
                If value < 1 Then Throw New Exception("Value must be greater than zero")
                lCurrentPage = value
            End Set
        End Property

        ''' <summary>
        ''' A method that gets invoked when user requests custom print settings.
        ''' </summary>
        Public ReadOnly Property CustomPrintOptionsDelegate() As PrintPageEventHandler
            Get
                Return lCustomPrintOptionsDelegate
            End Get
        End Property

        ''' <summary>
        ''' UI page number of the first pagination page.
        ''' </summary>
        Public Property FirstPageNumber As Integer
            Get
                Return lFirstPageNumber
            End Get
            Set(value As Integer)
                lFirstPageNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Header and footer settings.
        ''' </summary>
        Public ReadOnly Property HeaderFooter As HeaderFooter
            Get
                Return lHeaderFooter
            End Get
        End Property

        ''' <summary>
        ''' Returns true if document is being paginated.
        ''' </summary>
        Public ReadOnly Property IsPaginating() As Boolean
            Get
                Return lIsPaginating
            End Get
        End Property

        ''' <summary>
        ''' Current physical maximum page number.
        ''' </summary>
        Public ReadOnly Property MaximumPage As Integer
            Get
                Return lMaximumPage
            End Get
        End Property

        ''' <summary>
        ''' UI page number of the last pagination page.
        ''' </summary>
        Public ReadOnly Property MaximumPageUI As Integer
            Get
                ' Example: MaximumPage 10 with FirstPageNumber 5 gives UI pages 5 to 14, so this
                ' returns 14.
                Return lMaximumPage + lFirstPageNumber - 1
            End Get
        End Property

        ''' <summary>
        ''' Delegate that does pagination.
        ''' </summary>
        Public Property PaginationDelegate() As PrintPageEventHandler
            Get
                Return lPaginationDelegate
            End Get
            Set(value As PrintPageEventHandler)
                lPaginationDelegate = value
            End Set
        End Property

        ''' <summary>
        ''' True if an error occurred during pagination.
        ''' </summary>
        Public ReadOnly Property PaginationError As Boolean
            Get
                Return lPaginationError
            End Get
        End Property

        ''' <summary>
        ''' Error message set if an error occurred during pagination.
        ''' </summary>
        Public ReadOnly Property PaginationErrorMessage As String
            Get
                Return lPaginationErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' Object passed to PaginationDelegate.
        ''' </summary>
        Public Property PaginationObject() As Object
            Get
                Return lPaginationObject
            End Get
            Set(value As Object)
                lPaginationObject = value
            End Set
        End Property

        ''' <summary>
        ''' <see cref="System.Drawing.Printing.PrintPageEventArgs"/> object passed to <see cref="OnPrintPage"/>.
        ''' </summary>
        ''' <remarks>Only valid within the scope of a call to <see cref="OnPrintPage"/>.</remarks>
        Public ReadOnly Property PrintPageEventArgs As PrintPageEventArgs
            Get
                Return lPrintPageEventArgs
            End Get
        End Property

#End Region 'Properties

#Region "  Methods "

        ''' <summary>
        ''' Follows the same steps as Paginate, but the delegate supplied to the constructor is the
        ''' custom-options one. Because Reset drops MaximumPage to 1, Paginate has to run again
        ''' before more than page 1 can be previewed or printed.
        ''' </summary>
        Public Sub InvokeCustomOptionsDelegate()
            Reset()

            With DefaultPageSettings
                Dim Bounds As Rectangle = .Bounds
                Dim Margins As Margins = .Margins
                Dim MarginBounds As New Rectangle(Margins.Left, Margins.Top, Bounds.Width - Margins.Left - Margins.Right, Bounds.Height - Margins.Top - Margins.Bottom)
            End With

            lPrintPageEventArgs.Initialize(CreateMeasurementGraphics, True)
            CustomPrintOptionsDelegate.Invoke(lPrintPageEventArgs)
        End Sub

        Public Shared Function GetSettingsFilePath() As String
            ' A file named PrintSettings in the current user's application data folder; the
            ' constructor reads it and ShowPrintDialog overwrites it.
            Return System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "PrintSettings")
        End Function

        ''' <summary>
        ''' Graphics that measures in hundredths of an inch, as printer graphics do (Mono does not
        ''' implement PrinterSettings.CreateMeasurementGraphics).
        ''' </summary>
        Private Shared Function CreateMeasurementGraphics() As Graphics
            ' Only measurement is needed during pagination, so a 1 x 1 bitmap is enough as the
            ' drawing surface.
            Return Graphics.FromImage(CreatePageBitmap(1, 1))
        End Function

        ''' <summary>
        ''' Bitmap of 100 dots per inch, so that its pixels are the hundredths of an inch of a page.
        ''' </summary>
        Private Shared Function CreatePageBitmap(ByVal width As Integer, ByVal height As Integer) As Bitmap
            CreatePageBitmap = New Bitmap(width, height)
            CreatePageBitmap.SetResolution(100, 100)
        End Function

        ''' <summary>
        ''' Fallback settings file that the constructor reads when the per-user file is missing or
        ''' fails to read.
        ''' </summary>
        Friend Const DefaultPrintSettingsPath As String = "G:\Resources\01-General\ALROLIO Custom Apps\MainClassLibrary\Resources\Default Print Settings.printsettings"

        Public Sub New(docName As String, paginationDelegate As PrintPageEventHandler, customOptionsDelegate As PrintPageEventHandler)
            MyBase.New()

            DocumentName = docName
            ' AllPages is the starting range; OnPrintPage turns it into 1 to MaximumPage when a
            ' job starts.
            PrinterSettings.PrintRange = Drawing.Printing.PrintRange.AllPages

            'Assigned events
            lPaginationDelegate = paginationDelegate
            lCustomPrintOptionsDelegate = customOptionsDelegate

            ' If neither file reads, the constructor returns before Initialize, so PageBounds
            ' stays empty and no page is pending until Paginate or InvokeCustomOptionsDelegate
            ' initializes the args. Any settings applied before a read failed remain applied.
            If Not ReadSettings(Me, GetSettingsFilePath) Then
                If Not ReadSettings(Me, DefaultPrintSettingsPath) Then Exit Sub
            End If
            ' Computes PageBounds and MarginBounds from the settings just loaded, so the preview
            ' panel has valid bounds before any pagination.
            lPrintPageEventArgs.Initialize(CreateMeasurementGraphics, True)
        End Sub

        Public Shadows Sub Print()
            ' Declared Shadows rather than Overrides, so a call made through a base-class
            ' reference runs the base Print and does not set Context.
            lPrintPageEventArgs.Context = PrintContextEnum.Print
            MyBase.Print()
        End Sub

        Public Shared Function PrinterIsInstalled(printerName As String) As Boolean
            For Each installedPrinterName As String In Drawing.Printing.PrinterSettings.InstalledPrinters
                If printerName = installedPrinterName Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub OnBeginPrint(e As System.Drawing.Printing.PrintEventArgs)
            ' Runs once per print job, before the first OnPrintPage.
            firstPage = True
            MyBase.OnBeginPrint(e)
        End Sub

        Protected Overrides Sub OnPrintPage(e As System.Drawing.Printing.PrintPageEventArgs)
            Dim Graphics As Graphics = e.Graphics

            If firstPage Then

                'Struggling to understand the most comfortable way
                'of handling page print ranges.
                'After our pagination session, let's say we have 10 pages.
                'Default print settings, however, are "All Pages."
                'If we leave it like this, we get into trouble
                'because our pendingPage is set as page 1 but
                'hasMorePages does not end at page 10.

                Select Case PrinterSettings.PrintRange
                    ' Example: after a 10-page pagination, a request for pages 3 to 20 prints 3 to
                    ' 10, since ToPage becomes Min(10, 20) = 10. FromPage is used as given.
                    Case Drawing.Printing.PrintRange.SomePages
                        'Account for possibility of 'To' page > physical max page count.
                        PrinterSettings.ToPage = Math.Min(MaximumPage, PrinterSettings.ToPage)

                    Case Drawing.Printing.PrintRange.AllPages
                        ' HasMorePages compares against this ToPage, so the job stops after the
                        ' last paginated page.
                        PrinterSettings.FromPage = 1
                        PrinterSettings.ToPage = MaximumPage

                    Case Drawing.Printing.PrintRange.CurrentPage
                        Throw New Exception("PrintRange.CurrentPage not supported.")
                    Case Drawing.Printing.PrintRange.Selection
                        Throw New Exception("PrintRange.Selection not supported.")
                End Select

                ' Printing starts at the FromPage entry of the table built by Paginate, and
                ' HeaderFooter is prepared for that starting page.
                lPrintPageEventArgs.SetPendingPage(PrinterSettings.FromPage)
                HeaderFooter.InitilizeFirstPage(lPrintPageEventArgs)
                firstPage = False

            Else
                ' The previous page reported HasMorePages, meaning its number + 1 <= ToPage <=
                ' MaximumPage, so the next entry exists in the table.
                lPrintPageEventArgs.NextPage()
            End If

            ' The page is drawn on a bitmap of one dot per page unit and then onto the printer
            ' graphics, where libgdiplus would put text in the wrong place.
            Dim pb As Rectangle = lPrintPageEventArgs.PageBounds
            ' At 100 dpi the pixels equal hundredths of an inch. A portrait Letter page, for
            ' example, is 850 x 1100 pixels, and DrawImage then scales it into pb on the printer
            ' graphics.
            Using bmp As Bitmap = CreatePageBitmap(pb.Width, pb.Height)
                lPrintPageEventArgs.Graphics = System.Drawing.Graphics.FromImage(bmp)
                lPrintPageEventArgs.PendingPage.Print()
                HeaderFooter.ApplyHeaderFooter(lPrintPageEventArgs)
                ' The bitmap's Graphics is disposed before DrawImage reads the bitmap, which
                ' leaves the args holding a disposed Graphics until it is next assigned.
                lPrintPageEventArgs.Graphics.Dispose()
                Graphics.DrawImage(bmp, pb)
            End Using

            ' Example: with ToPage 10 and page 10 just printed, 11 <= 10 is false, which ends the
            ' job.
            e.HasMorePages = lPrintPageEventArgs.HasMorePages
            e.Cancel = lPrintPageEventArgs.Cancel
        End Sub

        ''' <summary>
        ''' IsPaginating is true only while the delegate runs. The Finally block clears it even when
        ''' the delegate throws, and the exception still propagates to the caller.
        ''' </summary>
        Public Sub Paginate()
            lIsPaginating = True
            Try

                Reset()

                With DefaultPageSettings
                    Dim Bounds As Rectangle = .Bounds
                    Dim Margins As Margins = .Margins
                    Dim MarginBounds As New Rectangle(Margins.Left, Margins.Top, Bounds.Width - Margins.Left - Margins.Right, Bounds.Height - Margins.Top - Margins.Bottom)
                End With

                lPrintPageEventArgs.Initialize(CreateMeasurementGraphics, True)
                ' The delegate adds pages through AddPage, which leaves the newest page pending;
                ' it reports failure by setting Cancel and ErrorMessage on the args.
                PaginationDelegate.Invoke(lPrintPageEventArgs)

                lPaginationError = lPrintPageEventArgs.Cancel
                lPaginationErrorMessage = lPrintPageEventArgs.ErrorMessage

                ' Example: if the delegate adds pages 2 and 3, PendingPage.Number is 3 and
                ' MaximumPage becomes 3. On error, MaximumPage stays at 1 from Reset.
                If Not lPaginationError Then
                    lMaximumPage = lPrintPageEventArgs.PendingPage.Number
                End If

            Finally
                lIsPaginating = False
            End Try
        End Sub

        ''' <summary>
        ''' Draws one page straight onto the caller's Graphics with no intermediate bitmap.
        ''' pageNumber must be a key in the page table, so a value above MaximumPage throws here,
        ''' and a value below 1 fails in the SetPendingPage lookup.
        ''' </summary>
        Public Sub Preview(pageNumber As Integer, g As Graphics)
            If pageNumber > MaximumPage Then Throw New Exception("pageNumber must be less than PrintingArgs.MaximumPage")

            lPrintPageEventArgs.Graphics = g
            lPrintPageEventArgs.Context = PrintContextEnum.Preview
            lPrintPageEventArgs.SetPendingPage(pageNumber)

            ' Called for every previewed page, whereas OnPrintPage calls it only for the first
            ' page of a print job.
            HeaderFooter.InitilizeFirstPage(lPrintPageEventArgs)

            lPrintPageEventArgs.PendingPage.Print()
            HeaderFooter.ApplyHeaderFooter(lPrintPageEventArgs)

            lPrintPageEventArgs.Cancel = lPrintPageEventArgs.Cancel
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly raises RequestDocumentPath; handlers receive this
        ''' document as the sender.
        ''' </summary>
        Friend Sub RaiseRequestDocumentPath(e As RequestDocumentPathArgs)
            RaiseEvent RequestDocumentPath(Me, e)
        End Sub

        ''' <summary>
        ''' Returns False and sets errorMsg when the file is missing, the version line differs, or
        ''' any exception occurs while reading. Properties set before a failure stay set on doc.
        ''' </summary>
        Public Shared Function ReadSettings(doc As PrintDocument, path As String, Optional ByRef errorMsg As String = "") As Boolean
            If Not System.IO.File.Exists(path) Then
                errorMsg = "File not found."
                Return False
            End If

            Dim rdr As New Rdr(path)

            Try
                Dim PS As PrinterSettings = doc.PrinterSettings
                Dim PgS As PageSettings = doc.DefaultPageSettings
                Dim HF As HeaderFooter = doc.HeaderFooter

                Dim propertyName As String = ""

                'Find begin settings section.
                Do While propertyName <> "<<Begin Print Settings" : propertyName = rdr.ReadBlankLines() : Loop

                ' The line after the begin marker must match exactly the version line that
                ' WriteSettings writes.
                propertyName = rdr.ReadBlankLines

                If propertyName <> "Version = 1.4" Then
                    errorMsg = "The version of the printer settings file is not current."
                    rdr.Close()
                    Return False
                End If

                'Document
                propertyName = rdr.ReadBlankLines

                Do Until propertyName = ">>End Print Settings"
                    ' PrinterName and PaperSize lines also match "*=*", so they must be tested
                    ' before the generic case. Lines with no "=" are skipped.
                    If propertyName Like "*PrinterName*=*" Then
                        ' Only the text between the first and second "=" is kept, without the
                        ' string qualifiers that WriteSettings puts around it.
                        Printing.PrintDocument.TrySetPrinterName(doc, Reflection.ReplaceQualifiers(propertyName.Split("=".ToCharArray)(1)))
                    ElseIf propertyName Like "*PaperSize*=*" Then
                        ' The paper name is the text between the first and second "=", trimmed,
                        ' and it is matched exactly by TrySetPaperName.
                        Printing.PrintDocument.TrySetPaperName(doc, propertyName.Split("=".ToCharArray)(1).Trim)
                    ElseIf propertyName Like "*=*" Then
                        ' The whole "name = value" line goes to SetPropertyValue, which applies it
                        ' to doc.
                        SetPropertyValue(doc, propertyName)
                    End If
                    propertyName = rdr.ReadBlankLines
                Loop

                ' The header/footer section follows the end marker, in the order WriteSettings
                ' writes it.
                Printing.HeaderFooter.Read(doc.HeaderFooter, rdr)

                rdr.Close()
            Catch error2 As Exception
                rdr.Close()
                errorMsg = error2.Message
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Clears the page table and narrows the range to page 1. Callers then run Initialize with
        ''' resetPages True to recreate page 1 before using PendingPage.
        ''' </summary>
        Public Sub Reset()
            lMaximumPage = 1
            PrinterSettings.FromPage = 1
            PrinterSettings.ToPage = 1
            lCurrentPage = 1
            lPrintPageEventArgs.ClearPages()
        End Sub

        Public Function ShowPrintDialog(owner As IWin32Window) As DialogResult
            Dim result As DialogResult

            Using dialog As New PrintSetupDialog
                ' The owner's icon is copied only when the owner is a Form; other window owners
                ' leave the dialog's icon settings unchanged.
                If GetType(Form).IsAssignableFrom(owner.GetType) Then
                    Dim form As Form = owner
                    If form.ShowIcon AndAlso form.Icon IsNot Nothing Then
                        dialog.ShowIcon = True
                        dialog.Icon = form.Icon
                    Else
                        dialog.ShowIcon = False
                    End If
                End If
                result = dialog.ShowDialog(owner, Me)
            End Using

            ' Settings are saved whatever the dialog returns, including Cancel.
            WriteSettings(Me, GetSettingsFilePath())

            Return result
        End Function

        ''' <summary>
        ''' Selects the first of the printer's paper sizes whose name matches exactly; when none
        ''' matches, it returns False and the paper size is unchanged.
        ''' </summary>
        Public Shared Function TrySetPaperName(doc As PrintDocument, paperName As String, Optional ByRef errorMsg As String = "") As Boolean
            Try
                For Each item As PaperSize In doc.PrinterSettings.PaperSizes
                    If item.PaperName = paperName Then
                        doc.DefaultPageSettings.PaperSize = item
                        Return True
                    End If
                Next
            Catch error2 As Exception
                errorMsg = error2.Message
                Return False
            End Try

            errorMsg = "Paper '" & paperName & "' not found."
            Return False
        End Function

        ''' <summary>
        ''' The printer name is set only when it matches an installed printer, so PrinterSettings is
        ''' left unchanged otherwise.
        ''' </summary>
        Public Shared Function TrySetPrinterName(doc As PrintDocument, printerName As String, Optional ByRef errorMsg As String = "") As Boolean
            Try
                For Each item As String In Drawing.Printing.PrinterSettings.InstalledPrinters
                    If item = printerName Then
                        doc.PrinterSettings.PrinterName = printerName
                        Return True
                    End If
                Next
            Catch error2 As Exception
                errorMsg = error2.Message
                Return False
            End Try

            errorMsg = "Printer '" & printerName & "' not found."
            Return False
        End Function

        ''' <summary>
        ''' Writes the layout that ReadSettings expects: the begin marker, the version line, the
        ''' paper-size line, one line per listed property through WritePropertyValue, the end
        ''' marker, and then the header/footer section. An existing file is overwritten.
        ''' </summary>
        Public Shared Sub WriteSettings(doc As PrintDocument, path As String)

            Dim sw As New System.IO.StreamWriter(path)
            Dim PS As PrinterSettings = doc.PrinterSettings
            Dim PgS As PageSettings = doc.DefaultPageSettings
            Dim HF As HeaderFooter = doc.HeaderFooter

            sw.WriteLine("<<Begin Print Settings")
            sw.WriteLine("Version = 1.4")
            ' The paper name is written unquoted, and ReadSettings reads it back by trimming the
            ' text after "=".
            sw.WriteLine("DefaultPageSettings.PaperSize = " & PgS.PaperSize.PaperName)

            For Each propertyName As String In {"FirstPageNumber",
                                                "PrinterSettings.PrinterName",
                                                "DefaultPageSettings.Landscape",
                                                "DefaultPageSettings.Margins.Left",
                                                "DefaultPageSettings.Margins.Right",
                                                "DefaultPageSettings.Margins.Top",
                                                "DefaultPageSettings.Margins.Bottom"}
                WritePropertyValue(sw, doc, propertyName)
            Next

            sw.WriteLine(">>End Print Settings")
            Printing.HeaderFooter.Write(doc.HeaderFooter, sw)
            sw.Close()
        End Sub

#End Region 'Methods

    End Class

#End Region 'PrintDocument

End Namespace
