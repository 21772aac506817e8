' Owner-draws a list box whose rows act as buttons. Pressing a row raises ButtonClicking,
' releasing selects that row and raises ButtonClicked, and Enter raises ButtonClicked for the
' selected row. All row drawing goes through DrawItemInternal into an off-screen buffer, which
' OnPaint copies to the screen; the buffer is first created when the control gets a parent and is
' recreated on resize. Hover, press and selection are tracked as item indexes, with -1 for none,
' and changing one invalidates only the affected row rectangles. Window messages are intercepted
' for background erase, Escape and Enter, type-ahead search and mouse wheel.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Public Class ListBoxButtons
  Inherits ListBox

  ''' <summary>
  ''' Back buffer that every row is drawn into; CreateBuffers replaces it and OnPaint renders it.
  ''' </summary>
  Private bufferedGraphics As BufferedGraphics
  Private bufferedGraphicsContext As New BufferedGraphicsContext()
  ''' <summary>
  ''' Screen Graphics that the buffer renders to; this control creates and disposes it.
  ''' </summary>
  Private bufferedGraphicsTarget As Graphics

  Private lDrawCustom As Boolean
  ''' <summary>
  ''' Reentrancy guard for the SelectedIndex setter: a nested set made while the base setter runs is
  ''' dropped.
  ''' </summary>
  Private ignoreSelectedIndexSet As Boolean
  ''' <summary>
  ''' Set in OnParentChanged; until then OnDrawItem draws nothing, OnResize keeps the buffers and
  ''' erase messages go to the base.
  ''' </summary>
  Private isLoaded As Boolean
  ''' <summary>
  ''' Type-ahead text; characters typed less than 500 ms after the previous one are appended,
  ''' otherwise it restarts.
  ''' </summary>
  Private keyHistory As String
  Private keySaved As DateTime

  ''' <summary>
  ''' Row under the last press, or -1; OnMouseDown sets it and OnMouseUp always resets it.
  ''' </summary>
  Protected mouseDownIndex As Integer = -1
  Protected mouseHotIndex As Integer = -1
  Protected renderer As New ListItemRenderer
  ''' <summary>
  ''' Last selected row, kept so its rectangle can be repainted when the selection moves away.
  ''' </summary>
  Protected selectedIndexPrev As Integer

  Public Class ButtonClickedEventArgs
    Inherits EventArgs

    Private lClickedIndex As Integer
    Private lClickedItem As Object
    Private lMouseArgs As MouseEventArgs

    Public ReadOnly Property ClickedIndex As Integer
      Get
        Return lClickedIndex
      End Get
    End Property

    Public ReadOnly Property ClickedItem As Object
      Get
        Return lClickedItem
      End Get
    End Property

    Public ReadOnly Property MouseArgs As MouseEventArgs
      Get
        Return lMouseArgs
      End Get
    End Property

    ''' <summary>
    ''' Used for keyboard clicks, so MouseArgs is Nothing there.
    ''' </summary>
    Public Sub New(clickedIndex As Integer, clickedItem As Object)
      Me.New(clickedIndex, clickedItem, Nothing)
    End Sub

    Public Sub New(clickedIndex As Integer, clickedItem As Object, mouseArgs As MouseEventArgs)
      Me.lClickedIndex = clickedIndex
      Me.lClickedItem = clickedItem
      Me.lMouseArgs = mouseArgs
    End Sub

  End Class

  ''' <summary>
  ''' Passed to DrawCustomItem handlers: Graphics is the back buffer, and the two helpers draw the
  ''' same background states as the default path.
  ''' </summary>
  Public Class DrawArgs

    Private lb As ListBoxButtons
    Private lDrawItemArgs As DrawItemEventArgs
    Private lGraphics As Graphics
    Private lIsHotOrMouseDown As Boolean
    Private lItem As Object

    Public ReadOnly Property DrawItemArgs As DrawItemEventArgs
      Get
        Return lDrawItemArgs
      End Get
    End Property

    Public ReadOnly Property Graphics As Graphics
      Get
        Return lGraphics
      End Get
    End Property

    ''' <summary>
    ''' True for the pressed row, the hovered row or a selected row; computed once in the
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property IsHotOrMouseDown As Integer
      Get
        Return lIsHotOrMouseDown
      End Get
    End Property

    Public Property Item As Object
      Get
        Return lItem
      End Get
      Set(value As Object)
        lItem = value
      End Set
    End Property

    ''' <summary>
    ''' Pressed takes priority over hover, and hover over selection: a row that is both pressed and
    ''' hovered draws as Pressed. A plain row gets no background here because DrawItemInternal
    ''' already filled it with BackColor.
    ''' </summary>
    Public Sub DrawDefaultBackground()

      Dim g = lGraphics
      Dim rect = Rectangle.Inflate(lDrawItemArgs.Bounds, -2, -2)
      Select Case lDrawItemArgs.Index
        Case lb.mouseDownIndex
          lb.renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Pressed)
        Case lb.mouseHotIndex
          lb.renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.SelectedNotFocused)
        Case Else
          If lDrawItemArgs.State And DrawItemState.Selected Then
            lb.renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Selected)
          End If
      End Select

    End Sub

    ''' <summary>
    ''' Text is inset 6 px horizontally and 2 px vertically, kept on one line, centred vertically
    ''' and cut with an ellipsis.
    ''' </summary>
    Public Sub DrawDefaultForeground()

      Dim rect = Rectangle.Inflate(lDrawItemArgs.Bounds, -6, -2)
      Windows.Forms.TextRenderer.DrawText(lGraphics, lb.Items(lDrawItemArgs.Index).ToString, lb.Font, rect, lb.ForeColor, _
                            Color.Transparent, TextFormatFlags.SingleLine Or TextFormatFlags.WordEllipsis _
                            Or TextFormatFlags.VerticalCenter)

    End Sub

    Public Sub New(lb As ListBoxButtons, g As Graphics, drawItemArgs As DrawItemEventArgs)

      Me.lb = lb
      Me.lGraphics = g

      Me.lDrawItemArgs = drawItemArgs
      ' Reads Items at the row index, so the index must be valid; OnDrawItem and OnPaint only pass
      ' in-range indexes.
      Me.lItem = Me.lb.Items(drawItemArgs.Index)
      Select Case drawItemArgs.Index
        Case lb.mouseDownIndex, lb.mouseHotIndex
          Me.lIsHotOrMouseDown = True
        Case Else
          If drawItemArgs.State And DrawItemState.Selected Then
            Me.lIsHotOrMouseDown = True
          End If
      End Select

    End Sub

  End Class

  Public Sub New()

    MyBase.New()

  End Sub

  Public Event ButtonClicked(sender As Object, e As ButtonClickedEventArgs)
  Public Event ButtonClicking(sender As Object, e As ButtonClickedEventArgs)
  Public Event DrawCustomItem(sender As Object, e As DrawArgs)

  Public Property DrawCustom As Boolean
    Get
      Return lDrawCustom
    End Get
    Set(value As Boolean)
      lDrawCustom = value
    End Set
  End Property

  ''' <summary>
  ''' Values at or beyond Items.Count are silently ignored: with 5 items, setting 5 changes nothing.
  ''' After a real change the whole control is refreshed.
  ''' </summary>
  Public Overrides Property SelectedIndex As Integer
    Get
      Return MyBase.SelectedIndex
    End Get
    Set(value As Integer)
      If Not ignoreSelectedIndexSet Then
        If Items.Count <= value Then
          Exit Property
        End If
        Me.ignoreSelectedIndexSet = True
        MyBase.SelectedIndex = value
        Me.ignoreSelectedIndexSet = False
        Refresh()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Hides the base property with an IBindingList type so list-change notifications can be
  ''' observed; the handler is detached from the old list before the new one is bound.
  ''' </summary>
  Public Overloads Property DataSource As IBindingList
    Get
      Return CType(MyBase.DataSource, IBindingList)
    End Get
    Set(value As IBindingList)
      If MyBase.DataSource IsNot Nothing Then
        RemoveHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged
      End If
      MyBase.DataSource = value
      If MyBase.DataSource IsNot Nothing Then
        AddHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged
      End If
    End Set
  End Property

  Private Sub CreateBuffers()

    ' A control without client area keeps its previous buffer.
    If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Exit Sub
    Dim g = CreateGraphics()
    If g Is Nothing Then Exit Sub
    If bufferedGraphics IsNot Nothing Then bufferedGraphics.Dispose()
    If bufferedGraphicsTarget IsNot Nothing Then bufferedGraphicsTarget.Dispose()
    Me.bufferedGraphicsTarget = g
    Me.bufferedGraphics = bufferedGraphicsContext.Allocate(g, ClientRectangle)
    bufferedGraphics.Graphics.Clear(BackColor)
    bufferedGraphics.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

  End Sub

  Private Sub DataSource_ListChanged(sender As Object, e As ListChangedEventArgs)

    ' An edit to the selected row re-raises SelectedIndexChanged so listeners see the new content;
    ' a Reset clears the selection.
    Select Case e.ListChangedType

      Case ListChangedType.ItemChanged, ListChangedType.ReplaceItem
        If e.ChangedItemIndex = SelectedIndex Then
          OnSelectedIndexChanged(New EventArgs)
        End If

      Case ListChangedType.RemoveItems
        For Each o In e.ItemsAddedOrRemoved
          SelectedIndices.Remove(DataSource.IndexOf(o))
        Next

      Case ListChangedType.Reset
        SelectedIndex = -1
        If SelectionMode <> SelectionMode.One Then
          SelectedIndices.Clear()
        End If

    End Select

  End Sub

  Protected Overrides Sub Dispose(disposing As Boolean)

    ' The handler is detached and the list unbound even on finalizer disposal; the graphics
    ' objects are released only when disposing.
    If MyBase.DataSource IsNot Nothing Then
      RemoveHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged
    End If
    MyBase.DataSource = Nothing
    If disposing Then
      If bufferedGraphics IsNot Nothing Then bufferedGraphics.Dispose()
      If bufferedGraphicsTarget IsNot Nothing Then bufferedGraphicsTarget.Dispose()
      bufferedGraphicsContext.Dispose()
    End If
    MyBase.Dispose(disposing)

  End Sub

  Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)

    ' Nothing is drawn before loading or for index -1, which the base can send for an empty list.
    If Not isLoaded Then Exit Sub
    If e.Index = -1 Then Exit Sub
    If e.Index >= Items.Count Then Exit Sub
    DrawItemInternal(bufferedGraphics.Graphics, e)

  End Sub

  Protected Overridable Sub DrawItemInternal(g As Graphics, e As DrawItemEventArgs)

    ' Each row is first cleared to BackColor, so both custom handlers and the default path draw on
    ' a blank row.
    Using backBrush As New SolidBrush(BackColor)
      g.FillRectangle(backBrush, e.Bounds)
    End Using

    Dim rect As Rectangle
    If lDrawCustom Then

      RaiseEvent DrawCustomItem(Me, New DrawArgs(Me, g, e))

    Else
      rect = Rectangle.Inflate(e.Bounds, -2, -2)
      Select Case e.Index
        Case mouseDownIndex
          renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Pressed)
        Case mouseHotIndex
          renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.SelectedNotFocused)
        Case Else
          If e.State And DrawItemState.Selected Then
            renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Selected)
          End If
      End Select

      ' Text sits 4 px in from each side of the row: bounds at x 0, width 200 give rect x 4, width
      ' 192.
      rect.X += 2
      rect.Width -= 4
      Windows.Forms.TextRenderer.DrawText(g, Items(e.Index).ToString, Me.Font, rect, ForeColor, _
                            Color.Transparent, TextFormatFlags.SingleLine Or TextFormatFlags.WordEllipsis _
                            Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)

    End If

  End Sub

  Protected Overridable Sub OnButtonClicked(e As ButtonClickedEventArgs)

    RaiseEvent ButtonClicked(Me, e)

  End Sub

  Protected Overridable Sub OnButtonClicking(e As ButtonClickedEventArgs)

    RaiseEvent ButtonClicking(Me, e)

  End Sub

  ''' <summary>
  ''' Only a press on an item records it, repaints that row as pressed and raises ButtonClicking;
  ''' presses outside any item leave the index unchanged.
  ''' </summary>
  Protected Overrides Sub OnMouseDown(e As MouseEventArgs)

    MyBase.OnMouseDown(e)
    Dim mi = IndexFromPoint(e.Location)
    If 0 <= mi AndAlso mi < Items.Count Then
      Me.mouseDownIndex = mi
      Invalidate(GetItemRectangle(mouseDownIndex))
      If mouseDownIndex >= 0 Then
        OnButtonClicking(New ButtonClickedEventArgs(mouseDownIndex, Items(mouseDownIndex), e))
      End If
    End If

  End Sub

  Protected Overrides Sub OnMouseLeave(e As EventArgs)

    If mouseHotIndex <> -1 Then UpdateHotIndex()
    MyBase.OnMouseLeave(e)

  End Sub

  Protected Overrides Sub OnMouseMove(e As MouseEventArgs)

    UpdateHotIndex()
    MyBase.OnMouseMove(e)

  End Sub

  Protected Overrides Sub OnMouseUp(e As MouseEventArgs)

    MyBase.OnMouseUp(e)
    ' The base handler may dispose the control, so nothing runs afterwards in that case.
    If IsDisposed Then Exit Sub

    Dim mouseDownIndex = Me.mouseDownIndex
    If 0 <= mouseDownIndex AndAlso mouseDownIndex < Items.Count Then
      Invalidate(GetItemRectangle(mouseDownIndex))
      If SelectedIndex <> mouseDownIndex Then
        SelectedIndex = mouseDownIndex
      End If
      If 0 <= mouseDownIndex AndAlso mouseDownIndex < Items.Count Then
        OnButtonClicked(New ButtonClickedEventArgs(mouseDownIndex, Items(mouseDownIndex), e))
      End If
    End If
    Me.mouseDownIndex = -1

  End Sub

  ''' <summary>
  ''' Redraws every row that intersects the clip into the buffer, taking the selected state from
  ''' SelectedIndices; hover and press come from the tracked indexes inside DrawItemInternal.
  ''' </summary>
  Protected Overrides Sub OnPaint(e As PaintEventArgs)

    bufferedGraphics.Graphics.Clear(BackColor)
    For n = 0 To Items.Count - 1
      Dim rect = GetItemRectangle(n)
      If rect.IntersectsWith(e.ClipRectangle) Then
        Dim state As DrawItemState
        If SelectedIndices.Contains(n) Then
          state = DrawItemState.Selected
        Else
          state = DrawItemState.Default
        End If
        DrawItemInternal(bufferedGraphics.Graphics, New DrawItemEventArgs(Nothing, Font, rect, n, state))
      End If
    Next
    bufferedGraphics.Render()

  End Sub

  ''' <summary>
  ''' On attaching to a parent the control forces fixed owner draw, single selection, no initial
  ''' selection and a row height of at least 18 (13 becomes 18), then builds the buffers.
  ''' </summary>
  Protected Overrides Sub OnParentChanged(e As EventArgs)

    If Parent IsNot Nothing Then
      DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
      ResizeRedraw = True
      ItemHeight = Math.Max(ItemHeight, 18)
      SelectionMode = SelectionMode.One
      SelectedIndex = -1
      isLoaded = True
      CreateBuffers()
    End If
    MyBase.OnParentChanged(e)

  End Sub

  Protected Overrides Sub OnResize(e As EventArgs)

    If isLoaded Then
      CreateBuffers()
    End If
    MyBase.OnResize(e)

  End Sub

  Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)

    ' Runs before the base so the old and new rows are queued for repaint before listeners are
    ' notified.
    UpdateSelectedIndex()
    MyBase.OnSelectedIndexChanged(e)

  End Sub

  Protected Overrides Sub OnVisibleChanged(e As EventArgs)

    ' A hidden control has no hovered row.
    If Visible Then UpdateHotIndex() Else mouseHotIndex = -1
    MyBase.OnVisibleChanged(e)

  End Sub

  Public Overrides Function PreProcessMessage(ByRef m As Message) As Boolean

    ' Mouse-wheel messages for this window are handed straight to the base WndProc and reported as
    ' handled.
    Select Case CType(m.Msg, WM_MessageEnum)
      Case WM_MessageEnum.MouseWheel
        If m.HWnd = Handle Then
          MyBase.WndProc(m)
          Return True
        End If
    End Select
    Return MyBase.PreProcessMessage(m)

  End Function

  Private Sub UpdateHotIndex()

    Dim clientPoint = PointToClient(MousePosition)
    Dim mi As Integer
    mi = IndexFromPoint(clientPoint.X, clientPoint.Y)
    ' A hot index left beyond the item count (for example after items were removed) is dropped
    ' first.
    If mouseHotIndex >= Items.Count Then
      mouseHotIndex = -1
    End If
    If mi <> mouseHotIndex AndAlso mouseHotIndex <> -1 Then
      ' The field is cleared before invalidating, so the old row repaints without hover.
      Dim mouseHotIndex = Me.mouseHotIndex
      Me.mouseHotIndex = -1
      Invalidate(GetItemRectangle(mouseHotIndex))
    End If
    If mi >= 0 AndAlso mi < Items.Count Then
      Me.mouseHotIndex = mi
      Invalidate(GetItemRectangle(mouseHotIndex))
    Else
      mouseHotIndex = -1
    End If

  End Sub

  ''' <summary>
  ''' Follows the same pattern as UpdateHotIndex: repaint the previously selected row, then record
  ''' and repaint the new one.
  ''' </summary>
  Private Sub UpdateSelectedIndex()

    Dim si = SelectedIndex
    If si <> selectedIndexPrev AndAlso selectedIndexPrev >= 0 AndAlso selectedIndexPrev < Items.Count Then
      Dim selectedIndexPrev = Me.selectedIndexPrev
      Me.selectedIndexPrev = -1
      Invalidate(GetItemRectangle(selectedIndexPrev))
    End If
    If si >= 0 AndAlso si < Items.Count Then
      Me.selectedIndexPrev = si
      Invalidate(GetItemRectangle(Me.selectedIndexPrev))
    Else
      Me.selectedIndexPrev = -1
    End If

  End Sub

  Protected Overrides Sub WndProc(ByRef m As Message)

    Select Case CType(m.Msg, WM_MessageEnum)

      Case WM_MessageEnum.EraseBkgnd
        ' Prevents background flickering.
        If isLoaded Then
          ' Once loaded, an erase draws the whole client area through OnPaint and renders the
          ' buffer instead of letting the base erase the background.
          OnPaint(New PaintEventArgs(bufferedGraphics.Graphics, ClientRectangle))
        Else
          MyBase.WndProc(m)
        End If

      Case WM_MessageEnum.Paint
        MyBase.WndProc(m)

      Case WM_MessageEnum.NCPaint
        MyBase.WndProc(m)

      Case WM_MessageEnum.KeyDown

        Dim key = CType(m.WParam, Keys)
        Select Case key

          ' Escape clears all selection and repaints.
          Case Keys.Escape
            SelectedIndex = -1
            If Me.SelectionMode <> SelectionMode.One Then
              SelectedIndices.Clear()
            End If
            Refresh()

          ' Enter raises ButtonClicked for the selected row without mouse arguments, then lets the
          ' base process the key.
          Case Keys.Return
            If SelectedIndex >= 0 Then
              OnButtonClicked(New ButtonClickedEventArgs(SelectedIndex, Items(SelectedIndex)))
            End If
            MyBase.WndProc(m)

          Case Else
            MyBase.WndProc(m)

        End Select

      Case WM_MessageEnum.Char
        ' Used to find a string in the item via key press.

        Dim now = DateTime.Now
        Dim timeSpan = now - keySaved
        keySaved = now

        ' Typing "a" and then "b" within 500 ms searches for "ab"; after a pause the search
        ' restarts from the single character. FindString matches item prefixes without regard to
        ' case.
        Dim key As Char = ChrW(m.WParam.ToInt32())
        If timeSpan.TotalMilliseconds < 500 Then
          keyHistory += key
        Else
          keyHistory = key
        End If

        Dim lenFind = FindString(keyHistory)
        ' A match becomes the selection and the base never sees the character; without a match the
        ' base handles it.
        If lenFind >= 0 Then
          SelectedIndex = lenFind
        Else
          MyBase.WndProc(m)
        End If

      Case WM_MessageEnum.MouseWheel
        ' If the helper does not take the message, the control focuses itself and lets the base
        ' scroll.
        If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
          Focus()
          MyBase.WndProc(m)
        End If

      Case Else
        MyBase.WndProc(m)

    End Select

  End Sub

End Class
