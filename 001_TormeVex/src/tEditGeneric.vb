' Base for edit commands that act once on a selection, whether it was made before the command or
' picked inside it. BeginTransaction first asks CheckIfAllowed, then drops any selected entities
' that SelectionFilter rejects. If anything remains, it suspends itself and calls
' OperateOnSelected directly. Otherwise it suspends and runs the panel's selector, whose end comes
' back through Selector_TransactionEnded. hasPostSelected records that the selection was made
' inside the command, so EndTransaction clears it again; subclasses supply OperateOnSelected and
' the ItCommand members.
Imports System.Drawing
Public MustInherit Class tEditGeneric
  Inherits tTransactor
  Implements ItCommand

  ''' <summary>
  ''' True only when the entities were picked through the selector during this run; reset on every
  ''' end.
  ''' </summary>
  Protected hasPostSelected As Boolean

  Private lEnabled As Boolean = True

  ''' <summary>
  ''' Called with the transactor suspended and at least one entity selected.
  ''' </summary>
  Protected MustOverride Sub OperateOnSelected()

  ''' <summary>
  ''' Nothing skips the pre-filter step in BeginTransaction and is passed unchanged to the selector.
  ''' </summary>
  Public Overridable ReadOnly Property SelectionFilter As EntityFilter
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Mode handed to the selector when the command has to pick its own entities.
  ''' </summary>
  Public Overridable ReadOnly Property SelectionMode As tSelector.SelectionModeEnum
    Get
      Return tSelector.SelectionModeEnum.Default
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

    ' The count taken before filtering shows whether the filter dropped anything. For example, 5
    ' selected with 3 left after filtering produces the "filtered out" note.
    cnt = Me.CadPanel.SelectedEntityCount
    If Me.SelectionFilter IsNot Nothing Then
      Me.CadPanel.DeselectByFilterCurrentSelection(Me.SelectionFilter, False)
    End If

    ' Nothing usable is selected, so the command suspends and hands control to the selector. Its
    ' end is reported to Selector_TransactionEnded.
    If Me.CadPanel.SelectedEntityCount = 0 Then
      Me.Suspend()
      With Me.CadPanel.Selector
        .EntityFilter = Me.SelectionFilter
        .SelectionMode = Me.SelectionMode
        .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
        ' A count change here means every preselected entity was filtered out. The note goes on
        ' the selector's status and is then reset.
        If cnt <> Me.CadPanel.SelectedEntityCount Then
          .AppendStatusMessage("Some entities were filtered out.")
          .ResetStatus()
        End If
      End With
    Else
      If cnt <> Me.CadPanel.SelectedEntityCount Then
        Me.AppendStatusMessage("Some entities were filtered out.")
      End If
      Me.Suspend()
      OperateOnSelected()
    End If

  End Sub

  ''' <summary>
  ''' Subclasses override this to refuse the command and fill msg; the default allows it.
  ''' </summary>
  Protected Overridable Function CheckIfAllowed(ByRef msg As String) As Boolean
    Return True
  End Function

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    ' Only a selection made inside the command is cleared; a selection made before the command is
    ' left as it was.
    If Me.hasPostSelected Then Me.CadPanel.DeselectEntities(False)
    Me.hasPostSelected = False
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  '*** constructor:
  Public Sub New(cp As CadPanel, name As String, statusMessage As String)
    MyBase.New(cp, name)
    Me.lStatusMessage = statusMessage
  End Sub

  Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
    Dim s As tSelector = DirectCast(e.Transactor, tSelector)
    ' The selector has finished, so this command resumes before checking what was picked; an empty
    ' pick ends as failed.
    Me.Resume(False, False)
    If Me.CadPanel.SelectedEntityCount = 0 Then
      EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
    Else
      hasPostSelected = True
      Me.Suspend()
      OperateOnSelected()
    End If
  End Sub

#Region " ItCommand: "

  Public Event EnabledChanged(sender As Object, e As System.EventArgs) Implements ItCommand.EnabledChanged

  Public MustOverride ReadOnly Property Category() As Integer Implements ItCommand.Category

  Public MustOverride ReadOnly Property Commands() As String() Implements ItCommand.Commands

  ''' <summary>
  ''' Setting Enabled always raises EnabledChanged, even when the value does not change.
  ''' </summary>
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
