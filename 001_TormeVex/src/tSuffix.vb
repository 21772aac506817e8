' Appends user-entered text to the end of the Text of each selected text entity. When the dialog
' returns OK, the current entity list is opened, then each entity is opened, changed and closed,
' and finally the list is closed. Any other dialog result ends the transaction as Canceled without
' changes.
Imports MainClassLibrary

Public Class tSuffix
    Inherits tEditGeneric

    Private Shared lCommands As String() = {"Suffix", "suf"}
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_Suffix
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Adds suffix to selected annotations."
        End Get
    End Property
    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            Return New EntityFilter(AddressOf CadPanel.FilterIeText)
        End Get
    End Property
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Suffix", "Add suffix to annotations: ")
    End Sub
    Protected Overrides Sub OperateOnSelected()
        Using getStr As New InputBoxMultiline
            If getStr.ShowDialog(CadPanel, "Enter suffix: ", "", "Suffix") = Windows.Forms.DialogResult.OK Then
                Dim ienttxt As IeText
                CadPanel.CurrentEntityList.Open()
                ' The For Each casts every selected entity to IeText; the FilterIeText selection
                ' filter is what limits the selection to such entities.
                For Each ienttxt In CadPanel.SelectedEntities
                    ienttxt.Open()
                    ienttxt.Text &= getStr.Response
                    ienttxt.Close()
                Next
                CadPanel.CurrentEntityList.Close()
                EndTransaction(TransactorResultEnum.Successful, "")
            Else
                EndTransaction(TransactorResultEnum.Canceled, "")
            End If
        End Using
    End Sub
End Class
