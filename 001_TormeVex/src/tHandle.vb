''' <summary>
''' Copies the handles of the selected unlocked entities to the clipboard, one per line, and reports
''' how many were copied. Picking entities is left to the tEditGeneric base, which uses
''' SelectionFilter. OperateOnSelected builds the text and ends the transaction.
''' </summary>
Public Class tHandle
    Inherits tEditGeneric

#Region " fields "
    Private lCommands() As String = New String() {"Handle", "hnd"}
    Private lEnabled As Boolean = True
#End Region

#Region " tEditGeneric members "
    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            ' Locked entities cannot be picked for this command.
            Return AddressOf CadPanel.FilterEntityUnlocked
        End Get
    End Property 'SelectionFilter
#End Region

#Region " methods "
    Protected Overrides Sub OperateOnSelected()
        Dim nSelected As Integer = CadPanel.SelectedEntityCount
        ' Guards against an empty selection before anything is written to the clipboard.
        If nSelected = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "nothing selected.")
            Return
        End If

        Dim str As String = ""
        For Each en As eEntity In CadPanel.SelectedEntities
            ' Each handle is followed by a line feed. For two entities this builds "h1", LF, "h2",
            ' LF before the trim below.
            str = str & en.Handle.ToString & vbLf
        Next en

        ' Removes the trailing line feed, so the clipboard text ends with the last handle.
        str = str.TrimEnd(New Char() {vbLf})
        My.Computer.Clipboard.SetText(str)

        ' Example: with one entity selected the message reads "(1) entity handle copied to the
        ' clipboard."
        Dim result As String = "(" & nSelected.ToString & ")"
        If nSelected = 1 Then
            result = result & " entity handle"
        Else
            result = result & " enitites' handles"
        End If

        result = result & " copied to the clipboard."

        EndTransaction(TransactorResultEnum.Successful, result)

    End Sub 'OperateOnSelected

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Handle", "Copy handles of selected entities to clipboard: ")
    End Sub 'New
#End Region

#Region " ItCommand interface "
    Public Overrides ReadOnly Property Category() As Integer
        Get
            Return CadPanel.CommandCategoryEnum.Edit
        End Get
    End Property 'Category

    Public Overrides ReadOnly Property Commands() As String()
        Get
            Return lCommands
        End Get
    End Property 'Commands

    Public Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_ClipHandle
        End Get
    End Property 'Icon

    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Copy selected entities' handles to the clipboard."
        End Get
    End Property 'TipText
#End Region

End Class
