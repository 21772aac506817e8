' Hosts an editor control on a CadPanel and routes its keystrokes. Show stores the panel and the
' owning editor, sizes and anchors the control in one of four corners, and adds it to the panel's
' Controls. Hide removes it again. PreProcessMessage depends on Show having run first, because it
' reads ownerTransactor and cadPanel. Subclasses change placement, height and console key
' forwarding only by overriding the three Overridable properties.
Imports System.Windows.Forms
Imports MainClassLibrary

Public Class TransctionEditorBase

  ''' <summary>
  ''' Selects the corner Show anchors to. The Right variants place the control's right edge at
  ''' cadPanel.GetEditorLeft, and the Bottom variants keep a 35-pixel gap above the panel's bottom
  ''' edge.
  ''' </summary>
  Public Enum LocationTypeEnum
    BottomLeft = 0
    BottomRight = 1
    TopRight = 2
    TopLeft = 3
  End Enum

  Protected cadPanel As CadPanel
  Protected ownerTransactor As ItEditor

  Public Overridable ReadOnly Property ConsolePreProcessKeyMessages As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overridable ReadOnly Property LocationType As LocationTypeEnum
    Get
      Return LocationTypeEnum.BottomLeft
    End Get
  End Property

  Public Overridable ReadOnly Property PreferMaxHeight As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Goes by panel membership, not Visible. After Hide, cadPanel is still set but no longer
  ''' contains the control, so this returns False.
  ''' </summary>
  Public ReadOnly Property IsShowing As Boolean
    Get
      If (Me.cadPanel Is Nothing) OrElse (Not Me.cadPanel.Controls.Contains(Me)) Then
        Return False
      Else
        Return True
      End If
    End Get
  End Property

  ''' <summary>
  ''' Destroying the handle after removal means a later Show has to create a new handle. cadPanel is
  ''' kept, so IsShowing can still check it.
  ''' </summary>
  Public Overridable Sub Hide()
    If Not (Me.cadPanel Is Nothing) Then
      Me.cadPanel.Controls.Remove(Me)
      Me.DestroyHandle()
    End If
  End Sub

  Public Sub New()
    Me.InitializeComponent()
  End Sub

  Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
    MyBase.OnHandleDestroyed(e)
  End Sub

  ''' <summary>
  ''' KeyDown is offered to the owning editor first. Other key messages reach the console only when
  ''' ConsolePreProcessKeyMessages is True. Every remaining message returns False without calling
  ''' the base class.
  ''' </summary>
  Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
    Dim m1 As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)
    Select Case m1
      Case WM_MessageEnum.KeyDown
        If Me.ownerTransactor.EditorProcessKeyDown(m) Then
          Return True
        End If
    End Select
    If Me.ConsolePreProcessKeyMessages Then
      Select Case m1
        Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyUp, WM_MessageEnum.Char
          If Me.cadPanel.Console.PreProcessMessage(m) Then Return True
          ' Reached only when the console declines a key message. The base class then gets its
          ' usual turn.
          Return MyBase.PreProcessMessage(m)
      End Select
    End If
    Return False
  End Function

  Public Overridable Sub Show(ByVal cp As CadPanel, ByVal owner As ItEditor)
    Dim savedForeColor As System.Drawing.Color
    Dim savedBackColor As System.Drawing.Color
    Dim aWidth As Integer
    Dim aHeight As Integer
    Dim aLeft As Integer
    Dim aTop As Integer

    Me.SuspendRedraw()
    Me.cadPanel = cp
    Me.ownerTransactor = owner
    ' Only the height is clamped. For example, with GetMaxEditorHeight 300 and Height 400, aHeight
    ' becomes 300; with Height 250 it stays 250 unless PreferMaxHeight forces 300.
    aWidth = Me.Width
    If Me.PreferMaxHeight Then
      aHeight = cp.GetMaxEditorHeight
    Else
      aHeight = System.Math.Min(cp.GetMaxEditorHeight, Me.Height)
    End If
    Select Case Me.LocationType
      Case TransctionEditorBase.LocationTypeEnum.BottomLeft
        Me.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        aLeft = 10
        ' Worked example: with a ClientSize height of 600 and aHeight 200, aTop is 600 - 200 - 35
        ' = 365.
        aTop = cadPanel.ClientSize.Height - aHeight - 35
      Case TransctionEditorBase.LocationTypeEnum.BottomRight
        Me.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        aLeft = cadPanel.GetEditorLeft - Me.Width
        aTop = cadPanel.ClientSize.Height - aHeight - 35
      Case TransctionEditorBase.LocationTypeEnum.TopLeft
        Me.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        aLeft = 10
        aTop = 0
      Case TransctionEditorBase.LocationTypeEnum.TopRight
        Me.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        aLeft = cadPanel.GetEditorLeft - Me.Width
        aTop = 0
    End Select
    Me.SetBounds(aLeft, aTop, aWidth, aHeight)
    Me.Cursor = Cursors.Arrow
    ' ForeColor and BackColor are ambient in WinForms and would follow the new parent. Reassigning
    ' them after Controls.Add pins the colours the control had before it was added.
    savedForeColor = Me.ForeColor
    savedBackColor = Me.BackColor
    cp.Controls.Add(Me)
    Me.ForeColor = savedForeColor
    Me.BackColor = savedBackColor
    Me.ResumeRedraw(False)
  End Sub

End Class
