' Holds the brush, font and text for drawing a print title; the constructor sets all three, and
' each property can replace one afterwards.
Namespace Printing
Public Class PrintTitleArgs


    Private lBrush As System.Drawing.Brush
    Private lFont As System.Drawing.Font
    Private lText As String

    Public Property Brush() As System.Drawing.Brush
        Get
            Return lBrush
        End Get
        Set(ByVal value As System.Drawing.Brush)
            lBrush = value
        End Set
    End Property

    Public Property Font() As System.Drawing.Font
        Get
            Return lFont
        End Get
        Set(ByVal value As System.Drawing.Font)
            lFont = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return lText
        End Get
        Set(ByVal value As String)
            lText = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the references as passed, with no check for Nothing; this class never disposes the
    ''' brush or font, so whoever created them must.
    ''' </summary>
    Public Sub New(ByVal b As System.Drawing.Brush, ByVal f As System.Drawing.Font, ByVal text As String)
        lBrush = b
        lFont = f
        lText = text
    End Sub


End Class
End Namespace
