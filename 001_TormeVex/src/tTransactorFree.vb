' Base for transactors that react to the panel's mouse events directly. SetHandlers attaches nine
' panel events on top of the base console handlers when Resume passes True, and removes the same
' nine when Suspend passes False. Each handler is therefore attached only while the transactor is
' active. Subclasses override the empty mouse hooks they need.
Imports System.Windows.Forms

Public MustInherit Class tTransactorFree : Inherits tTransactor

  Public Sub New(ByVal cp As CadPanel, ByVal name As String)
    MyBase.New(cp, name)
  End Sub

  ''' <summary>
  ''' Empty hooks that subclasses fill in; they receive BeforeMouseEventArgs and are attached only
  ''' while the transactor is active.
  ''' </summary>
  Protected Overridable Sub CadPanel_BeforeMouseDown(ByVal sender As Object, ByVal e As BeforeMouseEventArgs)
  End Sub

  Protected Overridable Sub CadPanel_BeforeMouseMove(ByVal sender As Object, ByVal e As BeforeMouseEventArgs)
  End Sub

  Protected Overridable Sub CadPanel_BeforeMouseUp(ByVal sender As Object, ByVal e As BeforeMouseEventArgs)
  End Sub

  Protected Overridable Sub CadPanel_BeforeMouseWheel(ByVal sender As Object, ByVal e As BeforeMouseEventArgs)
  End Sub

  ''' <summary>
  ''' Private bridge from the panel's DrawTemp event to the overridable DrawTemp, so subclasses
  ''' override DrawTemp rather than this handler.
  ''' </summary>
  Private Sub CadPanel_DrawTemp(ByVal sender As System.Object, ByVal e As System.EventArgs, ByVal g As System.Drawing.Graphics)
    DrawTemp(g)
  End Sub

  Protected Overridable Sub CadPanel_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
  End Sub

  Protected Overridable Sub CadPanel_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
  End Sub

  Protected Overridable Sub CadPanel_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
  End Sub

  Protected Overridable Sub CadPanel_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
  End Sub

  Protected Overrides Sub SetHandlers(handleEvents As Boolean)
    ' Calling the base first keeps the console command and key handlers in place alongside the
    ' mouse handlers.
    MyBase.SetHandlers(handleEvents)
    If handleEvents Then
      AddHandler CadPanel.BeforeMouseDown,   AddressOf CadPanel_BeforeMouseDown
      AddHandler CadPanel.BeforeMouseMove,   AddressOf CadPanel_BeforeMouseMove
      AddHandler CadPanel.BeforeMouseUp,     AddressOf CadPanel_BeforeMouseUp
      AddHandler CadPanel.BeforeMouseWheel,  AddressOf CadPanel_BeforeMouseWheel
      AddHandler CadPanel.DrawTemp,          AddressOf CadPanel_DrawTemp
      AddHandler CadPanel.MouseDoubleClick,  AddressOf CadPanel_MouseDoubleClick
      AddHandler CadPanel.MouseDown,         AddressOf CadPanel_MouseDown
      AddHandler CadPanel.MouseMove,         AddressOf CadPanel_MouseMove
      AddHandler CadPanel.MouseUp,           AddressOf CadPanel_MouseUp
    Else
      ' This list must match the one above exactly; a handler left out here would keep firing
      ' after Suspend.
      RemoveHandler CadPanel.BeforeMouseDown,  AddressOf CadPanel_BeforeMouseDown
      RemoveHandler CadPanel.BeforeMouseMove,  AddressOf CadPanel_BeforeMouseMove
      RemoveHandler CadPanel.BeforeMouseUp,    AddressOf CadPanel_BeforeMouseUp
      RemoveHandler CadPanel.BeforeMouseWheel, AddressOf CadPanel_BeforeMouseWheel
      RemoveHandler CadPanel.DrawTemp,         AddressOf CadPanel_DrawTemp
      RemoveHandler CadPanel.MouseDoubleClick, AddressOf CadPanel_MouseDoubleClick
      RemoveHandler CadPanel.MouseDown,        AddressOf CadPanel_MouseDown
      RemoveHandler CadPanel.MouseMove,        AddressOf CadPanel_MouseMove
      RemoveHandler CadPanel.MouseUp,          AddressOf CadPanel_MouseUp
    End If
  End Sub

End Class
