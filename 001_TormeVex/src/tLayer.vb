''' <summary>
''' Command that only opens the panel's layer editor and ends successfully straight away. It makes
''' no drawing changes itself, so SuppressUndoMark returns True. It answers to "Layer" or "la" and
''' reports category 7. It raises EnabledChanged whenever Enabled is set, even to the same value.
''' All actual layer editing happens in the editor after this transaction has already ended.
''' </summary>
Public Class tLayer
  Inherits tTransactor
  Implements ItCommand

  Private lCommands() As String = {"Layer", "la"}
  Private lEnabled As Boolean = True
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

  Public Overrides ReadOnly Property SuppressUndoMark As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    Me.CadPanel.LayerEditor.Show()
    Me.EndTransaction(TransactorResultEnum.Successful, "Controls for modifying layers shown.")
  End Sub

  Sub New(cp As CadPanel)
    MyBase.New(cp, "Layer")
  End Sub

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 7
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
      RaiseEvent EnabledChanged(Me, New System.EventArgs)
    End Set
  End Property

  Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_Layer
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Edit layers"
    End Get
  End Property
End Class
