' Opens the entity browser form as a modal dialog over the CAD panel, then ends the command as
' successful however the dialog was closed. The ItCommand members report the command name,
' category, icon and tip text, and keep an enabled flag whose setter raises EnabledChanged.
Option Explicit On

Imports TormeVex.eEntity

Public Class tBrowseEntities
    Inherits tTransactor
    Implements ItCommand

    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        Dim str As String = ""

        MyBase.BeginTransaction(e)

        ' The Using block disposes the form after ShowDialog returns. Passing cadpanel as owner
        ' keeps the dialog modal over the drawing.
        Using frm As New EntityBrowserForm()
            frm.ShowDialog(cadpanel)
        End Using
        ' The result is Successful even when the dialog is dismissed without any action, and the
        ' message is the empty str.
        EndTransaction(TransactorResultEnum.Successful, str)

    End Sub

#Region "Constructors"
    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "BrowseEntities")

    End Sub
#End Region

#Region "ICadCommand Implementation"

    Private lCommands() As String = {"BrowseEntities"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged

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

    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            ' The event fires on every set, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Zoom
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Browse multiple entities in a list or a block in a tabular format."
        End Get
    End Property

#End Region

End Class
