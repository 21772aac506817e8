''' <summary>
''' Command that shows the panel's layout editor and ends its transaction in the same call, with no
''' prompt or selection. It reports True for SuppressUndoMark. It is listed under the Control
''' command category rather than Edit.
''' </summary>
Public Class tLayout
    Inherits tTransactor
    Implements ItCommand

#Region " ItTransactor interface "
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' The transaction is ended as successful straight after Show, so the command finishes as
        ' soon as the editor is displayed.
        CadPanel.LayoutEditor.Show()
        EndTransaction(TransactorResultEnum.Successful, "Controls for modifying layouts shown.")

    End Sub 'BeginTransaction

    Public Overrides ReadOnly Property SuppressUndoMark() As Boolean
        Get
            ' Always True for this command; nothing in BeginTransaction changes the drawing's
            ' entities.
            Return True
        End Get
    End Property 'SuppressUndoMark
#End Region

#Region " fields "
    Private lCommands() As String = New String() {"Layout", "lo"}
    ''' <summary>
    ''' Backing field for Enabled; commands start enabled.
    ''' </summary>
    Private lEnabled As Boolean = True
#End Region

#Region " methods "
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Layout")
    End Sub 'New
#End Region

#Region " ItCommand interface "
    ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property 'Category

    ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property 'Commands

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            ' Raises EnabledChanged on every assignment, even when the value does not change.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property 'Enabled

    ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Viewport
        End Get
    End Property 'Icon

    ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Edit layouts."
        End Get
    End Property 'TipText
#End Region

End Class
