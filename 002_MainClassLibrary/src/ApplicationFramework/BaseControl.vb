Namespace ApplicationFramework

    ''' <summary>
    ''' A page of a document window. It keeps the DocumentForm it was placed on, also after it is
    ''' taken off again, and passes the document's Saving event to Document_Saving so a pending
    ''' edit can be committed before the file is written.
    ''' </summary>
    Public Class BaseControl
        Inherits UserControl

        Private lDocument As DocumentForm

        Public Sub New()
        End Sub

        Public ReadOnly Property Document() As DocumentForm
            Get
                Return lDocument
            End Get
        End Property

        Protected Overridable Sub Document_Saving(ByVal sender As Object, ByVal e As EventArgs)
        End Sub

        ''' <summary>
        ''' Document is set before the base call, so overrides that call MyBase first can use it.
        ''' </summary>
        Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
            Dim d As DocumentForm = TryCast(Me.FindForm(), DocumentForm)
            If d IsNot Nothing AndAlso d IsNot lDocument Then
                If lDocument IsNot Nothing Then RemoveHandler lDocument.Saving, AddressOf Document_Saving
                lDocument = d
                AddHandler lDocument.Saving, AddressOf Document_Saving
            End If
            MyBase.OnParentChanged(e)
        End Sub

    End Class

End Namespace
