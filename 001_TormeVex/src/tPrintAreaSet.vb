''' <summary>
''' Sets the current layout's print area from a two-corner window picked on screen. The console
''' letters X, H and S instead select extents, hide the area or show it. BeginTransaction paginates
''' the layout and turns print-area display on if it was off. The first entered point becomes
''' BasePoint and seeds TrackingPoint. While a tracking point exists, DrawTemp draws the rubber-band
''' rectangle, and the second entry writes that box into PrintArea. Every layout change is made
''' between Open and Close of both the layout dictionary and the layout.
''' </summary>
Public Class tPrintAreaSet

  Inherits tTransactorConstrained
  Implements ItCommand

  ''' <summary>
  ''' Reused both for the preview rectangle and for the final print area.
  ''' </summary>
  Private box As MainClassLibrary.BoxAligned

  ''' <summary>
  ''' The prompt swaps to nextPrompt after the first corner and back to this one when Escape drops
  ''' that corner.
  ''' </summary>
  Private firstPrompt As String = "Pick first corner of print window or enter X to use extents or enter H to hide print area: "
  Private nextPrompt As String = "Pick second corner of print window or enter X to use extents or enter H to hide print area: "

  Private lCommands As String()
  Private lEnabled As Boolean

  ''' <summary>
  ''' Only these three letters are claimed as single-character commands.
  ''' </summary>
  Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
    Get
      Return cmd = "X"c OrElse cmd = "H"c OrElse cmd = "S"c
    End Get
  End Property

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)
    With Me.CadPanel.CurrentLayout
      .Paginate()
      If Not .ShowPrintArea Then
        Me.CadPanel.LayoutDictionary.Open()
        .Open()
        .ShowPrintArea = True
        .Close()
        Me.CadPanel.LayoutDictionary.Close()
      End If
    End With
    Me.box = New MainClassLibrary.BoxAligned

    SetConsolePrompt(Me.firstPrompt)

  End Sub

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)
    Select Case e.Control
      Case ConsoleControlEnum.Enter
        ' Enter cancels rather than accepting a window.
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        e.Handled = True
      Case ConsoleControlEnum.Escape
        ' Escape after the first corner only drops that corner and asks again; Escape with no
        ' corner cancels.
        If Me.HasTrackingPoint Then
          Me.TrackingPoint = Nothing
          SetConsolePrompt(Me.firstPrompt)
        Else
          EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If
        e.Handled = True
    End Select
  End Sub

  Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
    Select Case cmd
      Case "X"c
        Me.CadPanel.LayoutDictionary.Open()
        Me.CadPanel.CurrentLayout.Open()
        ' X sets UseCadPanelExtents and leaves the stored PrintArea unchanged.
        Me.CadPanel.CurrentLayout.UseCadPanelExtents = True
        Me.CadPanel.CurrentLayout.Close()
        Me.CadPanel.LayoutDictionary.Close()
        EndTransaction(TransactorResultEnum.Successful, "Print area set to extents.")

      Case "H"c
        Me.CadPanel.LayoutDictionary.Open()
        With Me.CadPanel.CurrentLayout
          .Open()
          ' H and S change only visibility and end the command without touching the window.
          .ShowPrintArea = False
          .Close()
        End With
        Me.CadPanel.LayoutDictionary.Close()
        EndTransaction(TransactorResultEnum.Successful, "Print area hidden.")

      Case "S"c
        Me.CadPanel.LayoutDictionary.Open()
        With Me.CadPanel.CurrentLayout
          .Open()
          .ShowPrintArea = True
          .Close()
        End With
        Me.CadPanel.LayoutDictionary.Close()
        EndTransaction(TransactorResultEnum.Successful, "Print area shown.")
    End Select
  End Sub

  Protected Friend Overrides Sub HandleEnteredData()
    ' A tracking point exists only after the first corner, so its presence tells which corner this
    ' entry is.
    If Me.HasTrackingPoint Then ' got 2nd corner
      Suspend()
      Me.box.SetValues(Me.BasePoint, Me.TrackingPoint)
      Me.CadPanel.LayoutDictionary.Open()
      Me.CadPanel.CurrentLayout.Open()
      ' UseCadPanelExtents is cleared before the box spanned by BasePoint and TrackingPoint is
      ' copied into PrintArea.
      Me.CadPanel.CurrentLayout.UseCadPanelExtents = False
      Me.CadPanel.CurrentLayout.PrintArea.SetValues(Me.box)
      Me.CadPanel.CurrentLayout.Close()
      Me.CadPanel.LayoutDictionary.Close()
      EndTransaction(TransactorResultEnum.Successful, " print area defined.")
    Else ' got first corner
      ' The cursor's ReturnLocation becomes the fixed corner, and the tracking point starts as a
      ' clone of it.
      Me.BasePoint = Me.CadPanel.CursorCP.ReturnLocation
      Me.TrackingPoint = Me.BasePoint.Clone
      SetConsolePrompt(Me.nextPrompt)
      ' Repaints so that DrawTemp starts showing the rectangle.
      Me.CadPanel.Refresh()
    End If
  End Sub

  Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
    MyBase.DrawTemp(g)
    If Me.HasTrackingPoint Then
      ' The box is rebuilt from both corners on each paint and converted with ToPCS before it is
      ' drawn with the cursor's tracking pen.
      Me.box.SetValues(Me.BasePoint, Me.TrackingPoint)
      Dim rf As RectangleF = Me.CadPanel.ToPCS(Me.box)
      g.DrawRectangle(Me.CadPanel.CursorCP.TrackingPen, rf.X, rf.Y, rf.Width, rf.Height)
    End If
  End Sub

  ''' <summary>
  ''' Enabled starts True here, in the constructor, rather than at the field.
  ''' </summary>
  Friend Sub New(ByVal cp As CadPanel)
    MyBase.New(cp, "PrintAreaSet")
    Me.lCommands = {"PrintAreaSet", "pa"}
    Me.lEnabled = True
    Me.lMonitorSelected = True
    Me.lStatusMessage = "Set print area: "
    Me.SuppressTrackingLine = True
  End Sub

  ''' <summary>
  ''' Uses the zoom cursor mode while corners are picked.
  ''' </summary>
  Protected Friend Overrides Sub SetCursor()
    Me.CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Zoom)
  End Sub

#Region " ItCommand: "

  Public Event EnabledChanged(sender As Object, e As System.EventArgs) Implements ItCommand.EnabledChanged

  Public ReadOnly Property Category() As Integer Implements ItCommand.Category
    Get
      Return CadPanel.CommandCategoryEnum.Printing
    End Get
  End Property

  Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
    Get
      Return Me.lCommands
    End Get
  End Property

  Public Property Enabled() As Boolean Implements ItCommand.Enabled
    Get
      Return Me.lEnabled
    End Get
    Set(ByVal value As Boolean)
      Me.lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

  Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_PrintArea
    End Get
  End Property

  Public ReadOnly Property TipText() As String Implements ItCommand.TipText
    Get
      Return "Set print area."
    End Get
  End Property

#End Region

End Class
