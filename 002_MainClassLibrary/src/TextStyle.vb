' Keeps a font description, colours and a background brush together for drawing text, rebuilding a
' pixel-unit Font whenever the name, size or style changes and raising FontChanged after each
' rebuild. Sizes are held in pixels: the constructor and the Font setter that take a Font convert
' its point size at 96 per 72, while the string constructors take pixels directly. Match copies
' one style into another with cloned drawing objects, and Clone builds on it. GetFontDescription
' and GetFontFromString write and read the same three-part text form.
Imports System.Drawing
Public Class TextStyle
    Implements IDisposable

    ''' <summary>
    ''' Owned by this instance and disposed in Dispose; BackColor edits its Color in place, so
    ''' callers holding BackBrush see the change.
    ''' </summary>
    Private lBackBrush As New SolidBrush(Color.Transparent)
    Private lFont As Font
    Private lFontName As String
    Private lFontSize As Single
    Private lFontStyle As FontStyle
    Private lForeColor As Color = Color.Black

    Public Event FontChanged As EventHandler

    Public ReadOnly Property BackBrush As SolidBrush
        Get
            Return lBackBrush
        End Get
    End Property

    Public Property BackColor As Color
        Get
            Return lBackBrush.Color
        End Get
        Set(ByVal value As Color)
            lBackBrush.Color = value
        End Set
    End Property

    Public Property FontName As String
        Get
            Return lFontName
        End Get
        Set(ByVal value As String)
            lFontName = value
            UpdateFont()
        End Set
    End Property

    Public Property FontSize As Single
        Get
            Return lFontSize
        End Get
        Set(ByVal value As Single)
            lFontSize = value
            UpdateFont()
        End Set
    End Property

    Public Property FontStyle As FontStyle
        Get
            Return lFontStyle
        End Get
        Set(ByVal value As FontStyle)
            lFontStyle = value
            UpdateFont()
        End Set
    End Property

    Public Property Font As Font
        Get
            Return lFont
        End Get
        Set(ByVal value As Font)
            lFontName = value.Name
            ' Converts points to pixels at 96 pixels per inch: a 12-point font gives 12 * 96 / 72
            ' = 16 pixels.
            lFontSize = value.SizeInPoints * 96 / 72
            lFontStyle = value.Style
            UpdateFont()
        End Set
    End Property

    Public Property ForeColor As Color
        Get
            Return lForeColor
        End Get
        Set(ByVal value As Color)
            lForeColor = value
        End Set
    End Property

    Public Function Clone() As TextStyle
        Dim ts As New TextStyle
        Match(Me, ts)
        Return ts
    End Function

    Public Shared Function GetFontFromString(ByVal s As String) As Font
        ' Expects exactly the order GetFontDescription writes, reading parts 0, 1 and 2 and the
        ' text after the first '=' of each: "Name = Arial; SizeInPoints = 9.0; Style = Bold" gives
        ' Arial, 9 and Bold. A missing part or '=' makes the indexing throw.
        Dim parts = s.Split(";".ToCharArray)
        Dim i As Integer = 0
        Dim fontName = parts(i).Split("=".ToCharArray())(1).Trim
        i += 1
        Dim fontSizeInPoints = CSng(parts(i).Split("=".ToCharArray())(1).Trim)
        i += 1
        ' Enum.Parse accepts the comma list that a combined style writes, such as "Bold, Italic",
        ' which the ';' split leaves intact.
        Dim fontStyle As FontStyle = CInt(System.Enum.Parse(GetType(FontStyle), parts(i).Split("=".ToCharArray())(1).Trim))
        Return FontManager.GetFont(fontName, fontSizeInPoints, fontStyle, GraphicsUnit.Point, 1, False)
    End Function

    Public Shared Function GetFontDescription(ByVal f As Font) As String
        Dim s As String = ""
        s &= "Name = " & f.Name & "; "
        s &= "SizeInPoints = " & f.SizeInPoints.ToString("0.0#") & "; "
        s &= "Style = " & f.Style.ToString
        Return s
    End Function

    Public Shared Sub Match(ByVal source As TextStyle, ByVal dest As TextStyle)
        Dim oldBrush As SolidBrush = dest.lBackBrush
        ' Clones brush and font so disposing either style leaves the other usable; dest's old
        ' brush is disposed only after its replacement is in place.
        dest.lBackBrush = DirectCast(source.lBackBrush.Clone, SolidBrush)
        dest.lFont = DirectCast(source.lFont.Clone, Font)
        If oldBrush IsNot Nothing Then oldBrush.Dispose()
        dest.lFontName = source.lFontName
        dest.lFontSize = source.lFontSize
        dest.lFontStyle = source.lFontStyle
        dest.lForeColor = source.lForeColor
        ' Fields are assigned directly rather than through the setters, so dest raises FontChanged
        ' once here instead of once per property.
        dest.OnFontChanged(New EventArgs)
    End Sub

    Public Sub New()
        lFontName = "Courier New"
        ' 10 here is pixels, since UpdateFont builds the Font with GraphicsUnit.Pixel.
        lFontSize = 10
        lFontStyle = Drawing.FontStyle.Regular
        UpdateFont()
    End Sub

    Public Sub New(ByVal font As Font)
        lFontName = font.Name
        lFontSize = font.SizeInPoints * 96 / 72
        lFontStyle = font.Style
        UpdateFont()
    End Sub

    Public Sub New(ByVal fontName As String)
        lFontName = fontName
        lFontSize = 12
        lFontStyle = Drawing.FontStyle.Regular
        UpdateFont()
    End Sub

    Public Sub New(ByVal fontName As String, ByVal fontSizeInPixels As Single)
        lFontName = fontName
        lFontSize = fontSizeInPixels
        lFontStyle = Drawing.FontStyle.Regular
        UpdateFont()
    End Sub

    Public Sub New(ByVal fontName As String, ByVal fontSizeInPixels As Single, ByVal fontStyle As FontStyle)
        lFontName = fontName
        lFontSize = fontSizeInPixels
        lFontStyle = fontStyle
        UpdateFont()
    End Sub

    Private Sub OnFontChanged(ByVal e As EventArgs)
        RaiseEvent FontChanged(Me, e)
    End Sub

    Private Sub UpdateFont()
        ' Pixel units, so lFontSize holds pixels, not points. The replaced Font is not disposed:
        ' a TextRenderer keeps using the old instance when the new one is equal to it.
        lFont = New Font(lFontName, lFontSize, lFontStyle, GraphicsUnit.Pixel)
        ' Reads the name back from the created Font, so FontName reports what the Font holds,
        ' which can differ from the name requested.
        lFontName = lFont.Name
        OnFontChanged(New EventArgs)
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                lBackBrush.Dispose()
                If lFont IsNot Nothing Then lFont.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
