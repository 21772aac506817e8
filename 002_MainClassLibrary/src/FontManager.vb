''' <summary>
''' Hands out shared Font instances, one per family, size, style, unit and GDI settings, so
''' renderers that ask for the same font many times get the same object back. Fonts from here are
''' shared and must not be disposed by the caller.
''' </summary>
Public NotInheritable Class FontManager

    ''' <summary>
    ''' Measures text in one font with the typographic format the text renderer draws with, so
    ''' trailing spaces keep their width. Char sizes are cached.
    ''' </summary>
    Public Class FontMetrics
        Private lFont As Font
        Friend Graphics As Graphics
        Private charSizes As New Dictionary(Of Char, SizeF)

        Public ReadOnly Property Font As Font
            Get
                Return lFont
            End Get
        End Property

        Public Sub New(ByVal f As Font, ByVal g As Graphics)
            lFont = f
            Graphics = g
        End Sub

        Public Function MeasureChar(ByVal c As Char) As SizeF
            Dim s As SizeF
            If Not charSizes.TryGetValue(c, s) Then
                s = MeasureString(CStr(c))
                charSizes(c) = s
            End If
            Return s
        End Function

        Public Function MeasureString(ByVal s As String) As SizeF
            Return Graphics.MeasureString(s, lFont, 0, stringFormat)
        End Function
    End Class

    Private Shared fonts As New Dictionary(Of String, Font)
    Private Shared metrics As New Dictionary(Of String, FontMetrics)
    Private Shared stringFormat As StringFormat = CreateStringFormat()

    Private Shared Function CreateStringFormat() As StringFormat
        Dim sf As StringFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat)
        sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
        Return sf
    End Function

    Private Shared Function GetKey(ByVal familyName As String, ByVal size As Single, ByVal style As FontStyle, _
            ByVal unit As GraphicsUnit, ByVal gdiCharSet As Byte, ByVal gdiVerticalFont As Boolean) As String
        Return familyName & "|" & size.ToString("R") & "|" & CInt(style).ToString & "|" & CInt(unit).ToString & _
                "|" & gdiCharSet.ToString & "|" & gdiVerticalFont.ToString
    End Function

    Public Shared Function FontsEqual(ByVal f0 As Font, ByVal f1 As Font) As Boolean
        If f0 Is f1 Then Return True
        If f0 Is Nothing OrElse f1 Is Nothing Then Return False
        Return f0.Name = f1.Name AndAlso f0.Size = f1.Size AndAlso f0.Style = f1.Style AndAlso f0.Unit = f1.Unit
    End Function

    Public Shared Function GetFont(ByVal font As Font, ByVal style As FontStyle) As Font
        Return GetFont(font.FontFamily, font.Size, style, font.Unit, font.GdiCharSet, font.GdiVerticalFont)
    End Function

    Public Shared Function GetFont(ByVal familyName As String, ByVal size As Single, ByVal style As FontStyle, _
            ByVal unit As GraphicsUnit, Optional ByVal gdiCharSet As Byte = 1, _
            Optional ByVal gdiVerticalFont As Boolean = False) As Font
        Dim key As String = GetKey(familyName, size, style, unit, gdiCharSet, gdiVerticalFont)
        Dim f As Font = Nothing
        If Not fonts.TryGetValue(key, f) Then
            f = New Font(familyName, size, style, unit, gdiCharSet, gdiVerticalFont)
            fonts(key) = f
        End If
        Return f
    End Function

    ''' <summary>
    ''' Takes the family itself, so families of a private font collection work too.
    ''' </summary>
    Public Shared Function GetFont(ByVal family As FontFamily, ByVal size As Single, ByVal style As FontStyle, _
            ByVal unit As GraphicsUnit, Optional ByVal gdiCharSet As Byte = 1, _
            Optional ByVal gdiVerticalFont As Boolean = False) As Font
        Dim key As String = GetKey(family.Name, size, style, unit, gdiCharSet, gdiVerticalFont)
        Dim f As Font = Nothing
        If Not fonts.TryGetValue(key, f) Then
            f = New Font(family, size, style, unit, gdiCharSet, gdiVerticalFont)
            fonts(key) = f
        End If
        Return f
    End Function

    ''' <summary>
    ''' Same as the overload without g, and also returns in fm the metrics of the font measured on
    ''' g. The metrics are shared per font and resolution.
    ''' </summary>
    Public Shared Function GetFont(ByVal family As FontFamily, ByVal size As Single, ByVal style As FontStyle, _
            ByVal unit As GraphicsUnit, ByVal g As Graphics, ByRef fm As FontMetrics, _
            Optional ByVal gdiCharSet As Byte = 1, Optional ByVal gdiVerticalFont As Boolean = False) As Font
        Dim f As Font = GetFont(family, size, style, unit, gdiCharSet, gdiVerticalFont)
        Dim key As String = GetKey(family.Name, size, style, unit, gdiCharSet, gdiVerticalFont) & "|" & g.DpiX.ToString
        If Not metrics.TryGetValue(key, fm) Then
            fm = New FontMetrics(f, g)
            metrics(key) = fm
        End If
        fm.Graphics = g
        Return f
    End Function

End Class
