''' <summary>
''' Passed to IReferenceWithRemoveEvents.NotifyRemoving. A handler vetoes the removal by setting
''' Cancel and tells why in Message. Clear readies the args for the next item.
''' </summary>
Public Class CancelRemoveEventArgs
    Inherits System.ComponentModel.CancelEventArgs

    Private lMessage As String

    Public Property Message As String
        Get
            Return lMessage
        End Get
        Set(ByVal value As String)
            lMessage = value
        End Set
    End Property

    Public Sub Clear()
        Cancel = False
        lMessage = ""
    End Sub
End Class
