Imports System.Drawing.Printing
Imports System.IO

Namespace Printing

    ''' <summary>
    ''' Header and footer texts of printed pages, each with a left, center and right part, drawn
    ''' in the gutter between the page edge (plus GutterMargins) and the margins. The tags [Page],
    ''' [Pages], [Date], [Time], [File] and [Path] are replaced on each page; [File] and [Path]
    ''' come from the document's RequestDocumentPath event.
    ''' </summary>
    Public Class HeaderFooter

        Private lFont As Font = FontManager.GetFont("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
        Private lGutterMargins As New Margins(50, 50, 40, 40)
        Private lTexts() As String = {"", "", "", "", "", ""}
        Private documentPath As String = ""
        Private printDate As Date

#Region " Properties "

        Public Property Font As Font
            Get
                Return lFont
            End Get
            Set(value As Font)
                lFont = value
            End Set
        End Property

        ''' <summary>
        ''' Distances (hundredths of an inch) from the page edges to the header and footer text.
        ''' </summary>
        Public ReadOnly Property GutterMargins As Margins
            Get
                Return lGutterMargins
            End Get
        End Property

        ''' <summary>
        ''' Index 0 to 2: header left, center, right; 3 to 5: footer left, center, right.
        ''' </summary>
        Public Property Text(ByVal index As Integer) As String
            Get
                Return lTexts(index)
            End Get
            Set(value As String)
                lTexts(index) = value
            End Set
        End Property

        Public Property HeaderLeft As String
            Get
                Return lTexts(0)
            End Get
            Set(value As String)
                lTexts(0) = value
            End Set
        End Property

        Public Property HeaderCenter As String
            Get
                Return lTexts(1)
            End Get
            Set(value As String)
                lTexts(1) = value
            End Set
        End Property

        Public Property HeaderRight As String
            Get
                Return lTexts(2)
            End Get
            Set(value As String)
                lTexts(2) = value
            End Set
        End Property

        Public Property FooterLeft As String
            Get
                Return lTexts(3)
            End Get
            Set(value As String)
                lTexts(3) = value
            End Set
        End Property

        Public Property FooterCenter As String
            Get
                Return lTexts(4)
            End Get
            Set(value As String)
                lTexts(4) = value
            End Set
        End Property

        Public Property FooterRight As String
            Get
                Return lTexts(5)
            End Get
            Set(value As String)
                lTexts(5) = value
            End Set
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Draws the six texts on the pending page of e.
        ''' </summary>
        Public Sub ApplyHeaderFooter(ByVal e As PrintPageEventArgs)
            Dim page As Rectangle = e.PageBounds
            Dim h As Single = lFont.GetHeight(e.Graphics)
            Dim left As Single = page.Left + lGutterMargins.Left
            Dim right As Single = page.Right - lGutterMargins.Right
            Dim rows() As Single = {page.Top + lGutterMargins.Top, page.Bottom - lGutterMargins.Bottom - h}
            Dim sf As New StringFormat
            For i As Integer = 0 To 5
                If lTexts(i) = "" Then Continue For
                sf.Alignment = CType(i Mod 3, StringAlignment)
                e.Graphics.DrawString(ReplaceTags(lTexts(i), e), lFont, Brushes.Black,
                                      New RectangleF(left, rows(i \ 3), right - left, h), sf)
            Next i
        End Sub

        ''' <summary>
        ''' Takes the date and the document path for the pages that follow.
        ''' </summary>
        Public Sub InitilizeFirstPage(ByVal e As PrintPageEventArgs)
            Dim args As New RequestDocumentPathArgs
            e.PrintDocument.RaiseRequestDocumentPath(args)
            documentPath = args.DocumentPath
            If documentPath Is Nothing Then documentPath = ""
            printDate = Date.Now
        End Sub

        Private Function ReplaceTags(ByVal s As String, ByVal e As PrintPageEventArgs) As String
            Return s.Replace("[Page]", e.PendingPage.NumberUI.ToString).
                Replace("[Pages]", e.PrintDocument.MaximumPageUI.ToString).
                Replace("[Date]", printDate.ToShortDateString).
                Replace("[Time]", printDate.ToShortTimeString).
                Replace("[File]", Path.GetFileName(documentPath)).
                Replace("[Path]", documentPath)
        End Function

        ''' <summary>
        ''' Copies the settings of source into dest.
        ''' </summary>
        Public Shared Sub Match(ByVal source As HeaderFooter, ByVal dest As HeaderFooter)
            dest.lFont = source.lFont
            dest.lGutterMargins = CType(source.lGutterMargins.Clone, Margins)
            dest.lTexts = CType(source.lTexts.Clone, String())
        End Sub

        ''' <summary>
        ''' Reads the section written by Write; the reader may stand anywhere before it.
        ''' </summary>
        Public Shared Sub Read(ByVal hf As HeaderFooter, ByVal rdr As IO1.Rdr)
            rdr.ReadUntilTag("<<Begin Header Footer")
            Dim line As String = rdr.ReadBlankLines
            Do Until line = ">>End Header Footer"
                Reflection.SetPropertyValue(hf, line)
                line = rdr.ReadBlankLines
            Loop
        End Sub

        Public Shared Sub Write(ByVal hf As HeaderFooter, ByVal sw As TextWriter)
            sw.WriteLine("<<Begin Header Footer")
            sw.WriteLine("Font = " & TextStyle.GetFontDescription(hf.lFont))
            For Each propertyName As String In {"GutterMargins.Left", "GutterMargins.Right", "GutterMargins.Top",
                    "GutterMargins.Bottom", "HeaderLeft", "HeaderCenter", "HeaderRight", "FooterLeft",
                    "FooterCenter", "FooterRight"}
                Reflection.WritePropertyValue(sw, hf, propertyName)
            Next
            sw.WriteLine(">>End Header Footer")
        End Sub

        Public Shared Operator =(ByVal hf0 As HeaderFooter, ByVal hf1 As HeaderFooter) As Boolean
            Return FontManager.FontsEqual(hf0.lFont, hf1.lFont) AndAlso hf0.lGutterMargins = hf1.lGutterMargins AndAlso
                hf0.lTexts.SequenceEqual(hf1.lTexts)
        End Operator

        Public Shared Operator <>(ByVal hf0 As HeaderFooter, ByVal hf1 As HeaderFooter) As Boolean
            Return Not hf0 = hf1
        End Operator

#End Region

    End Class

End Namespace
