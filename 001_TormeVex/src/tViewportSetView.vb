' Sets a viewport's view by letting the user drag a copy of its outline over the area it should
' show. After a single unlocked viewport is selected, OperateOnSelected copies it into an eShape,
' suspends the command and runs a point prompt based at the viewport's centroid. Each validated
' tracking point moves the shape, and DrawTemp draws it highlighted. On success the viewport is
' made to view its own layout, and its view limit is set to the shape's bounding box. isMoving
' marks that the Validated handler is attached, so EndTransaction detaches it only then.
Imports MainClassLibrary
Imports System

Public Class tViewportSetView
  Inherits tEditGeneric

  Private lCommands() As String = {"ViewportSetView", "vpv"}
  Private getPoint As tGetPoint
  Private isMoving As Boolean
  Private shp As eShape
  Private vp As eViewport

  Public Overrides ReadOnly Property Category As Integer
    Get
      Return 6
    End Get
  End Property

  Public Overrides ReadOnly Property SelectionMode As tSelector.SelectionModeEnum
    Get
      Return tSelector.SelectionModeEnum.SingleEntity
    End Get
  End Property

  'Implements ItCommand.Commands
  Public Overrides ReadOnly Property Commands As String()
    Get
      Return lCommands
    End Get
  End Property
  'End of Implements ItCommand.Commands

  Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.Icon_ViewportEdit
    End Get
  End Property

  Public Overrides ReadOnly Property SelectionFilter As EntityFilter
    Get
      Return AddressOf FilterEntities
    End Get
  End Property

  Public Overrides ReadOnly Property TipText As String
    Get
      Return "Divide lines."
    End Get
  End Property

  Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
    If Me.isMoving Then
      ' The shape is drawn against the viewport's entity list, highlighted as a temporary
      ' selection, before the base class's own temporary drawing.
      Dim drawArgs As New DrawArgs(Me.vp.EntityList, g, Me.CadPanel, Me.CadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, Me.CadPanel.DisplayAlternateColors, Me.CadPanel.BackColor)
      eEntity.Draw(shp, drawArgs)
    End If
    MyBase.DrawTemp(g)
  End Sub

  Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
    If Me.isMoving Then RemoveHandler Me.getPoint.TrackingPoint.Validated, AddressOf Me.TrackingPoint_Validated
    Me.isMoving = False
    Me.vp = Nothing
    Me.shp = Nothing
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Private Function FilterEntities(ByVal e As eEntity) As Boolean
    If e.IsLocked = True Then Return False
    If GetType(eViewport).IsAssignableFrom(e.GetType) = False Then Return False
    Return True
  End Function

  Private Sub GetPoint_TransactionEnded(ByVal a As TransactionArgs)
    Me.Resume(False, False)
    Select Case a.Result
      Case TransactorResultEnum.Canceled
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
      Case TransactorResultEnum.Failed
        EndTransaction(TransactorResultEnum.Failed, "failed.")
      Case TransactorResultEnum.Successful
        ' The shape is closed first. Then the entity list and the viewport are opened around the
        ' edit and closed in reverse order.
        shp.Close()
        Me.vp.EntityList.Open()
        Me.vp.Open()
        ' A viewport that views another layout is switched to its own layout, matching the
        ' "current layout" prompt.
        If Me.vp.LayoutViewed Is Me.vp.Layout = False Then vp.LayoutViewed = vp.Layout
        eViewport.SetViewLimit(Me.vp, Me.shp.BoundingBox, 1.0)
        Me.vp.Close()
        Me.vp.EntityList.Close()
        Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
      Case Else
    End Select
  End Sub

  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp, "ViewportSetView", "Set viewport view in current layout: ")
    Me.getPoint = New tGetPoint(cp)
    Me.getPoint.ConsolePrompt = "Pick point: "
  End Sub

  Protected Overrides Sub OperateOnSelected()
    Me.Suspend()
    Me.vp = CType(Me.CadPanel.SelectedEntities(0), eViewport)
    ' The shape is created on the viewport's entity list and takes its values from the viewport
    ' through eEntity.Assign.
    Me.shp = New eShape(vp.EntityList)
    Me.shp.Open()
    eEntity.Assign(vp, shp)
    Me.getPoint.BasePoint = vp.Centroid
    Me.getPoint.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetPoint_TransactionEnded, Nothing, True))
    Me.isMoving = True
    AddHandler Me.getPoint.TrackingPoint.Validated, AddressOf Me.TrackingPoint_Validated
  End Sub

  Private Sub TrackingPoint_Validated(sender As Object, e As System.EventArgs)
    ' Offset from the centroid to the current tracking point, e.g. a centroid of (5, 5) and a
    ' cursor at (8, 9) give (3, 4).
    Dim v As Vector2d = (getPoint.TrackingPoint - getPoint.BasePoint)
    shp.EntityClass.Translate(vp, shp, v)
  End Sub

End Class
