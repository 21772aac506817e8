' Implements a zoom-window command that sets the view limits of all layouts from two picked
' corners. A first left click fixes basePoint and starts tracking; mouse moves copy the cursor
' into trackingPoint and repaint; DrawTemp rebuilds box from the two points and outlines it; and a
' second left click passes box to SetViewLimitAll. Entering E zooms all layouts to their extents
' instead. Enter with no text, a right click, or Escape while not tracking cancels the command.
Imports MainClassLibrary

Public Class tZoomAll
   Inherits tTransactorFree
   Implements ItCommand

#Region " Fields "

   Private basePoint As Vector2d
   ''' <summary>
   ''' Reused window box; DrawTemp refills it from basePoint and trackingPoint, and the second click
   ''' applies whatever it last held.
   ''' </summary>
   Private box As New BoxAligned
   Private firstPrompt As String = "Pick first corner of zoom window or enter E for extents: "
   Private isTracking As Boolean
   Private nextPrompt As String = "Pick second corner of zoom window or enter E for extents: "
   Private trackingPoint As Vector2d
#End Region

#Region " Properties "

   ''' <summary>
   ''' Reports that the command needs no undo mark, since it only changes the view.
   ''' </summary>
   Public Overrides ReadOnly Property SuppressUndoMark As Boolean
       Get
           Return True
       End Get
   End Property

#End Region

#Region " Methods "

   Public Overrides Sub BeginTransaction(e As TransactionArgs)
       MyBase.BeginTransaction(e)

       SetConsolePrompt(firstPrompt)

   End Sub

   ''' <summary>
   ''' Clears both points and the tracking flag so the next run starts at the first corner.
   ''' </summary>
   Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

       trackingPoint = Nothing
       basePoint = Nothing
       isTracking = False

       MyBase.EndTransaction(result, returnMessage)

   End Sub

   Friend Sub New(cp As CadPanel)
       MyBase.New(cp, "ZoomAll")

       lMonitorSelected = False
       lStatusMessage = "Zoom all layouts to specified window: "

   End Sub

   ''' <summary>
   ''' Only Enter and Escape are handled. ToUpper makes "e" and "E" equivalent, and Enter text other
   ''' than empty or E is left unhandled.
   ''' </summary>
   Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)

       Select Case e.Control
           Case ConsoleControlEnum.Enter
               Select Case e.Response.ToUpper
                   Case "" 'enter command, end transaction.
                       EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                       e.Handled = True
                   Case "E"
                       CadPanel.ZoomExtentsAll(False)
                       EndTransaction(TransactorResultEnum.Successful, "zoomed to extents.")
                       e.Handled = True
               End Select

           ' Escape steps back one stage: during tracking it discards the first corner and prompts
           ' again, otherwise it cancels.
           Case ConsoleControlEnum.Escape
               If isTracking Then
                   'end tracking, keep transaction going.
                   isTracking = False
                   SetConsolePrompt(firstPrompt)
               Else
                   'end transaction.
                   EndTransaction(TransactorResultEnum.Canceled, "canceled.")
               End If

               e.Handled = True

       End Select

   End Sub

   Protected Overrides Sub CadPanel_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
       Select Case e.Button
           Case Windows.Forms.MouseButtons.Left
               If isTracking Then
                   'Place second corner.
                   isTracking = False
                   ' The window applied is box as last set by DrawTemp from the tracked point, not
                   ' the location of this click.
                   CadPanel.SetViewLimitAll(box, False) 'sets view limits.
                   EndTransaction(TransactorResultEnum.Successful, "")
               Else
                   'Place first corner.
                   basePoint = CadPanel.FromPCS(e.X, e.Y)
                   trackingPoint = basePoint.Clone
                   isTracking = True
                   SetConsolePrompt(nextPrompt)
                   CadPanel.Refresh() 'to redraw the CadPanel.
                   ResetStatus()
               End If

           Case Windows.Forms.MouseButtons.Right 'End transaction.
               EndTransaction(TransactorResultEnum.Canceled, "canceled.")

       End Select

   End Sub

   ''' <summary>
   ''' Repaints on every move, tracking or not; Assign writes into the existing trackingPoint rather
   ''' than replacing it.
   ''' </summary>
   Protected Overrides Sub CadPanel_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
       If isTracking Then
           'Track the cursor location.
           Vector2d.Assign(CadPanel.FromPCS(e.X, e.Y), trackingPoint)
       End If

       CadPanel.Refresh() 'to redraw the CadPanel.

   End Sub

   Protected Friend Overrides Sub DrawTemp(g As System.Drawing.Graphics)
       MyBase.DrawTemp(g)

       If isTracking Then
           'Set the points.
           box.SetValues(basePoint, trackingPoint)

           'Draw the area.
           Dim rect As System.Drawing.RectangleF = CadPanel.ToPCS(box)
           g.DrawRectangle(CadPanel.CursorCP.TrackingPen, rect.X, rect.Y, rect.Width, rect.Height)

       End If

   End Sub

   ''' <summary>
   ''' Shows the zoom cursor while this command is active.
   ''' </summary>
   Protected Friend Overrides Sub SetCursor()
       CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Zoom)

   End Sub

#End Region

#Region " Interface ItCommand "

   Private lCommands() As String = {"ZoomAll", "za"}
   Private lEnabled As Boolean = True
   Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

   ReadOnly Property Category As Integer Implements ItCommand.Category
       Get
           Return 3
       End Get
   End Property

   ReadOnly Property Commands As String() Implements ItCommand.Commands
       Get
           Return lCommands
       End Get
   End Property

   ''' <summary>
   ''' The setter raises EnabledChanged on every assignment, even when the value does not change.
   ''' </summary>
   Property Enabled As Boolean Implements ItCommand.Enabled
       Get
           Return lEnabled
       End Get
       Set(value As Boolean)
           lEnabled = value
           RaiseEvent EnabledChanged(Me, New System.EventArgs)
       End Set
   End Property

   ReadOnly Property Icon As Drawing.Bitmap Implements ItCommand.Icon
       Get
           Return My.Resources.Icon_Zoom
       End Get
   End Property

   ReadOnly Property TipText As String Implements ItCommand.TipText
       Get
           Return "Zooms all layouts to the specified window."
       End Get
   End Property

#End Region

End Class
