''' <summary>
''' Sorts draw order by entity class without any selection, either in every layout or only in the
''' current one. BeginTransaction immediately suspends and starts a keyword prompt. The prompt's
''' callback resumes, reads the ScopeEnum value and runs SetDrawOrderByClass on each affected entity
''' list, opening the list before the call and closing it after. The entity list is passed as both
''' the target and the set to order, so the whole list is sorted.
''' </summary>
Public Class tDrawOrderAllLayouts
    Inherits tTransactor
    Implements ItCommand

#Region " enumerators "
    ''' <summary>
    ''' Private scope values handed to the keyword prompt and read back from its ReturnValue; they
    ''' never leave this class.
    ''' </summary>
    Private Enum ScopeEnum
        All
        Current
    End Enum 'ScopeEnum
#End Region

#Region " fields "
    Private getDrawOrderType As tGetKeyWord
    Private lCommands() As String = New String() {"DrawOrderAllLayouts", "dra"}
    Private lEnabled As Boolean = True
#End Region

#Region " methods "
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' Suspended while the prompt runs; GetDrawOrderType_TransactionEnded resumes when the
        ' prompt finishes.
        Suspend()
        With getDrawOrderType
            .BeginTransaction(New TransactionArgs(Me, AddressOf GetDrawOrderType_TransactionEnded, Nothing))
        End With

    End Sub 'BeginTransaction

    Private Sub GetDrawOrderType_TransactionEnded(ByVal e As TransactionArgs)
        If e IsNot Nothing Then
            Me.Resume(False, False)
        End If

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                ' The prompt's own ReturnMessage is passed on after the "failed: " prefix.
                EndTransaction(TransactorResultEnum.Failed, "failed: " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                Dim dScope As ScopeEnum = CType(getDrawOrderType.ReturnValue, ScopeEnum)

                Select Case dScope
                    Case ScopeEnum.All
                        ' Each layout is opened, sorted and closed in turn, with one success
                        ' message after the loop. Three layouts give three Open/Close pairs.
                        For Each l As Layout In CadPanel.LayoutDictionary
                            l.EntityList.Open()
                            ' Because the same list is passed as both arguments, every entity in
                            ' the layout is sorted, not just a selection.
                            EntityList.SetDrawOrderByClass(l.EntityList, l.EntityList)
                            l.EntityList.Close()
                        Next l
                        EndTransaction(TransactorResultEnum.Successful, "draw-order set for all layouts.")
                    Case ScopeEnum.Current
                        CadPanel.CurrentEntityList.Open()
                        EntityList.SetDrawOrderByClass(CadPanel.CurrentEntityList, CadPanel.CurrentEntityList)
                        CadPanel.CurrentEntityList.Close()
                        EndTransaction(TransactorResultEnum.Successful, "draw-order set for current layout.")
                End Select
        End Select

    End Sub 'GetDrawOrderType_TransactionEnded

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "DrawOrderAllLayouts")

        lStatusMessage = "Set draw order, sorting according to entity type: "

        getDrawOrderType = New tGetKeyWord(cp)
        With getDrawOrderType
            ' Keywords and values pair by index: "All layouts" gives All, "Current layout" gives
            ' Current.
            .SetKeyWords(New String() {"All layouts", "Current layout"}, New Object() {ScopeEnum.All, ScopeEnum.Current})
        End With

    End Sub 'New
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
            Return "Set draw order, sorting according to entity type."
        End Get
    End Property 'TipText
#End Region

End Class
