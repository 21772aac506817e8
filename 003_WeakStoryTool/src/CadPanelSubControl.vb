''' <summary>
''' Tracks the document of a CadPanel parent: each parent change unhooks the old document's Saving
''' event, and a CadPanel parent supplies a new document whose Saving event goes to an overridable
''' handler.
''' </summary>
Public Class CadPanelSubControl
    Inherits Windows.Forms.UserControl

    Private lDocument As DocumentForm
    Sub New()
    End Sub
    Public ReadOnly Property Document() As DocumentForm
        Get
            Return lDocument
        End Get
    End Property
    ''' <summary>
    ''' Empty here; subclasses override it to react when the hosted document saves.
    ''' </summary>
    Protected Overridable Sub Document_Saving(sender As Object, e As System.EventArgs)
    End Sub
    Protected Overrides Sub OnParentChanged(e As System.EventArgs)

        ' Document is set before the base call, so overrides that call MyBase first can already
        ' use it.
        If lDocument IsNot Nothing Then
            ' Unhooking first stops a reparented control from handling one Saving event twice.
            RemoveHandler lDocument.Saving, AddressOf Document_Saving
        End If
        If (Parent IsNot Nothing AndAlso GetType(CadPanel).IsAssignableFrom(Parent.GetType)) Then
            Dim p As CadPanel = Parent
            lDocument = p.Document
            AddHandler Document.Saving, AddressOf Document_Saving

        End If
        MyBase.OnParentChanged(e)
    End Sub

End Class
