''' <summary>
''' Opens the layer-override editor for layouts instead of entities. When preSelectedLayouts is
''' Nothing it edits the panel's current layout. A caller can set preSelectedLayouts before starting
''' to edit a chosen set, and EndTransaction clears the field so it applies to one run only. There
''' is no selection step: the editor opens as soon as the transaction begins. Enter or Escape in the
''' console, Escape in the editor, and any mouse button except the middle one end the command as
''' successful.
''' </summary>
Public Class tOverrideLayoutLayers

  Inherits tTransactorFree
  Implements ItCommand, ItEditor

  Private Shared lCommands As String() = {"OverrideLayoutLayers", "llor"}

  ''' <summary>
  ''' Friend, so other code in the assembly can set it before BeginTransaction; Nothing means the
  ''' current layout.
  ''' </summary>
  Friend preSelectedLayouts As Layout()

  Private editor As LayerOverrideControl
  Private lEnabled As Boolean = True

  Public Overrides ReadOnly Property SuppressGuidelines() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)

    If preSelectedLayouts Is Nothing Then
      ' The current layout is wrapped in a one-element array so the editor gets the same shape of
      ' input in both branches.
      Me.editor = New LayerOverrideControl(Me.CadPanel, {Me.CadPanel.CurrentLayout})
    Else
      Me.editor = New LayerOverrideControl(Me.CadPanel, preSelectedLayouts)
    End If
    Me.editor.Show(Me.CadPanel, Me)

  End Sub

  Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)
    Select Case e.Control
      Case ConsoleControlEnum.Enter  'when Enter is pressed
        'clean up
        EndTransaction(TransactorResultEnum.Successful, "")
      Case ConsoleControlEnum.Escape
        EndTransaction(TransactorResultEnum.Successful, "")
    End Select
  End Sub

  Protected Overrides Sub CadPanel_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    ' The middle button is let through; any other button ends the command.
    If e.Button <> Windows.Forms.MouseButtons.Middle Then EndTransaction(TransactorResultEnum.Successful, "")
  End Sub

  Public Function EditorProcessKeyDown(m As System.Windows.Forms.Message) As Boolean Implements ItEditor.EditorProcessKeyDown
    ' Reads the key code from WParam. Only Escape is consumed and returns True.
    Dim k As System.Windows.Forms.Keys = CType(CInt(CType(m.WParam, System.IntPtr)), System.Windows.Forms.Keys)
    If k = Windows.Forms.Keys.Escape Then
      EndTransaction(TransactorResultEnum.Successful, "")
      Return True
    End If
    Return False
  End Function

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    ' Hides the editor only if one exists and is showing. The preselection is cleared on every
    ' end, whatever the result.
    If Me.editor IsNot Nothing AndAlso editor.IsShowing Then Me.editor.Hide()
    Me.preSelectedLayouts = Nothing
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  ''' <summary>
  ''' Accepts an entity only when it is unlocked and its type implements IeLayerOverride.
  ''' </summary>
  Private Function FilterEntities(e As eEntity) As Boolean
    If e.IsLocked OrElse Not GetType(IeLayerOverride).IsAssignableFrom(e.GetType) Then Return False
    Return True
  End Function

  '*** constructor:
  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "OverrideLayoutLayers")
    Me.lStatusMessage = "Set layer overrides: "
  End Sub

#Region " ItCommand: "

  Public Event EnabledChanged(sender As Object, e As System.EventArgs) Implements ItCommand.EnabledChanged

  Public ReadOnly Property Category() As Integer Implements ItCommand.Category
    Get
      Return CadPanel.CommandCategoryEnum.Layer
    End Get
  End Property

  Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
    Get
      Return tOverrideLayoutLayers.lCommands
    End Get
  End Property

  Public Property Enabled() As Boolean Implements ItCommand.Enabled
    Get
      Return Me.lEnabled
    End Get
    Set(ByVal value As Boolean)
      Me.lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

  Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_Layer
    End Get
  End Property

  Public ReadOnly Property TipText() As String Implements ItCommand.TipText
    Get
      Return "Set layer overrides for the current layout."
    End Get
  End Property

#End Region

End Class
