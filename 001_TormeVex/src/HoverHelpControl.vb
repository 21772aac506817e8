' Shows an entity's hover help as a popup text box centred on the cursor over a CAD panel, and
' highlights that entity. The handlers rely on the panel, entity and move-handler fields, which
' only ShowHelp sets. The first mouse move over the panel removes and disposes the popup. A mouse
' down on it selects the entity and starts a property-modification transaction.
Imports System.Windows.Forms
Imports System.Drawing

Imports MainClassLibrary
Imports MainClassLibrary.TextRenderer

Partial Public Class HoverHelpControl : Inherits UserControl

   Private cadPanel As CadPanel
   Private ent As eEntity
   ''' <summary>
   ''' Kept so the delegate added in ShowHelp is the one removed on mouse move.
   ''' </summary>
   Private moveHandler As MouseEventHandler

    Sub New()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

   ''' <summary>
   ''' Fires when mouse moves over the cad panel
   ''' </summary>
   Private Sub CadPanel_MouseMove(sender As Object, e As System.EventArgs)
      'if mouse moved then release the containing control
      RemoveHandler cadPanel.MouseMove, moveHandler
      cadPanel.Controls.Remove(Me)
      Dispose()
   End Sub

   Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
      cadPanel.SelectEntities({ent}, True, Nothing, False, Nothing)   'select current <ent>
      Dim im As tModifyProperties = cadPanel.GetCommandTransactor("ModifyProperties")   'start modify props for selected ent
      cadPanel.BeginTransaction(im)
      MyBase.OnMouseDown(e)
   End Sub

   Shared Sub ShowHelp(ByVal cp As CadPanel, ByVal e As IeHoverHelp)
      Dim cmd = New HoverHelpControl
      cmd.Cursor = Cursors.Arrow
      cmd.tb.BackColor = cp.BackColor
      cmd.tb.ForeColor = cp.ForeColor
      cmd.cadPanel = cp
      cmd.ent = e
      cmd.tb.Font = New Font("Courier New", 11)
      cmd.tb.Text = e.HoverHelp
      Dim pnt As Point = cp.PointToClient(System.Windows.Forms.Cursor.Position)
      ' Centres the popup on the cursor, e.g. width 200 with the cursor at x 300 gives x 200.
      pnt.X -= cmd.Width / 2
      pnt.Y -= cmd.Height / 2
      cmd.Location = pnt
      cp.Controls.Add(cmd)

      ' The cast needs the help source to also implement IeEntity.
      cp.Highlight(CType(e, IeEntity), DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp)

      cmd.moveHandler = AddressOf cmd.CadPanel_MouseMove
      AddHandler cp.MouseMove, cmd.moveHandler

      ' Refresh forces a repaint so the highlight appears at once.
      cp.Refresh()
   End Sub


End Class
