' Assigns a generated sequence of texts to the selected text entities in a chosen spatial order.
' OperateOnSelected opens a dialog sized to the selection count and keeps the strings it returns
' in ss. It then suspends and runs a keyword prompt for the sort direction. When that prompt
' succeeds, SortMode_TransactionEnded sorts the selection and writes one string to each entity in
' order, then clears ss. A canceled dialog, or a prompt that is canceled or fails, ends the
' command with the same result.
Imports MainClassLibrary
Imports MainClassLibrary.TypeInterfacer

''' <summary>Represents an enumerate-annotation transactor.</summary>
Public Class tEnum
    Inherits tEditGeneric

    Private tSortMode As tGetKeyWord
    Dim ss As String()   'enumerated strings

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Enum", "Enumerate selected annotations and assign text: ")
        tSortMode = New tGetKeyWord(cp)

        With tSortMode
            .ConsolePrompt = "Select how text entities are sorted: "
            .SetKeyWords({"Vertically", "Horizontally"}, {AnnotationComparer.SortModeEnum.Vertical, AnnotationComparer.SortModeEnum.Horizontal})
        End With

    End Sub

    Protected Overrides Sub OperateOnSelected()

        ' The dialog is given the selection count so it yields one text per entity; Using disposes
        ' it once the texts have been copied out.
        Using d As New TextEnumeratorDialog()
            d.TextEnumeratorControl1.Count = CadPanel.SelectedEntityCount

            If d.ShowDialog(CadPanel) = DialogResult.OK Then
                ' Kept in a field because the texts are applied later, in the sort callback, after
                ' the dialog is gone.
                ss = d.TextEnumeratorControl1.GetEnumeratedTexts()
                Suspend()
                tSortMode.BeginTransaction(New TransactionArgs(Me, AddressOf SortMode_TransactionEnded, Nothing))
            Else
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            End If
        End Using

    End Sub

    ''' <summary>
    ''' After sorting, the entity at position i receives ss(i); for example, with vertical sorting
    ''' and texts A, B, C, the first entity in that order gets A and the third gets C.
    ''' </summary>
    Private Sub SortMode_TransactionEnded(e As TransactionArgs)
        [Resume](False, False)

        Select Case e.Result
            Case TransactorResultEnum.Successful
                CadPanel.SortSelected(New AnnotationComparer(CType(tSortMode.ReturnValue, AnnotationComparer.SortModeEnum)))
                CadPanel.CurrentEntityList.Open()
                Dim It As Integer

                For Each ent As eEntity In CadPanel.SelectedEntities
                    ' Open and Close come through IeAnnotation and Text through IeText, so each
                    ' selected entity must implement both.
                    Dim a As IeAnnotation = DirectCast(ent, IeAnnotation)
                    a.Open()
                    DirectCast(a, IeText).Text = ss(It)
                    a.Close("")
                    It += 1
                Next

                CadPanel.CurrentEntityList.Close()
                ' Released once applied; the next run fills it again from the dialog.
                ss = Nothing
                EndTransaction(TransactorResultEnum.Successful, "")

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "")

        End Select

    End Sub

#Region "Type Specific"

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

    Private Shared lCommands As String() = {"Enum"}

    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_Enum
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Enumerate selected annotations and assign text."
        End Get
    End Property

    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            ' Only entities that CadPanel.FilterIeText accepts can be chosen for this command.
            Return New EntityFilter(AddressOf CadPanel.FilterIeText)
        End Get
    End Property

#End Region   'Type Specific

End Class
