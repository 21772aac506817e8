Imports MainClassLibrary

''' <summary>
''' Copies the selected entities into other layouts and leaves the originals where they are. The
''' LayoutEditor sets preSelectedLayouts before it starts the command; run from the console, the
''' command asks for one layout by name.
''' </summary>
Public Class tCopyToLayout
    Inherits tEditGeneric

    ''' <summary>
    ''' Used by one run only, then cleared.
    ''' </summary>
    Friend preSelectedLayouts() As Layout
    Private getLayout As tGetKeyWord
    Private lCommands() As String = {"CopyToLayout"}

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CopyToLayout", "Copy entities to layout: ")
        getLayout = New tGetKeyWord(cp)
        getLayout.ConsolePrompt = "Select layout: "
    End Sub

    Protected Overrides Sub OperateOnSelected()

        If preSelectedLayouts IsNot Nothing Then
            CopyToLayouts(preSelectedLayouts)
            Exit Sub
        End If

        Dim kws As New tGetKeyWord.KeyWordCollection
        For Each lo As Layout In CadPanel.LayoutDictionary
            kws.Add(New tGetKeyWord.KeyWordArgs(lo.Name, lo, Nothing))
        Next
        getLayout.SetKeyWords(kws)
        getLayout.BeginTransaction(New TransactionArgs(Me, AddressOf GetLayout_TransactionEnded, Nothing))

    End Sub

    Private Sub GetLayout_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)
        If e.Result = TransactorResultEnum.Successful Then
            CopyToLayouts(New Layout() {CType(getLayout.ReturnValue, Layout)})
        Else
            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If

    End Sub

    Private Sub CopyToLayouts(ByVal layouts() As Layout)

        preSelectedLayouts = Nothing
        For Each lo As Layout In layouts
            ' Each copy is created in the target layout's list, then all go in with one AddRange.
            Dim copies As New List(Of eEntity)
            For Each ent As eEntity In CadPanel.SelectedEntities
                copies.Add(eEntity.Clone(ent, lo.EntityList), False)
            Next
            lo.EntityList.Open()
            lo.EntityList.AddRange(copies)
            lo.EntityList.Close()
        Next
        EndTransaction(TransactorResultEnum.Successful, "(" & CadPanel.SelectedEntityCount.ToString & ") entities copied to (" & layouts.Length.ToString & ") layouts.")

    End Sub

    Public Overrides ReadOnly Property Category As Integer
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Copy
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Copy entities to other layouts."
        End Get
    End Property

End Class
