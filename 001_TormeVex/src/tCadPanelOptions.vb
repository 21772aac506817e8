''' <summary>
''' Opens the CAD panel's options editor as a command. Its transaction shows the editor, focuses the
''' property filter box and ends at once, and setting Enabled notifies listeners through
''' EnabledChanged.
''' </summary>
Public Class tCadPanelOptions

    Inherits tTransactor
    Implements ItCommand


    ''' <summary>
    ''' Returning True suppresses the undo mark, since showing a window changes nothing that undo
    ''' could reverse.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        Me.CadPanel.CadPanelOptionsEditor.Show()
        Me.CadPanel.CadPanelOptionsEditor.propertyEditor.FocusOnFilterTextBox()
        ' The transaction ends successfully right after the editor appears, so none stays open
        ' while options are edited.
        Me.EndTransaction(TransactorResultEnum.Successful, "Control for modifying options shown.")

    End Sub

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "CadPanelOptions")

    End Sub

    ''' <summary>
    ''' Any of these three names invokes the command.
    ''' </summary>
    Private lCommands() As String = {"CadPanelOptions", "op", "pr"}

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 3
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property


    Private lEnabled As Boolean = True
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            ' The event fires on every assignment, even when the value is unchanged.
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon16_Sprocket
        End Get
    End Property


    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Options"
        End Get
    End Property

End Class
