' Pans and zooms the view inside one unlocked viewport entity, live with the middle mouse button
' and wheel, or through console keywords. The viewport comes from the existing selection or from a
' single-entity selector run. Once it is found, the panel's current entity list is opened, a
' DrawArgs for the viewport's own entity list is built, and the viewport is marked hidden so
' DrawTemp paints it. Mouse handlers change the viewport's Transform directly, while P and Z
' suspend the command and run prompts whose callbacks apply the result. editMode tells DrawTemp
' and GetPoint_TransactionEnded which step is running; EndTransaction undoes the hiding, closes
' the list and deselects what it selected.
Imports MainClassLibrary
Imports System.Drawing
Imports System.Windows.Forms

Public Class tViewportPanZoom
  Inherits tTransactorFree
  Implements ItCommand
  Implements ItEditorByDoubleClick
  Private Enum EditModeEnum
    None
    ZoomFirstPoint
    ZoomSecondPoint
    Pan
  End Enum
  ''' <summary>
  ''' Built once a viewport is accepted; its Graphics is replaced on every DrawTemp call.
  ''' </summary>
  Private drawArgs As DrawArgs
  Private editMode As EditModeEnum
  Private isPanning As Boolean
  ''' <summary>
  ''' True when this command ran the selector itself, so EndTransaction deselects. A selection that
  ''' existed beforehand is left selected.
  ''' </summary>
  Private hasPostSelected As Boolean
  Private lMouseDoubleClickArgs As MouseEventArgs
  ''' <summary>
  ''' Viewport translation captured when a middle-button pan starts. Each mouse move adds the total
  ''' drag since then to this value, not to the current translation.
  ''' </summary>
  Private oldTranslation As New Vector2d()
  Private panningBasePoint As Point
  Private selectedViewport As eViewport
  Private zoomBasePoint As Vector2d
  Private zoomBox As New BoxAligned()
  Private zoomTrackingPoint As Vector2d

  'Implements ItCommand
  Private lCommands() As String = {"ViewportPanZoom", "vpz"}
  Private lEnabled As Boolean = True
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
  'End of Implements ItCommand

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)
    ' With a viewport already selected, the selector step is skipped by calling its callback with
    ' Nothing, which also tells it not to resume.
    Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)
    If CadPanel.SelectedEntityCount <> 0 Then
      hasPostSelected = False
      Me.Selector_TransactionEnded(Nothing)
      Exit Sub
    End If
    hasPostSelected = True
    Me.Suspend()
    Dim s As tSelector = Me.CadPanel.Selector
    s.SelectionMode = tSelector.SelectionModeEnum.SingleEntity
    s.EntityFilter = AddressOf FilterEntities
    s.BeginTransaction(New TransactionArgs(Me, AddressOf Me.Selector_TransactionEnded, Nothing))
  End Sub

  Protected Overrides Sub CadPanel_BeforeMouseDown(sender As Object, e As BeforeMouseEventArgs)
    If selectedViewport Is Nothing Then Exit Sub
    If e.MouseEventArgs.Button <> MouseButtons.Middle Then Exit Sub
    ' A pan starts only when the cursor lies inside the viewport, within a very small tolerance.
    ' The viewport stays open from here until the middle button is released.
    If selectedViewport.Contains(Me.CadPanel.CursorCP.LocationWCS, True, 0.000000000001) Then
      Me.isPanning = True
      selectedViewport.Open()
      Me.panningBasePoint = e.MouseEventArgs.Location
      Vector2d.Assign(selectedViewport.Transform.TranslationVector, oldTranslation)
      Me.CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.HandClosed)
      e.Cancel = True
    End If
  End Sub

  Protected Overrides Sub CadPanel_BeforeMouseMove(sender As Object, e As BeforeMouseEventArgs)
    If selectedViewport Is Nothing Then Exit Sub
    If Me.isPanning Then
      ' The pixel drag is converted to drawing units with Y negated, because screen Y grows
      ' downward. For example, dragging 10 px right and 10 px down gives (FromPCS(10),
      ' FromPCS(-10)).
      Dim panDisplacement As New Vector2d(Me.CadPanel.FromPCS(e.MouseEventArgs.X - Me.panningBasePoint.X), _
        Me.CadPanel.FromPCS(-e.MouseEventArgs.Y + Me.panningBasePoint.Y))
      Vector2d.Assign(Me.oldTranslation + panDisplacement, selectedViewport.Transform.TranslationVector)
      Me.CadPanel.Regen()
      e.Cancel = True
    End If
  End Sub

  Protected Overrides Sub CadPanel_BeforeMouseUp(ByVal sender As Object, ByVal e As BeforeMouseEventArgs)
    If e.MouseEventArgs.Button <> MouseButtons.Middle Then Exit Sub
    If Me.isPanning Then
      Me.selectedViewport.Close()
      Me.isPanning = False
      Me.CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Default)
      e.Cancel = True
    End If
  End Sub

  Protected Overrides Sub CadPanel_BeforeMouseWheel(ByVal sender As Object, ByVal e As BeforeMouseEventArgs)
    If selectedViewport Is Nothing Then Exit Sub
    If Me.isPanning Then Exit Sub
    If selectedViewport.Contains(Me.CadPanel.CursorCP.LocationWCS, True, 0.000000000001) = False Then Exit Sub
    Dim pivotPoint As Vector2d
    ' Each wheel notch of 120 multiplies the scale by 1.5, and each reverse notch divides it by
    ' 1.5. A step that would leave the layout's MinViewScale to MaxViewScale range is ignored
    ' completely.
    Dim scaleFactor As Double = 1.5 ^ (e.MouseEventArgs.Delta / 120)
    Dim newScale As Double = selectedViewport.Transform.Scale * scaleFactor
    If newScale < selectedViewport.Layout.MinViewScale Then Exit Sub
    If newScale > selectedViewport.Layout.MaxViewScale Then Exit Sub
    ' The new translation is p·(1 − s) + t·s for cursor point p, factor s and old translation t.
    ' For example, s = 1.5, p = (10, 0) and t = (4, 0) give (−5, 0) + (6, 0) = (1, 0).
    pivotPoint = Me.CadPanel.FromPCS(e.MouseEventArgs.X, e.MouseEventArgs.Y) * (1 - scaleFactor)
    selectedViewport.Open()
    selectedViewport.Transform.Scale = newScale
    Vector2d.Assign(pivotPoint + selectedViewport.Transform.TranslationVector * scaleFactor, selectedViewport.Transform.TranslationVector)
    selectedViewport.Close()
    Me.CadPanel.Regen()
    e.Cancel = True
  End Sub

  Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
    Select Case e.Control
      ' Escape, or Enter with an empty response, ends the command successfully. Responses other
      ' than P and Z are ignored, and the command stays active.
      Case ConsoleControlEnum.Escape
        Me.EndTransaction(TransactorResultEnum.Successful, "")
      Case ConsoleControlEnum.Enter
        If e.Response = "" Then
          Me.EndTransaction(TransactorResultEnum.Successful, "")
        Else
          Select Case e.Response.ToUpper
            Case "P"
              ' P: the viewport is drawn normally while a vector is picked, and
              ' GetVector_TransactionEnded adds that vector to its translation.
              Dim getVector As New tGetVector(CadPanel)
              Me.Suspend()
              Me.selectedViewport.IsHidden = False
              getVector.ConsolePrompt = "Set viewport location: "
              Me.editMode = EditModeEnum.Pan
              getVector.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetVector_TransactionEnded, Nothing, True, False))
            Case "Z"
              ' Z: picks the first corner of a zoom window. GetPoint_TransactionEnded then asks
              ' for the second corner and sets the view limit.
              Me.editMode = EditModeEnum.ZoomFirstPoint
              Dim getPoint As New tGetPoint(CadPanel)
              Me.Suspend()
              Me.selectedViewport.IsHidden = False
              Me.CadPanel.Refresh()
              getPoint.CursorModeDefault = CadPanelCursor.CursorModeEnum.Zoom
              getPoint.CursorModeSnapping = CadPanelCursor.CursorModeEnum.Zoom
              getPoint.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetPoint_TransactionEnded, Nothing, True, False))
              Me.CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Zoom)
          End Select
        End If
    End Select
  End Sub

  Protected Friend Overrides Sub DrawTemp(g As Graphics)
    If selectedViewport Is Nothing Then Exit Sub
    ' Every mode draws the viewport over the normal render. ZoomSecondPoint also draws the
    ' rubber-band window between the two corners, converted to panel pixels.
    Select Case Me.editMode
      Case EditModeEnum.ZoomFirstPoint
        Me.drawArgs.Graphics = g
        eEntity.Draw(selectedViewport, Me.drawArgs)
      Case EditModeEnum.ZoomSecondPoint
        Me.zoomBox.SetValues(Me.zoomBasePoint, Me.zoomTrackingPoint)
        Dim pcsRectangle As RectangleF = Me.CadPanel.ToPCS(Me.zoomBox)
        g.DrawRectangle(Me.CadPanel.CursorCP.TrackingPen, pcsRectangle.X, pcsRectangle.Y, pcsRectangle.Width, pcsRectangle.Height)
        Me.drawArgs.Graphics = g
        eEntity.Draw(selectedViewport, Me.drawArgs)
      Case EditModeEnum.Pan
        Me.drawArgs.Graphics = g
        eEntity.Draw(selectedViewport, Me.drawArgs)
      Case EditModeEnum.None
        Me.drawArgs.Graphics = g
        ' In the idle mode the viewport is marked hidden, so IsHidden is cleared just around this
        ' draw call and set again after it.
        Me.selectedViewport.IsHidden = False
        eEntity.Draw(selectedViewport, Me.drawArgs)
        Me.selectedViewport.IsHidden = True
      Case Else
    End Select
  End Sub

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
    ' Pairs with the Open in Selector_TransactionEnded. When no viewport was accepted the field is
    ' Nothing, and the list is not closed.
    If hasPostSelected Then Me.CadPanel.DeselectEntities(False)
    If selectedViewport Is Nothing = False Then
      Me.selectedViewport.IsHidden = False
      selectedViewport = Nothing
      drawArgs = Nothing
      CadPanel.CurrentEntityList.Close()
    End If
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Private Function FilterEntities(e As eEntity) As Boolean
    If e.IsLocked Then Return False
    ' Accepts eViewport and any type derived from it.
    If GetType(eViewport).IsAssignableFrom(e.GetType) = False Then Return False
    Return True
  End Function

  Private Sub GetVector_TransactionEnded(ByVal e As TransactionArgs)
    ' Resumes first, then applies the offset. Whatever the result, the command returns to the idle
    ' mode with the viewport hidden again.
    Me.Resume(True, True)
    Select Case e.Result
      Case TransactorResultEnum.Canceled
        Me.AppendStatusMessage("Setting viewport location was canceled.")
      Case TransactorResultEnum.Failed
        Me.AppendStatusMessage("Setting viewport location failed: " & e.ReturnMessage)
      Case TransactorResultEnum.Successful
        Dim getVector As tGetVector = CType(e.Transactor, tGetVector)
        selectedViewport.Open()
        Vector2d.Assign(selectedViewport.Transform.TranslationVector + getVector.ReturnValue, selectedViewport.Transform.TranslationVector)
        selectedViewport.Close()
        Me.CadPanel.Regen()
        Me.AppendStatusMessage("Setting viewport location succeeded.")
    End Select
    Me.editMode = EditModeEnum.None
    Me.selectedViewport.IsHidden = True
  End Sub

  Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)
    Select Case e.Result
      Case TransactorResultEnum.Canceled
        Me.Resume(True, True)
        Me.CadPanel.StatusMessage &= " Zoom transaction canceled."
        Me.editMode = EditModeEnum.None
        Me.zoomBasePoint = Nothing
        Me.zoomTrackingPoint = Nothing
        Me.selectedViewport.IsHidden = True
      Case TransactorResultEnum.Failed
        Me.Resume(True, True)
        Me.CadPanel.StatusMessage &= " Zoom transaction failed."
        Me.editMode = EditModeEnum.None
        Me.zoomBasePoint = Nothing
        Me.zoomTrackingPoint = Nothing
        Me.selectedViewport.IsHidden = True
      Case TransactorResultEnum.Successful
        ' The first successful point starts a second prompt based on that point, and the command
        ' stays suspended. The base and tracking points are kept for the rubber band that DrawTemp
        ' draws.
        If Me.editMode = EditModeEnum.ZoomFirstPoint Then
          Dim gp1 As tGetPoint = CType(e.Transactor, tGetPoint)
          Dim gp2 As New tGetPoint(Me.CadPanel)
          gp2.CursorModeDefault = CadPanelCursor.CursorModeEnum.Zoom
          gp2.CursorModeSnapping = CadPanelCursor.CursorModeEnum.Zoom
          gp2.SuppressTrackingLine = True
          gp2.BasePoint = gp1.TrackingPoint
          gp2.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetPoint_TransactionEnded, Nothing, True, False))
          Me.zoomBasePoint = gp2.BasePoint
          Me.zoomTrackingPoint = gp2.TrackingPoint
          Me.editMode = EditModeEnum.ZoomSecondPoint
        ElseIf Me.editMode = EditModeEnum.ZoomSecondPoint Then
          Me.editMode = EditModeEnum.None
          Me.Resume(True, True)
          Dim gp2 As tGetPoint = CType(e.Transactor, tGetPoint)
          ' Equal corners would give an empty window, so they are rejected with a status message.
          ' Otherwise both corners are converted to the viewport's local space before
          ' SetViewLimit.
          If gp2.BasePoint = gp2.ReturnValue Then
            Me.CadPanel.StatusMessage &= " The zoom transaction failed because the corner points of the view limit were coincident."
          Else
            selectedViewport.Open()
            eViewport.SetViewLimit(selectedViewport, New BoundingBox(TransformProvider.ToLocal(selectedViewport.Transform, gp2.BasePoint), TransformProvider.ToLocal(selectedViewport.Transform, gp2.ReturnValue)), 1.0)
            selectedViewport.Close()
            Me.CadPanel.StatusMessage &= " Zoom transaction succeeded."
          End If
          Me.zoomBasePoint = Nothing
          Me.zoomTrackingPoint = Nothing
          Me.selectedViewport.IsHidden = True
        End If
      Case Else
    End Select
    ' Regenerates after every result, including the first corner, so the temporary drawing matches
    ' the new mode.
    Me.CadPanel.Regen()
  End Sub

  Sub New(ByVal cp As CadPanel)
    MyBase.New(cp, "ViewportPanZoom")
    Me.lStatusMessage = "Pan and zoom in viewport: "
    Me.ConsolePrompt = "Enter Z to zoom window or P to pan with snapping, or pan and zoom with the mouse wheel: "
  End Sub

  Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
    ' e is Nothing when BeginTransaction found a viewport already selected; the command was then
    ' never suspended.
    If e IsNot Nothing Then Me.Resume(False, False)
    If Me.CadPanel.SelectedEntityCount = 0 Then
      Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
    Else
      ' The filter lets only viewports through. A viewport with no LayoutViewed is refused before
      ' the entity list is opened, and the entity editor is shown so it can be set there.
      selectedViewport = CType(Me.CadPanel.SelectedEntities(0), eViewport)
      If Me.selectedViewport.LayoutViewed Is Nothing Then
        selectedViewport = Nothing
        Me.EndTransaction(TransactorResultEnum.Failed, "failed; selected viewport does not reference any CadPanel. Select in the 'Modify Properties' control.")
        Me.CadPanel.EntityEditor.Show()
        Exit Sub
      End If
      Me.CadPanel.CurrentEntityList.Open()
      ' Drawing uses the viewport's own entity list, the normal draw context and the panel's
      ' colour settings.
      Me.drawArgs = New DrawArgs(Me.selectedViewport.EntityList, Nothing, Me.CadPanel, Me.CadPanel, DrawContextEnum.Normal, Me.CadPanel.DisplayAlternateColors, Me.CadPanel.BackColor)
      Me.selectedViewport.IsHidden = True
      Me.CadPanel.Refresh()
    End If
  End Sub

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 6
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

  Public WriteOnly Property MouseDoubleClickArgs As MouseEventArgs Implements ItEditorByDoubleClick.MouseDoubleClickArgs
    Set(value As MouseEventArgs)
      Me.lMouseDoubleClickArgs = value
    End Set
  End Property

  Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_ViewportEdit
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Pan and zoom in viewport."
    End Get
  End Property
  'End of Implements ItCommand

End Class
