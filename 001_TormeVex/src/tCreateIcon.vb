' Captures a rectangular region of the drawing and saves the entities inside it as a PNG icon.
' BeginTransaction checks the current layer, shows the options panel and waits for a first pick;
' HandleEnteredData then runs twice, switching on mode. The first pick fixes the box centre and
' hooks TrackingPoint_Validated, which keeps resizing box around that centre with the icon's
' height-to-width ratio while DrawTemp outlines it. The second pick selects by box, asks for a
' file name, renders the selection to a bitmap and ends the transaction. EndTransaction unhooks
' the handler and disposes the options panel.
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports MainClassLibrary

Partial Public Class tCreateIcon

#Region "tCreateIcon"
   Inherits tTransactorConstrained
   Implements ItCommand, ItEditor

   ''' <summary>
   ''' Capture rectangle in drawing coordinates, kept centred on the base point by
   ''' TrackingPoint_Validated and used for both selection and rendering.
   ''' </summary>
   Private box As New Mainclasslibrary.BoxAligned
   Private optionsCtrl As OptionsControl
   ''' <summary>
   ''' Which pick HandleEnteredData expects next; it is reset to FirstPoint each time
   ''' BeginTransaction runs.
   ''' </summary>
   Private mode As ModeEnum = ModeEnum.FirstPoint

#Region "ItEditor"
   ''' <summary>
   ''' Returns True to suppress the undo mark; the command writes a file and adds no entities to the
   ''' drawing.
   ''' </summary>
   Public Overrides ReadOnly Property SuppressUndoMark As Boolean
      Get
         Return True
      End Get
   End Property

   Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
      MyBase.BeginTransaction(e)

      ' check current layer.
      If CadPanel.CurrentLayer.IsLocked Then
         EndTransaction(TransactorResultEnum.Failed, "failed; current layer is read-only.")
         Return
      End If

      If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
         Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
      End If

      ' The panel holds the icon width and height and the grips and alternate-colour options; it
      ' stays shown for the whole command and is read again at the second pick.
      optionsCtrl = New OptionsControl()
      optionsCtrl.Show(CadPanel, Me)
      mode = ModeEnum.FirstPoint
      SetConsolePrompt("Pick point: ")
   End Sub

   ''' <summary>
   ''' The outline is drawn only once a base point exists, after box has been converted to panel
   ''' coordinates.
   ''' </summary>
   Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
      MyBase.DrawTemp(g)

      Dim rect As RectangleF = CadPanel.ToPCS(box)
      If HasBasePoint Then
         g.DrawRectangle(CadPanel.CursorCP.TrackingPen, rect.X, rect.Y, rect.Width, rect.Height)
      End If
   End Sub

   Public Function EditorProcessKeyDown(ByVal m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown
      Return False
   End Function

   ''' <summary>
   ''' Also reached from the locked-layer check before optionsCtrl is created, hence the null test.
   ''' Unhooking Validated stops a finished command from resizing box.
   ''' </summary>
   Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
      If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
      If optionsCtrl IsNot Nothing Then optionsCtrl.Dispose()
      MyBase.EndTransaction(result, returnMessage)
   End Sub

   ''' <summary>
   ''' First pick: the cursor position becomes both the base and the tracking point and the box
   ''' location, and only then is Validated hooked, so resizing always has a centre to work from.
   ''' </summary>
   Protected Friend Overrides Sub HandleEnteredData()
      If mode = ModeEnum.FirstPoint Then
         BasePoint = CadPanel.CursorCP.LocationWCS
         TrackingPoint = CadPanel.CursorCP.LocationWCS
         Vector2d.Assign(BasePoint, box.Location)
         mode = ModeEnum.SecondPoint
         AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
      Else
         ' Second pick: the list starts empty and GetSelectionPreview fills it from the current
         ' entity list using box; an empty result ends as Failed before any dialog opens.
         Dim selList As New List(Of eEntity)({})
         CadPanel.GetSelectionPreview(CadPanel.CurrentEntityList, box, True, False, Nothing, selList, False)
         If selList.Count = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "nothing selected.")
            Return
         End If
         Dim sfd As New SaveFileDialog
         sfd.Title = "Save icon:"
         ' The initial folder is the resolved form of ".\" when the panel can resolve it,
         ' otherwise the desktop.
         Dim rp As New Mainclasslibrary.IO1.RelativePathRequestEventArgs(".\")
         CadPanel.RaiseRequestToResolveRelativePath(rp)
         If rp.IsResolved Then
            sfd.InitialDirectory = rp.ResolvedPath
         Else
            sfd.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
         End If
         ' The default name is Icon_ followed by the last command run.
         sfd.FileName = "Icon_" & CadPanel.MainTransactor.LastCommand
         sfd.Filter = "Png files: *.png|*.png"
         If sfd.ShowDialog(CadPanel) = DialogResult.OK Then
            ' Sorting by draw order makes the bitmap layer the entities in the drawing's own
            ' order.
            selList.Sort(eEntity.DrawOrderComparer)
            ' Scale from drawing width to icon pixels, with the ratio read as per inch and
            ' converted to drawing units. Example: width 16, annotation scale 1, box 4 wide gives
            ' 4 before conversion; the scale is passed on unrounded.
            Dim d As Double = Units.Convert(optionsCtrl.tbIconWidth.Number * CadPanel.CurrentLayout.AnnotationScale / box.Width, Units.GetUnits("in"), CadPanel.LengthUnits)
            ' The grip size is saved here so it can be restored after rendering; grips are shown
            ' only during the capture, at size 5 for icons 32 or more wide and 3 below that.
            Dim n0 As Integer = CadPanel.GripStyle.Size
            If optionsCtrl.chkbShowGrips.Checked Then
               For Each e As eEntity In selList
                  e.GripsVisible = True
               Next
               If optionsCtrl.tbIconWidth.Number >= 32 Then
                  CadPanel.GripStyle.Size = 5
               Else
                  CadPanel.GripStyle.Size = 3
               End If
            End If
            ' A transparent background together with the 32-bit ARGB format lets the saved PNG
            ' keep transparency around the entities.
            Dim drawargs As New DrawArgs(CadPanel.CurrentEntityList, Nothing, Nothing, Nothing, DrawContextEnum.Normal, optionsCtrl.chkbAlternate.Checked, Color.Transparent)
            Dim bmp As System.Drawing.Bitmap = CadPanelArea.GetBitmap(CadPanel.CurrentLayout, selList, box, d, Imaging.PixelFormat.Format32bppArgb, drawargs)
            ' Grip visibility and size are reset right after rendering, before the file is
            ' written.
            If optionsCtrl.chkbShowGrips.Checked Then
               For Each e As eEntity In selList
                  e.GripsVisible = False
               Next
               CadPanel.GripStyle.Size = n0
            End If
            bmp.Save(sfd.FileName, ImageFormat.Png)
            bmp.Dispose()
            EndTransaction(TransactorResultEnum.Successful, "saved to " & sfd.FileName)
         Else
            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
         End If
         sfd.Dispose()
      End If
   End Sub

   ''' <summary>
   ''' Re-centres box on the base point each time the tracking point is validated. Width is twice
   ''' the horizontal distance from the centre and height follows the icon's height-to-width ratio.
   ''' Example: base (10, 20), tracking x 13, icon 32 by 16 gives width 6, height 3 and a box from
   ''' (7, 18.5). Holding Shift snaps the tracking point back to the base and keeps the current
   ''' width, so only the ratio is reapplied.
   ''' </summary>
   Protected Sub TrackingPoint_Validated(sender As Object, e As EventArgs)
      If HasBasePoint Then
         Dim aspectRatio As Double = optionsCtrl.tbIconHeight.Number / optionsCtrl.tbIconWidth.Number
         Dim width As Double
         If My.Computer.Keyboard.ShiftKeyDown Then
            Vector2d.Assign(TrackingPoint, BasePoint)
            width = box.Width
         Else
            width = 2 * Math.Abs(TrackingPoint(0) - BasePoint(0))
         End If
         Dim height As Double = width * aspectRatio
         box.Width = width
         box.Height = height
         box.X = BasePoint(0) - width / 2
         box.Y = BasePoint(1) - height / 2
      End If
   End Sub
#End Region ' ItEditor

   ''' <summary>
   ''' Registers "CreateIcon" and the alias "ico", and suppresses the tracking line so only the box
   ''' outline is drawn.
   ''' </summary>
   Friend Sub New(ByVal cp As CadPanel)
      MyBase.New(cp, "CreateIcon")
      lCommands = {"CreateIcon", "ico"
                   }
      lStatusMessage = "Create icon: "
      lMonitorSelected = True
      SuppressTrackingLine = True
   End Sub
#End Region ' tCreateIcon

#Region "ItCommand"
   Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

   ''' <summary>
   ''' Category 5, the same value the cross-section commands return.
   ''' </summary>
   Public ReadOnly Property Category As Integer Implements ItCommand.Category
      Get
         Return 5
      End Get
   End Property

   Private lCommands As String()

   Public ReadOnly Property Commands As String() Implements ItCommand.Commands
      Get
         Return lCommands
      End Get
   End Property

   Private lEnabled As Boolean = True

   ''' <summary>
   ''' Setting raises EnabledChanged every time, even when the value is unchanged.
   ''' </summary>
   Public Property Enabled As Boolean Implements ItCommand.Enabled
      Get
         Return lEnabled
      End Get
      Set(ByVal value As Boolean)
         lEnabled = value
         RaiseEvent EnabledChanged(Me, New EventArgs)
      End Set
   End Property

   Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
      Get
         Return My.Resources.Icon_CreateIcon
      End Get
   End Property

   Public ReadOnly Property TipText As String Implements ItCommand.TipText
      Get
         Return "Create icon."
      End Get
   End Property
#End Region

   ''' <summary>
   ''' FirstPoint waits for the box centre; SecondPoint waits for the size pick that triggers the
   ''' capture.
   ''' </summary>
   Private Enum ModeEnum
      FirstPoint
      SecondPoint
   End Enum

End Class
