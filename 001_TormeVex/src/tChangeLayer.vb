' Moves the selected, unlocked entities onto a layer that the user names, or picks by clicking an
' entity already on it. Starting the command keeps only unlocked entities in the selection. If
' none are left, the command suspends itself and runs the panel selector, then the keyword prompt
' in getLayer; each hands control back through a TransactionArgs callback. When a typed layer does
' not exist, the user may create it, and the entities go there. Every entity edit happens between
' Open and Close calls on the panel's current entity list and on the entity itself.
Imports MainClassLibrary
Imports System
Imports System.Windows.Forms

Public Class tChangeLayer
  Inherits tTransactor
  Implements ItCommand
  ''' <summary>
  ''' Keyword prompt reused on every run. The constructor sets it up to accept either a layer name
  ''' or one picked entity.
  ''' </summary>
  Private getLayer As tGetKeyWord

  Private lCommands() As String = {"ChangeLayer", "cla"}
  Private lEnabled As Boolean = True
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    ' Narrows the current selection with the unlocked filter, so only unlocked entities are
    ' counted below and later moved.
    Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf CadPanel.FilterEntityUnlocked, False)

    'If there are no selected entities, prompt for item selection.
    If Me.CadPanel.SelectedEntityCount <> 0 Then
      Me.InitGetLayer()
      Exit Sub
    End If

    ' Suspended while the selector runs; Selector_TransactionEnded resumes it and checks what was
    ' picked.
    Me.Suspend()
    Dim sel As tSelector = Me.CadPanel.Selector
    sel.EntityFilter = AddressOf CadPanel.FilterEntityUnlocked
    sel.BeginTransaction(New TransactionArgs(Me, AddressOf Me.Selector_TransactionEnded, Nothing))
  End Sub

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Private Sub InitGetLayer()
    Me.Suspend()
    getLayer.SetKeyWords(tGetKeyWord.GetLayerKeyWordArgs(Me.CadPanel))
    getLayer.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetLayer_TransactionEnded, Nothing))
  End Sub

  Private Sub GetLayer_TransactionEnded(ByVal a As TransactionArgs)
    Select Case a.Result
      Case TransactorResultEnum.Canceled
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
      Case TransactorResultEnum.Failed
        If a.ReturnMessage Like "entry not found: *" Then
          ' The layer name is whatever follows the prefix, e.g. "entry not found: Walls" gives
          ' "Walls".
          Dim layerName = a.ReturnMessage.Substring("entry not found: ".Length)
          Dim result As DialogResult = MessageBox.Show(Me.CadPanel, "The layer " & layerName & " is not defined. Would you like to create it now?", "Layer name not defined", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
          If result = DialogResult.Yes Then
            Dim nL = Me.CadPanel.LayerEditor.CreateNewLayer(layerName)
            ' The selection is copied first because DeselectEntities on the next line empties it
            ' when the layer is frozen or off. On this path the new layer also becomes the panel's
            ' current layer.
            Dim newEntsList As New List(Of eEntity)(Me.CadPanel.SelectedEntities)
            If nL.IsFrozen OrElse nL.IsOff Then Me.CadPanel.DeselectEntities(True)
            Me.CadPanel.CurrentLayer = nL
            Me.CadPanel.CurrentEntityList.Open()
            For Each g As eEntity In newEntsList
              g.Open()
              g.Layer = nL
              g.Close()
            Next
            Me.CadPanel.CurrentEntityList.Close()
            EndTransaction(TransactorResultEnum.Successful, "control for modifying layers shown.")
          Else
            EndTransaction(TransactorResultEnum.Failed, a.ReturnMessage)
          End If
        Else
          EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        End If
      Case TransactorResultEnum.Successful
        Dim nL As Layer
        ' ReturnValue is a Layer when a name was entered. It is a list of entities when one was
        ' picked (SelectSingle), and then the first entity's layer is used. Any other type ends
        ' the command as failed.
        Select Case getLayer.ReturnValue.GetType
          Case GetType(Layer)
            nL = CType(getLayer.ReturnValue, Layer)
          Case GetType(List(Of eEntity))
            nL = CType(getLayer.ReturnValue, List(Of eEntity))(0).Layer
          Case Else
            EndTransaction(TransactorResultEnum.Failed, "no layer selected.")
            Exit Sub
        End Select
        ' Same reassignment as the create-layer path above, but the current layer is left as it
        ' was.
        Dim newEntsList As New List(Of eEntity)(Me.CadPanel.SelectedEntities)
        If nL.IsFrozen OrElse nL.IsOff Then Me.CadPanel.DeselectEntities(True)
        Me.CadPanel.CurrentEntityList.Open()
        For Each g As eEntity In newEntsList
          g.Open()
          g.Layer = nL
          g.Close()
        Next g
        Me.CadPanel.CurrentEntityList.Close()
        EndTransaction(TransactorResultEnum.Successful, "successful")
      Case Else
    End Select
  End Sub

  Sub New(cp As CadPanel)
    MyBase.New(cp, "ChangeLayer")
    Me.lStatusMessage = "Change entity layer: "
    Me.getLayer = New tGetKeyWord(cp)
    Me.getLayer.ConsolePrompt = "Select layer or pick entity on layer: "
    Me.getLayer.ProcessSelection = True
    Me.getLayer.SelectSingle = True
  End Sub

  ''' <summary>
  ''' Resumes the suspended command, then either fails because the selector left nothing selected or
  ''' goes on to ask for the layer.
  ''' </summary>
  Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
    Dim selector As tSelector = CType(e.Transactor, tSelector)
    Me.Resume(False, False)

    'If nothing was selected, fail.
    If Me.CadPanel.SelectedEntityCount = 0 Then
      Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
    Else
      InitGetLayer()
    End If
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
      ' EnabledChanged is raised on every set, even when the value does not change.
      lEnabled = value
      RaiseEvent EnabledChanged(Me, New System.EventArgs)
    End Set
  End Property

  Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_ChangeLayer
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Change entity layer."
    End Get
  End Property
End Class
