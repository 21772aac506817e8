''' <summary>
''' Lets the user reorder the selected entities in the current layout's entity list: send them to
''' the back, bring them to the front, or sort them by entity class. If nothing is selected,
''' BeginTransaction suspends this transactor and runs the panel's Selector, limited to unlocked
''' entities. Otherwise it calls Selector_TransactionEnded directly with Nothing. That handler
''' checks the selection, sets hasPostSelected, suspends again and starts the keyword prompt. The
''' prompt's callback resumes and applies the chosen reorder. EndTransaction clears the selection
''' when the flag is set and resets it for the next run.
''' </summary>
Public Class tDrawOrder
    Inherits tTransactor
    Implements ItCommand

#Region " fields "
    ''' <summary>
    ''' Built once in the constructor and reused on every run; its ReturnValue carries the
    ''' DrawOrderTypeEnum value paired with the keyword the user chose.
    ''' </summary>
    Private getDrawOrderType As tGetKeyWord

    Private hasPostSelected As Boolean    'records whether CadPanel.PostSelected was called; defaults to False

    Private lCommands() As String = New String() {"DrawOrder", "dr"}
    Private lEnabled As Boolean = True
#End Region

#Region " methods "
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' With nothing preselected, Selector_TransactionEnded becomes the Selector's continuation.
        ' Otherwise it is called at once with Nothing, which tells it there is no suspension to
        ' undo.
        If CadPanel.SelectedEntityCount = 0 Then
            Suspend()
            With CadPanel.Selector
                .EntityFilter = AddressOf CadPanel.FilterEntityUnlocked
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            Selector_TransactionEnded(Nothing)
        End If

    End Sub 'BeginTransaction

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' Deselection only happens once the command has reached the keyword step. The flag is
        ' cleared before the base call so a reused instance starts from False.
        If hasPostSelected Then
            CadPanel.DeselectEntities(False)
        End If
        hasPostSelected = False
        MyBase.EndTransaction(result, returnMessage)

    End Sub 'EndTransaction

    Private Sub GetDrawOrderType_TransactionEnded(ByVal e As TransactionArgs)
        If e IsNot Nothing Then
            ' Pairs with the Suspend in Selector_TransactionEnded before the keyword prompt
            ' starts.
            Me.Resume(False, False)
        End If

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                Return
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
                Return
            Case TransactorResultEnum.Successful
                Dim dType As EntityList.DrawOrderTypeEnum = CType(getDrawOrderType.ReturnValue, EntityList.DrawOrderTypeEnum)

                ' Open and Close bracket the reorder of the current list, so every exit from this
                ' branch passes through Close before EndTransaction.
                CadPanel.CurrentEntityList.Open()

                ' Example: typing "Front" yields DrawOrderTypeEnum.Front through the SetKeyWords
                ' pairing, so BringToFront moves the selected entities within CurrentEntityList.
                Select Case dType
                    Case EntityList.DrawOrderTypeEnum.Back
                        EntityList.SendToBack(CadPanel.CurrentEntityList, CadPanel.SelectedEntities)
                    Case EntityList.DrawOrderTypeEnum.Front
                        EntityList.BringToFront(CadPanel.CurrentEntityList, CadPanel.SelectedEntities)
                    Case EntityList.DrawOrderTypeEnum.ByEntityType
                        EntityList.SetDrawOrderByClass(CadPanel.CurrentEntityList, CadPanel.SelectedEntities)
                End Select

                CadPanel.CurrentEntityList.Close()
                EndTransaction(TransactorResultEnum.Successful, "")
        End Select

    End Sub 'GetDrawOrderType_TransactionEnded

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "DrawOrder")

        lStatusMessage = "Set draw order: "

        getDrawOrderType = New tGetKeyWord(cp)
        With getDrawOrderType
            ' Keywords and values pair by index: "Back" gives Back, "Front" gives Front, "Sort"
            ' gives ByEntityType.
            .SetKeyWords(New String() {"Back", "Front", "Sort"}, New Object() {EntityList.DrawOrderTypeEnum.Back, _
                                                                               EntityList.DrawOrderTypeEnum.Front, _
                                                                               EntityList.DrawOrderTypeEnum.ByEntityType})
        End With

    End Sub 'New

    ''' <summary>
    ''' Overridable continuation after selection. A non-Nothing e means it was reached through the
    ''' Selector, which left this transactor suspended.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        If e IsNot Nothing Then
            Me.Resume(False, False)
        End If

        ' The user may finish the Selector without picking anything, so the command fails here
        ' before prompting.
        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
            Return
        End If

        ' Set before the prompt starts, so EndTransaction deselects whether the prompt then
        ' cancels, fails or succeeds.
        hasPostSelected = True

        Suspend()
        With getDrawOrderType
            .BeginTransaction(New TransactionArgs(Me, AddressOf GetDrawOrderType_TransactionEnded, Nothing))
        End With

    End Sub 'Selector_TransactionEnded
#End Region

#Region " ItCommand interface "
    ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Edit
        End Get
    End Property 'Category

    ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property 'Commands

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    ''' <summary>
    ''' The setter raises EnabledChanged on every assignment, even when the value does not change.
    ''' </summary>
    Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property 'Enabled

    ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_DrawOrder
        End Get
    End Property 'Icon

    ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Set draw order."
        End Get
    End Property 'TipText
#End Region

End Class
