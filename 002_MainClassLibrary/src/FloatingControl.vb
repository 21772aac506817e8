' A hidden-by-default control that is shown over a parent form at given screen bounds and hides
' itself once the mouse leaves both it and an owner area. Show places it and starts a one-shot 500
' ms timer. Each tick either restarts the timer or hides the control. Escape sets DialogResult to
' Cancel and hides it, and hiding a visible control raises Hidden.
Imports IO1

Public Class FloatingControl : Inherits Control

  Private lDialogResult As DialogResult
  Private hideBounds, ownerBounds As Rectangle
  Private hideTimer As System.Timers.Timer
  Public Event Hidden As EventHandler

  Public Shadows Sub Hide()
    ' The early exit keeps Hidden from being raised twice when the control is already hidden.
    If Not Visible Then Exit Sub
    MyBase.Hide()
    RaiseEvent Hidden(Me, New EventArgs)
  End Sub

  Private Sub hideTimer_Elapsed(semder As Object, e As EventArgs)
    ' Rectangle.Contains excludes the right edge. With bounds (100,200,150,80), hideBounds is 160
    ' wide, so a cursor at x=255 still restarts the timer. Timers.Timer raises Elapsed off the UI
    ' thread, so Hide is marshalled back.
    If hideBounds.Contains(Cursor.Position) OrElse
       ownerBounds.Contains(Cursor.Position) Then hideTimer.Start() Else Me.TryBeginInvoke(New GenericDelegate(AddressOf Hide))
  End Sub

  Protected Overridable Sub Init()
    'Inherited classes can set their own parameters here.
  End Sub

  Public Sub New()
    ' Init runs before hideTimer is created, so an override that touches the timer would see
    ' Nothing.
    Init()
    Me.Visible = False
    hideTimer = New System.Timers.Timer(500)
    hideTimer.AutoReset = False
    AddHandler hideTimer.Elapsed, AddressOf hideTimer_Elapsed
    Me.AutoSize = False
  End Sub

  Protected Overrides Sub OnMouseLeave(e As EventArgs)
    hideTimer.Stop()
    ' Stop then Start restarts the full 500 ms interval after each mouse leave.
    hideTimer.Start()
    MyBase.OnMouseLeave(e)
  End Sub

  Public Sub Reset(ownerBoundsOnScreen As Rectangle, boundsOnScreen As Rectangle)
    lDialogResult = Windows.Forms.DialogResult.None
    ownerBounds = ownerBoundsOnScreen
    hideBounds = boundsOnScreen
    hideBounds.Width += 10
    ' Uses Me.Parent, so Reset needs the control to be parented already, as it is after Show.
    Me.Bounds = Me.Parent.RectangleToClient(boundsOnScreen)
    hideTimer.Start()
  End Sub

  Public Overridable Overloads Sub Show(parentForm As Form, ownerBoundsOnScreen As Rectangle, boundsOnScreen As Rectangle)
    lDialogResult = Windows.Forms.DialogResult.None
    ownerBounds = ownerBoundsOnScreen
    hideBounds = boundsOnScreen
    hideBounds.Width += 10
    Me.Bounds = parentForm.RectangleToClient(boundsOnScreen)
    parentForm.Controls.Add(Me)
    Me.BringToFront()
    Me.Visible = True
    hideTimer.Start()
  End Sub

  Public Overloads Sub Show()
    Throw New NotSupportedException
  End Sub

  Public Property DialogResult() As DialogResult
    Get
      Return lDialogResult
    End Get
    Set(value As DialogResult)
      lDialogResult = value
    End Set
  End Property

  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
    Select Case CType(m.Msg, WM_MessageEnum)
      Case WM_MessageEnum.KeyDown
        If m.WParam = 27 Then
          lDialogResult = DialogResult.Cancel
          Hide()
        Else
          MyBase.WndProc(m)
        End If
      Case Else
        MyBase.WndProc(m)
    End Select
  End Sub

End Class
