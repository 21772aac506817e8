''' <summary>
''' Shows the panel's entity editor and ends straight away. BeginTransaction shows the editor, moves
''' focus to the property editor's filter text box when that chain of objects exists, and then ends
''' as Successful. SuppressUndoMark returns True, and BeginTransaction itself edits no entities. The
''' class also implements ItEditorByDoubleClick alongside ItCommand.
''' </summary>
Public Class tModifyProperties
    Inherits tTransactor
    Implements ItCommand, ItEditorByDoubleClick

    Public WriteOnly Property MouseDoubleClickArgs() As MouseEventArgs Implements ItEditorByDoubleClick.MouseDoubleClickArgs
        Set(ByVal value As MouseEventArgs)

        End Set
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' 2011-08-31: IN ADDITIONAL SUPPORT OF DOUBLE-CLICK MOUSE MODIFY PROPERTIES.
        With Me.CadPanel
            .EntityEditor.Show()
            ' Each link in the chain is checked for Nothing. If any link is missing, the editor
            ' stays shown but focus does not move.
            If .EntityEditor IsNot Nothing AndAlso .EntityEditor.selectedEditor IsNot Nothing AndAlso .EntityEditor.selectedEditor.propertyEditor IsNot Nothing Then .EntityEditor.selectedEditor.propertyEditor.FocusOnFilterTextBox()
        End With

        ' The transaction ends within the same call. No suspend or callback is involved, so
        ' nothing is left pending.
        Me.EndTransaction(TransactorResultEnum.Successful, "Controls for modifying properties shown.")
    End Sub
    Public Overrides ReadOnly Property SuppressUndoMark() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        ' BASIC CONSTRUCTION.
        MyBase.New(cp, "ModifyProperties")
    End Sub

#Region "ItCommand"

    Public Shadows Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Private lCommands() As String = {"ModifyProperties", "mo"}
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Properties
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Modify properties"
        End Get
    End Property

#End Region

End Class
