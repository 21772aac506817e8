' Defines helper types nested in the CadPanel control: event arguments for clipboard reads, the
' pens and brushes used to draw grips, a monitor that lets a long regeneration stop when the user
' acts, and a toolbar button that draws a small arrow over its image to match its checked state.
' GripStyleClass keeps each grip state's pen and its alpha-150 brush in step, and raises Changed
' only when a value actually changes. RegenMonitorClass has to be started with BeginMonitoring,
' which registers it as an application message filter, and stopped with EndMonitoring. In between,
' the filter notes input aimed at the panel and CheckIfCanceled reports it no more often than the
' timeout allows.
Imports System.Drawing.Drawing2D
Imports MainClassLibrary
Imports MainClassLibrary.WM_MessageEnum

Partial Public Class CadPanel
  Inherits Panel
  Implements IHelpProvider, IRaisesObjectChangedEvent, IRaisesStatusEvents, ITransformPCS, IUnitsProvider

  Public Class ClipboardReadEventArgs
    Inherits EventArgs

    Public Property Cancel As Boolean
    Public ReadOnly Property EntitiesRead As MainClassLibrary.List(Of eEntity)
    Public Property Message As String

    Public Sub New(ByRef entitiesRead As MainClassLibrary.List(Of eEntity))
      Me.EntitiesRead = entitiesRead
    End Sub

  End Class

  Public Delegate Sub ReadingFromClipboardEventHandler(ByVal sender As Object, ByVal e As ClipboardReadEventArgs)

  Partial Public Class GripStyleClass

    ''' <summary>
    ''' Backing value for Size, stored as Single although the property exposes Integer; 9 is the
    ''' default grip size.
    ''' </summary>
    Private lSize As Single = 9

    Public Property DefaultColor As Color
      Get
        Return defaultPen.Color
      End Get
      Set(value As Color)
        ' The early exit stops Changed from firing when a colour is set to its current value.
        If DefaultColor = value Then Exit Property
        defaultPen.Color = value
        ' The fill brush follows the pen colour at alpha 150 of 255, so grip fills stay partly
        ' see-through; LockedColor has no brush to update.
        defaultBrush.Color = Color.FromArgb(150, defaultPen.Color)
        RaiseEvent Changed(Me, New ObjectChangedEventArgs(Me, "DefaultColor"))
      End Set
    End Property

    Public Property HighlightedColor As Color
      Get
        Return highlightedPen.Color
      End Get
      Set(value As Color)
        If HighlightedColor = value Then Exit Property
        highlightedPen.Color = value
        highlightedBrush.Color = Color.FromArgb(150, highlightedPen.Color)
        RaiseEvent Changed(Me, New ObjectChangedEventArgs(Me, "HighlightedColor"))
      End Set
    End Property

    Public Property LockedColor As Color
      Get
        Return lockedPen.Color
      End Get
      Set(value As Color)
        If LockedColor = value Then Exit Property
        lockedPen.Color = value
        RaiseEvent Changed(Me, New ObjectChangedEventArgs(Me, "LockedColor"))
      End Set
    End Property

    Public Property SelectedColor As Color
      Get
        Return selectedPen.Color
      End Get
      Set(value As Color)
        If SelectedColor = value Then Exit Property
        selectedPen.Color = value
        selectedBrush.Color = Color.FromArgb(150, selectedPen.Color)
        RaiseEvent Changed(Me, New ObjectChangedEventArgs(Me, "SelectedColor"))
      End Set
    End Property

    Public Property TrackingColor As Color
      Get
        Return trackingPen.Color
      End Get
      Set(value As Color)
        If TrackingColor = value Then Exit Property
        trackingPen.Color = value
        trackingBrush.Color = Color.FromArgb(150, trackingPen.Color)
        RaiseEvent Changed(Me, New ObjectChangedEventArgs(Me, "TrackingColor"))
      End Set
    End Property

    ''' <summary>
    ''' The attribute declares a range of 3 through 27; the setter itself does not check it.
    ''' </summary>
    <NumericValidationAttributes(UseRangeEnum.Both, 3, 27, False, False, False)>
    Public Property Size As Integer
      Get
        Return lSize
      End Get
      Set(value As Integer)
        If Size = value Then Exit Property
        lSize = value
        RaiseEvent Changed(Me, New ObjectChangedEventArgs(Me, "Size"))
      End Set
    End Property

    Public Sub New()
      defaultPen = New Pen(Color.FromArgb(255, 61, 123, 255), 1)
      defaultBrush = New SolidBrush(Color.FromArgb(150, defaultPen.Color))
      highlightedPen = New Pen(Color.FromArgb(255, Color.LightGreen), 1)
      highlightedBrush = New SolidBrush(Color.FromArgb(150, highlightedPen.Color))
      lockedPen = New Pen(Color.FromArgb(150, Color.Gray), 1)
      selectedPen = New Pen(Color.FromArgb(255, Color.Red), 1)
      selectedBrush = New SolidBrush(Color.FromArgb(150, selectedPen.Color))
      trackingPen = New Pen(Color.FromArgb(255, Color.Yellow), 1)
      trackingBrush = New SolidBrush(Color.FromArgb(150, trackingPen.Color))
      ' Only these three pens get round joins; the locked and tracking pens keep the default join.
      For Each gripPen In {defaultPen, highlightedPen, selectedPen}
        gripPen.LineJoin = LineJoin.Round
      Next
    End Sub
  End Class

  ''' <summary>
  ''' Lets a long redraw poll whether the user has acted. It looks at the input that a message filter
  ''' saw for the panel at most once every RegenTimeOut milliseconds (default 25).
  ''' </summary>
  Public Class RegenMonitorClass
    Implements ICancelMonitor, IMessageFilter

    Private beganMonitoringTime As DateTime
    Private lCadPanel As CadPanel
    Private inputPending As Boolean
    Private lIsCanceled As Boolean
    Private lIsChecking As Boolean
    Private lIsMonitoring As Boolean
    Private lIsRefreshing As Boolean
    Private lLastCheck As DateTime
    ''' <summary>
    ''' Minimum number of milliseconds between two real checks in CheckIfCanceled.
    ''' </summary>
    Private lRegenTimeOut As Integer = 25

    Public ReadOnly Property IsCanceled As Boolean Implements ICancelMonitor.IsCanceled
      Get
        Return lIsCanceled
      End Get
    End Property

    Public ReadOnly Property IsChecking As Boolean
      Get
        Return lIsChecking
      End Get
    End Property

    Public ReadOnly Property IsMonitoring As Boolean
      Get
        Return lIsMonitoring
      End Get
    End Property

    Public ReadOnly Property LastCheck As DateTime
      Get
        Return lLastCheck
      End Get
    End Property

    Public Property RegenTimeOut As Integer
      Get
        Return lRegenTimeOut
      End Get
      Set(value As Integer)
        lRegenTimeOut = value
      End Set
    End Property

    ''' <summary>
    ''' Resets the cancel state, starts the throttle clock and registers the filter; the filter
    ''' stays in the application's message loop until EndMonitoring removes it.
    ''' </summary>
    Public Sub BeginMonitoring() Implements ICancelMonitor.BeginMonitoring
      beganMonitoringTime = Date.Now
      lIsCanceled = False
      lIsMonitoring = True
      lLastCheck = Date.Now
      inputPending = False
      Application.AddMessageFilter(Me)
    End Sub

    Public Function CheckIfCanceled() As Boolean Implements ICancelMonitor.CheckIfCanceled
      ' While the panel is flushing all transactors, no cancel is reported, even one that was
      ' already recorded.
      If lCadPanel.lIsFlushingAllTransactors Then Return False
      ' Once set, a cancel stays reported until BeginMonitoring or Restart clears it.
      If lIsCanceled Then Return True
      ' This is the throttle: with the default of 25, a call made 10 ms after the last check
      ' returns False without looking at pending input.
      If (Date.Now - lLastCheck).TotalMilliseconds < lRegenTimeOut Then Return False
      lIsChecking = True
      ' PreFilterMessage records the input that arrived since monitoring began.
      lIsCanceled = inputPending
      lIsChecking = False
      lLastCheck = Date.Now
      Return lIsCanceled
    End Function

    Public Sub EndMonitoring() Implements ICancelMonitor.EndMonitoring
      lIsMonitoring = False
      Application.RemoveMessageFilter(Me)
    End Sub

    ''' <summary>
    ''' While panning, a mouse move or left press cancels. Otherwise a key press or a wheel turn
    ''' cancels. Only messages for this panel's handle count; none is held back.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
      ' The panning flag is read as each message arrives, so whether an input counts depends on
      ' whether a pan is in progress at that moment.
      If m.HWnd = lCadPanel.Handle Then
        Select Case CType(m.Msg, WM_MessageEnum)
          Case WM_MessageEnum.MouseMove, WM_MessageEnum.LeftButtonDown
            If lCadPanel.lIsPanning Then inputPending = True
          Case WM_MessageEnum.KeyDown, WM_MessageEnum.MouseWheel
            If Not lCadPanel.lIsPanning Then inputPending = True
        End Select
      End If
      Return False
    End Function

    Public Sub New(ByVal cp As CadPanel)
      lCadPanel = cp
    End Sub

    ''' <summary>
    ''' Clears the cancel and pending-input state but leaves the message filter registered.
    ''' </summary>
    Public Sub Restart() Implements ICancelMonitor.Restart
      lIsCanceled = False
      inputPending = False
      lLastCheck = Date.Now
    End Sub
  End Class

  Private Class CategoryToolStripButton
    Inherits ToolStripButton

    Private lBaseImage As Bitmap
    Private lArrowImage As Bitmap

    ''' <summary>
    ''' Setting BaseImage does not redraw the button; UpdateImage has to run afterwards and needs a
    ''' base image to clone.
    ''' </summary>
    Public Property BaseImage As Bitmap
      Get
        Return lBaseImage
      End Get
      Set(ByVal value As Bitmap)
        lBaseImage = value
      End Set
    End Property

    Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)
      MyBase.OnCheckedChanged(e)
      UpdateImage()
    End Sub

    Public Sub UpdateImage()
      Dim arrow As Point()
      ' When checked, the triangle points up (apex at y = 12 above a base at y = 15); when
      ' unchecked, it is flipped to point down.
      If Me.Checked Then
        arrow = New Point() {New Point(9, 15), New Point(15, 15),
                             New Point(12, 12)}
      Else
        arrow = New Point() {New Point(9, 12), New Point(15, 12),
                             New Point(12, 15)}
      End If
      Dim bmp As Bitmap = CType(lBaseImage.Clone, Bitmap)
      Using grfx As Graphics = Graphics.FromImage(bmp)
        grfx.FillPolygon(Brushes.White, arrow)
        grfx.DrawPolygon(Pens.Black, arrow)
      End Using
      ' The previous arrow image is disposed only after the button holds the new one, so the
      ' button never displays a disposed bitmap.
      Dim oldImage As Bitmap = lArrowImage
      lArrowImage = bmp
      Me.Image = bmp
      If oldImage IsNot Nothing Then oldImage.Dispose()
    End Sub

  End Class


End Class
