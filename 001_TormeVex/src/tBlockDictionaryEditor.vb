''' <summary>
''' A console command, reached as BlockDictionaryEditor or bl, that shows the block dictionary
''' editor and ends at once with success; the editing happens in that editor, not in this
''' transactor.
''' </summary>
Public Class tBlockDictionaryEditor
    Inherits tTransactor
    Implements ItCommand

    ' block: BlockDictionaryEditor.

    Private lCommands As String() = {"BlockDictionaryEditor", "bl"}

#Region "Transactor Overrides"

    ''' <summary>
    ''' No undo mark is wanted, because showing the editor changes no drawing data.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        CadPanel.BlockDictionaryEditor.Show()
        EndTransaction(TransactorResultEnum.Successful, "Controls for editing block dictionary shown.")
    End Sub

#End Region

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "BlockDictionaryEditor")

    End Sub

#Region "Property Implementations"

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
    ''' <summary>
    ''' Category 2 is also what the extract command reports.
    ''' </summary>
    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return Me.lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(ByVal value As Boolean)
            ' EnabledChanged is raised on every assignment, even when the value is unchanged;
            ' block definition editing sets Enabled to False for its session.
            Me.lEnabled = value
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_DefBlock
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Edit block dictionary."
        End Get
    End Property

#End Region

End Class
