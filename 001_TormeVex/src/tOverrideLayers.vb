''' <summary>
''' Opens a layer-override editor for selected entities that can take overrides. FilterEntities
''' drops entities that are locked or do not implement IeLayerOverride from the selection. If none
''' are left, the selector runs with the same filter; otherwise the editor opens at once. Before the
''' editor is shown, the current entity list and each selected entity are opened, and EndTransaction
''' closes them again, so those calls must stay paired. Enter or Escape in the console, Escape in
''' the editor, and any mouse button except the middle one all end the command as successful.
''' </summary>
Public Class tOverrideLayers

  Inherits tTransactorFree
  Implements ItCommand, ItEditor

  ''' <summary>
  ''' One array shared by all instances.
  ''' </summary>
  Private Shared lCommands As String() = {"OverrideLayers", "lor"}

  Private editor As LayerOverrideControl
  ''' <summary>
  ''' True when the entities were picked inside this command, so they are deselected at the end.
  ''' </summary>
  Private hasPostSelected As Boolean
  Private lEnabled As Boolean = True

  Public Overrides ReadOnly Property SuppressGuidelines() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)

    ' Filtering first leaves only entities the editor can work on.
    Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)
    If Me.CadPanel.SelectedEntityCount = 0 Then
      hasPostSelected = True
      Me.Suspend()

      With Me.CadPanel.Selector
        .EntityFilter = AddressOf FilterEntities
        .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
      End With
    Else
      hasPostSelected = False
      ' With a usable preselection the selector is skipped. Passing Nothing tells
      ' Selector_TransactionEnded not to call Resume, because the command was never suspended.
      Selector_TransactionEnded(Nothing)
    End If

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

  ''' <summary>
  ''' Reads the key code from the message's WParam. Only Escape is consumed and returns True; other
  ''' keys return False.
  ''' </summary>
  Public Function EditorProcessKeyDown(m As System.Windows.Forms.Message) As Boolean Implements ItEditor.EditorProcessKeyDown
    Dim k As System.Windows.Forms.Keys = CType(CInt(CType(m.WParam, System.IntPtr)), System.Windows.Forms.Keys)
    If k = Windows.Forms.Keys.Escape Then
      EndTransaction(TransactorResultEnum.Successful, "")
      Return True
    End If
    Return False
  End Function

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    ' The closes run only when an editor has been created, which happens after the list and
    ' entities were opened.
    If editor IsNot Nothing Then
      If editor.IsShowing Then editor.Hide()
      For Each e As eEntity In Me.CadPanel.SelectedEntities
        e.Close("")
      Next
      Me.CadPanel.CurrentEntityList.Close()
    End If
    If hasPostSelected Then Me.CadPanel.DeselectEntities(True)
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
    MyBase.New(cp, "OverrideLayers")
    Me.lStatusMessage = "Set layer overrides: "
  End Sub

  Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
    ' Only a real selector end needs Resume; the direct call passes Nothing.
    If e IsNot Nothing Then Me.Resume(False, False)
    If Me.CadPanel.SelectedEntityCount = 0 Then
      EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
    Else
      ' The list and each entity are opened here and stay open while the editor is shown;
      ' EndTransaction closes them.
      Me.CadPanel.CurrentEntityList.Open()
      For Each eCur As eEntity In Me.CadPanel.SelectedEntities
        eCur.Open()
      Next
      editor = New LayerOverrideControl(Me.CadPanel, Me.CadPanel.SelectedEntities)
      editor.Show(Me.CadPanel, Me)
    End If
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
      Return tOverrideLayers.lCommands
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
      Return "Set layer overrides for selected entity(ies)."
    End Get
  End Property

#End Region

End Class
