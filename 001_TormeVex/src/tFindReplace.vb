' Shows the panel's find/replace editor and finishes at once. If entities are already selected,
' the editor's scope is set to the selection. The command then ends as successful and finally puts
' focus in the find box.
Imports MainClassLibrary.TypeInterfacer

''' <summary>Represents a find-replace transactor.</summary>
Public Class tFindReplace
    Inherits tTransactor
    Implements ItCommand

    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            ' Returns True; the command itself edits no entity.
            Return True
        End Get
    End Property

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        CadPanel.FindReplaceEditor.Show()

        ' With entities already selected, the selected-scope option is checked; otherwise the
        ' editor's scope is left as it was.
        If CadPanel.SelectedEntityCount > 0 Then CadPanel.FindReplaceEditor.rbSelected.Checked = True

        EndTransaction(TransactorResultEnum.Successful, "Find/replace control shown.")
        ' Runs after EndTransaction, so the find box gets focus once the command has finished.
        CadPanel.FindReplaceEditor.FindReplaceControl1.FocusFindWhat()
    End Sub

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "FindReplace")
    End Sub

#Region "ItCommand"

    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get

        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs())
        End Set
    End Property

    ''' <summary>
    ''' Besides the name, the Control+f and Control+h key chords are listed as triggers.
    ''' </summary>
    Private lCommands As String() = {"FindReplace", "Control+f", "Control+h"}
    Private lEnabled As Boolean = True

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon16_Binoculars
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Find/replace text."
        End Get
    End Property

#End Region   'ItCommand

End Class
