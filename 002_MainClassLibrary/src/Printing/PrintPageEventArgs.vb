Imports System.Drawing.Printing

Namespace Printing

    ''' <summary>
    ''' Argument object passed both to the PrintDocument.OnPaint and the PreviewDocument.OnPaint event in .NET
    ''' </summary>
    Partial Public Class PrintPageEventArgs
        Private lCancel As Boolean
        Private lContext As PrintContextEnum
        Private lErrorMessage As String
        Private lGraphics As Graphics
        Private lMarginBounds As Rectangle
        Private lPageBounds As Rectangle
        ''' <summary>
        ''' Keyed by physical page number from 1. AddPage keeps the keys consecutive.
        ''' </summary>
        Private lPages As New Dictionary(Of Integer, PageInfo)
        Private lPendingPage As PageInfo
        Private lPrintDocument As PrintDocument

        ''' <summary>
        ''' Set to cancel the operation.
        ''' </summary>
        Public Property Cancel As Boolean
            Get
                Return lCancel
            End Get
            Set(value As Boolean)
                lCancel = value
            End Set
        End Property

        ''' <summary>
        ''' Indicates context of the current operation.
        ''' </summary>
        Public Property Context As PrintContextEnum
            Get
                Return lContext
            End Get
            Friend Set(value As PrintContextEnum)
                lContext = value
            End Set
        End Property

        ''' <summary>
        ''' Error that occurred during operation.
        ''' </summary>
        ''' <remarks>Operation will not continue when an error occurs.</remarks>
        Public Property ErrorMessage As String
            Get
                Return lErrorMessage
            End Get
            Set(value As String)
                lErrorMessage = value
            End Set
        End Property

        ''' <summary>
        ''' Return true if there are more pages. Depends on the 'To' page setting.
        ''' </summary>
        Public ReadOnly Property HasMorePages As Boolean
            Get
                ' True while the next physical page does not pass ToPage. For example, pending
                ' page 10 with ToPage 10 gives False.
                Return PendingPage.Number + 1 <= PrintDocument.PrinterSettings.ToPage
            End Get
        End Property

        ''' <summary>
        ''' Bounds of the page.
        ''' </summary>
        Public ReadOnly Property PageBounds As Rectangle
            Get
                Return lPageBounds
            End Get
        End Property

        ''' <summary>
        ''' PageBounds minus margins.
        ''' </summary>
        Public ReadOnly Property MarginBounds As Rectangle
            Get
                Return lMarginBounds
            End Get
        End Property

        ''' <summary>
        ''' Object containing context information for the pending page.
        ''' </summary>
        Public ReadOnly Property PendingPage As PageInfo
            Get
                Return lPendingPage
            End Get
        End Property

        ''' <summary>
        ''' Current PrintDocument object.
        ''' </summary>
        Public ReadOnly Property PrintDocument As PrintDocument
            Get
                Return lPrintDocument
            End Get
        End Property

        ''' <summary>
        ''' Current Graphics object.
        ''' </summary>
        Public Property Graphics() As Graphics
            Get
                Return lGraphics
            End Get
            Set(value As Graphics)
                lGraphics = value
            End Set
        End Property

        ''' <summary>
        ''' Adds a new page to the collection.
        ''' </summary>
        '''<returns> Returns a PageInfo object that gets added to the Pages collection.
        ''' </returns>
        ''' <remarks>Call this method during document pagination.
        ''' </remarks>
        Public Function AddPage() As PageInfo
            ' The new page follows the pending page in both physical and UI numbering. Adding from
            ' a page that is not the last throws, because Dictionary.Add rejects an existing key.
            Dim pageNumber As Integer = lPendingPage.Number + 1
            Dim newPage As New PageInfo(Me, pageNumber, lPendingPage.NumberUI + 1)
            lPages.Add(pageNumber, newPage)
            lPendingPage = newPage
            Return newPage
        End Function

        ''' <summary>
        ''' Clears document pages.
        ''' </summary>
        Friend Sub ClearPages()
            lPages.Clear()
        End Sub

        ''' <summary>
        ''' resetPages discards all pages and restarts at physical page 1, shown in the UI as
        ''' FirstPageNumber.
        ''' </summary>
        Public Sub Initialize(graphics As Graphics, resetPages As Boolean)
            UpdatePageAndMarginBounds()
            lGraphics = graphics
            lCancel = False

            If resetPages Then
                ClearPages()
                Dim pageInfo As New PageInfo(Me, 1, lPrintDocument.FirstPageNumber)
                lPages.Add(1, pageInfo)
                lPendingPage = pageInfo
            End If

        End Sub

        Public Sub New(printDocument As PrintDocument)
            MyBase.New()
            lPrintDocument = printDocument
        End Sub

        ''' <summary>
        ''' Takes PageBounds and MarginBounds from the document's current page settings; call it
        ''' after changing the paper, orientation or margins.
        ''' </summary>
        Public Sub UpdatePageAndMarginBounds()
            With lPrintDocument.DefaultPageSettings
                ' The page is taken from the paper size, since Mono's Bounds leaves out the margins.
                lPageBounds = New Rectangle(0, 0, .PaperSize.Width, .PaperSize.Height)
                If .Landscape Then lPageBounds.Size = New Size(.PaperSize.Height, .PaperSize.Width)
                Dim m As Margins = .Margins
                lMarginBounds = New Rectangle(m.Left, m.Top, lPageBounds.Width - m.Left - m.Right, lPageBounds.Height - m.Top - m.Bottom)
            End With
        End Sub

        ''' <summary>
        ''' Advances the pending page to the next page.
        ''' </summary>
        Friend Sub NextPage()
            ' Throws KeyNotFoundException if the next page was never paginated.
            lPendingPage = lPages(PendingPage.Number + 1)
        End Sub

        ''' <summary>
        ''' Sets the pending page.
        ''' </summary>
        Friend Sub SetPendingPage(pageNumber As Integer)
            lPendingPage = lPages(pageNumber)
        End Sub

    End Class

End Namespace
