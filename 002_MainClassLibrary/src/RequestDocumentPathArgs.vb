''' <summary>
''' Event arguments holding one settable document path, which stays Nothing until something assigns
''' it.
''' </summary>
Public Class RequestDocumentPathArgs
    Inherits EventArgs

    Public Sub New()

    End Sub

    Private lDocumentPath As String
    Public Property DocumentPath As String
        Get
            Return lDocumentPath
        End Get
        Set(value As String)
            lDocumentPath = value
        End Set
    End Property

End Class
