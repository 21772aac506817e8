' Opens the panel's text style editor and finishes at once as Successful; it creates or changes no
' entities itself. SuppressUndoMark returns True for this command. Setting Enabled raises
' EnabledChanged on every set, even when the value stays the same.
Imports MainClassLibrary

Public Class tTextStyle
    Inherits tTransactor
    Implements ItCommand

    Private lCommands As String()
    Private lEnabled As Boolean

    ''' <summary>
    ''' Raised when lEnabled property is changed
    ''' </summary>
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' The editor is shown between the base BeginTransaction and EndTransaction, so the whole
        ' transaction completes within this one call.
        CadPanel.TextStyleEditor.Show()
        EndTransaction(TransactorResultEnum.Successful, "Controls for modifying text styles shown.")
    End Sub
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "TextStyle")
        lCommands = {"TextStyle", "ts"}
        lEnabled = True
    End Sub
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
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_TextStyle
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Edit text styles."
        End Get
    End Property
End Class
