' Base for edit commands that repeat: after each batch of entities is processed, the selector is
' started again until the user ends with an empty pick. BeginTransaction checks CheckIfAllowed and
' applies SelectionFilter to any preselection. Preselected entities are copied, deselected and
' passed to OperateOn at once, and then SetSelector starts the loop. Each selector end reaches
' Selector_TransactionEnded, which passes the preview set and its context to OperateOn and
' restarts the selector. oneEdited decides whether the final empty pick ends as successful or
' canceled.
Imports System.Drawing
Public MustInherit Class tEditGenericRecursive
  Inherits tTransactor
  Implements ItCommand

  ''' <summary>
  ''' Set once entities have come from the selector, so EndTransaction clears the selection.
  ''' </summary>
  Private hasPostSelected As Boolean
  ''' <summary>
  ''' True after any call to OperateOn in this run; makes the closing empty pick count as Successful
  ''' rather than Canceled.
  ''' </summary>
  Private oneEdited As Boolean

  Private lEnabled As Boolean = True

  ''' <summary>
  ''' Receives one batch, with sc as Nothing for the preselected batch. Text left in retMsg is added
  ''' to the selector's status when the next pick starts.
  ''' </summary>
  Protected MustOverride Sub OperateOn(ents As MainClassLibrary.ReadOnlyList(Of eEntity), sc As SelectionContext, ByRef retMsg As String)

  Public Overridable ReadOnly Property SelectionFilter As EntityFilter
    Get
      Return Nothing
    End Get
  End Property

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)

    Dim cnt As Integer
    Dim msg As String = ""

    If Not CheckIfAllowed(msg) Then
      EndTransaction(TransactorResultEnum.Failed, "failed; " & msg)
      Return
    End If

    cnt = Me.CadPanel.SelectedEntityCount
    If Me.SelectionFilter IsNot Nothing Then
      Me.CadPanel.DeselectByFilterCurrentSelection(Me.SelectionFilter, False)
    End If

    ' Nothing left to edit: the "filtered out" note, if any, is shown when the selector starts.
    If Me.CadPanel.SelectedEntityCount = 0 Then ' no preselected entities
      If cnt <> Me.CadPanel.SelectedEntityCount Then
        msg = "Some entities were filtered out."
      End If
      SetSelector(msg)
    Else
      If cnt <> Me.CadPanel.SelectedEntityCount Then
        msg = "Some entities were filtered out."
      End If
      ' The selection is copied before it is cleared, so OperateOn still gets the entities after
      ' they are deselected.
      Dim l As New MainClassLibrary.List(Of eEntity)(Me.CadPanel.SelectedEntities)
      Me.CadPanel.DeselectEntities(True)
      Me.oneEdited = True
      OperateOn(l.ReadOnlyList, Nothing, msg)
      SetSelector(msg)
    End If

  End Sub

  Protected Overridable Function CheckIfAllowed(ByRef msg As String) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Both flags are reset so the next run starts fresh.
  ''' </summary>
  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    If Me.hasPostSelected Then Me.CadPanel.DeselectEntities(False)
    Me.hasPostSelected = False
    Me.oneEdited = False
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  '*** constructor:
  Public Sub New(cp As CadPanel, name As String, statusMessage As String)
    MyBase.New(cp, name)
    Me.lStatusMessage = statusMessage
  End Sub

  Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
    Me.Resume(False, False)
    With Me.CadPanel.Selector
      ' An empty preview is how the user ends the loop. Two batches edited and then an empty pick
      ' give "successful."; an empty first pick with nothing preselected gives "canceled.".
      If .SelectionPreview.Count = 0 Then
        If Me.oneEdited Then
          EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
          EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If
        Return
      End If
      Me.hasPostSelected = True
      Me.oneEdited = True
      Me.Suspend()
      Dim s As String = ""
      OperateOn(.SelectionPreview, .SelectionPreviewContext, s)
      SetSelector(s)
    End With
  End Sub

  ''' <summary>
  ''' Always runs the selector in DrawAndPreview mode and routes its end back to
  ''' Selector_TransactionEnded, which is what makes the command loop.
  ''' </summary>
  Private Sub SetSelector(appendMsg As String)
    Me.Suspend()
    With Me.CadPanel.Selector
      .EntityFilter = Me.SelectionFilter
      .SelectionMode = tSelector.SelectionModeEnum.DrawAndPreview
      .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
      ' An empty string adds nothing to the status.
      If appendMsg <> "" Then .AppendStatusMessage(appendMsg)
    End With
  End Sub


#Region " ItCommand: "

  Public Event EnabledChanged(sender As Object, e As System.EventArgs) Implements ItCommand.EnabledChanged

  Public MustOverride ReadOnly Property Category() As Integer Implements ItCommand.Category

  Public MustOverride ReadOnly Property Commands() As String() Implements ItCommand.Commands

  Public Property Enabled() As Boolean Implements ItCommand.Enabled
    Get
      Return Me.lEnabled
    End Get
    Set(ByVal value As Boolean)
      Me.lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

  Public MustOverride ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon

  Public MustOverride ReadOnly Property TipText() As String Implements ItCommand.TipText

#End Region

End Class
