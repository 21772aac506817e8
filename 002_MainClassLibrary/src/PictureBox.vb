' Displays an image in a panel with mouse-drag panning and wheel zooming, painting through a
' double buffer, and can rotate or shrink a bitmap and save the result. An image arrives through
' PicturePath, which loads a file, or through Image, which stores it, prepares a display copy in
' imageR and calls ResetLayout to fit and centre it in layoutRectangle. The mouse handlers move or
' scale layoutRectangle, and OnPaint draws imageR into it. A nested GraphicsManagerClass wraps the
' buffer's Graphics, is edited in a property editor shown by a checkbox, and raises Changed so the
' control repaints. CreateBuffers replaces both the buffer and the manager on each resize.
Imports MainClassLibrary.IO1
Imports MainClassLibrary.PropertyEditor
Imports System.Drawing.Imaging.ImageAttributes
Imports System.Drawing.Imaging.ColorMatrix
Imports System.Drawing.Imaging
Imports System.Drawing.Imaging.PixelFormat
Imports System.Drawing.Text.TextRenderingHint
Imports System.Drawing.Drawing2D.CompositingMode
Imports System.Drawing.Drawing2D.DashStyle
Imports System.Drawing.Drawing2D.CompositingQuality
Imports System.Drawing.Drawing2D.InterpolationMode
Imports System.IO
Imports System.Drawing.Drawing2D


Public Class PictureBox
	Inherits System.Windows.Forms.Panel

	Private chkbShowOptions As Checkbox

	Private cursorClosed As System.Drawing.Icon

	Private cursorOpen As System.Drawing.Icon

	''' <summary>
	''' Back buffer that OnPaint draws into and then renders. It is reallocated by CreateBuffers, so
	''' any Graphics settings held on it are lost on resize.
	''' </summary>
	Private graphicsBuffer As System.Drawing.BufferedGraphics

	Private graphicsBufferContext As System.Drawing.BufferedGraphicsContext

	Private bufferTargetGraphics As System.Drawing.Graphics

	Private graphicsManager As GraphicsManagerClass

	''' <summary>
	''' Keeps the bytes behind a Bitmap loaded by PicturePath. It is held for as long as that Bitmap
	''' exists and disposed on the next load or when the handle is destroyed.
	''' </summary>
	Private imageStream As System.IO.MemoryStream

	Private lErrorMessage As String

	''' <summary>
	''' Full image as loaded or assigned. Rotate and shrink work on this one, never on imageR.
	''' </summary>
	Private lImage As Image

	''' <summary>
	''' Display copy drawn by OnPaint. It is the same object as lImage unless GetReducedBmp made a
	''' smaller bitmap, which is how the code tells that a reduction happened.
	''' </summary>
	Private imageR As Image

	''' <summary>
	''' Pixel bounds of imageR, not lImage, so zoom is measured against the display copy's size.
	''' </summary>
	Private imageBounds As RectangleF

	Private isPanning As Boolean

	''' <summary>
	''' Current on-screen position and size of the image. layoutRectangleOld holds the committed
	''' position that a pan is measured from.
	''' </summary>
	Private layoutRectangle As RectangleF

	Private layoutRectangleOld As RectangleF

	''' <summary>
	''' Zoom limits set by ResetLayout. OnMouseWheel keeps zoom inside them.
	''' </summary>
	Private maxZoomScale As Double

	Private minZoomScale As Double

	Private panningBasePoint As PointF

	Private peGraphicsManager As PropertyEditor.Container

	Private lPicturePath As String

	Private lSuppressShowOptions As Boolean

	''' <summary>
	''' Scale from imageR pixels to client pixels. 1 means one image pixel per screen pixel.
	''' </summary>
	Private zoom As Single

	Public Property Image() As Image
		Get
			Return lImage
		End Get
		Set(ByVal value As Image)
			' The path is cleared on every assignment. PicturePath sets its own value only after
			' this setter returns, so the path survives only for loads made through it.
			lPicturePath = ""
			' A reduced copy is disposed only when it is a separate object. Otherwise disposing
			' lImage below covers it.
			If Not imageR Is Nothing AndAlso Not imageR Is lImage Then
				imageR.Dispose()
				imageR = Nothing
			End If
			If Not lImage Is Nothing Then
				lImage.Dispose()
			End If
			lImage = value
			If value Is Nothing Then
				lImage = value
				lErrorMessage = ""
				If chkbShowOptions.Visible Then chkbShowOptions.Visible = False
				If peGraphicsManager.Visible Then peGraphicsManager.Visible = False
			Else
				' Only an exact Bitmap type gets the size check and a possible reduced copy.
				' Metafiles and other Image types are drawn as they are.
				If lImage.GetType Is GetType(Bitmap) Then
					GetReducedBmp(CType(lImage, Bitmap))
				Else
					imageR = lImage
				End If
				If Not lSuppressShowOptions Then
					' Metafiles hide the options, since rotate and shrink refuse them. For other
					' images the editor follows the checkbox state.
					If lImage.GetType Is GetType(Metafile) Then
						chkbShowOptions.Visible = False
						peGraphicsManager.Visible = False
					Else
						chkbShowOptions.Visible = True
						peGraphicsManager.Visible = chkbShowOptions.Checked
					End If
				End If
				ResetLayout()
			End If
		End Set
	End Property

	Public ReadOnly Property ErrorMessage As String
		Get
			Return lErrorMessage
		End Get
	End Property

	Public Property PicturePath() As String
		Get
			Return lPicturePath
		End Get
		Set(ByVal value As String)
			' The previous stream is released before any branch. A failed load therefore cannot
			' leave a stale stream behind.
			If Not imageStream Is Nothing Then imageStream.Dispose()
			' An empty or missing path is not an error: the image is cleared and no message is
			' shown.
			If value = "" OrElse Not System.IO.File.Exists(value) Then
				lPicturePath = ""
				Image = Nothing
				lErrorMessage = ""
				Exit Property
			End If

			Dim ex As Exception = Nothing
			If value.ToLower.EndsWith(".ico") Then
				Dim newIcon As Icon
				Try
					newIcon = New Icon(value)
				Catch exError As Exception
					ex = exError
					GoTo LoadError
				End Try
				' The icon is converted to a bitmap and assigned before its handle is destroyed
				' and the Icon is disposed. The ToBitmap result is what stays displayed.
				Image = newIcon.ToBitmap
				ImageInfo.DestroyIcon(newIcon.Handle)
				newIcon.Dispose()
			ElseIf ImageInfo.HasMetafileExtension(value) Then
				Try
					Image = New Metafile(value)
				Catch exError As Exception
					ex = exError
					GoTo LoadError
				End Try
			Else
				' The file is read fully into memory and closed, so the file is not held open
				' while the image is shown. The Bitmap is then built from a MemoryStream that must
				' outlive it.
				Dim bytes As Byte()
				Dim newstream As MemoryStream
				Try
					Using stream As New System.IO.FileStream(value, FileMode.Open, FileAccess.Read)
						ReDim bytes(CInt(stream.Length - 1))
						stream.Read(bytes, 0, CInt(stream.Length))
						stream.Close()
					End Using
				Catch exError As Exception
					ex = exError
					GoTo LoadError
				End Try
				Try
					newstream = New MemoryStream(bytes.Length)
					newstream.Write(bytes, 0, bytes.Length)
				Catch exError As Exception
					ex = exError
					GoTo LoadError
				End Try
				' The stream is stored in the field before the Bitmap is made from it, so it stays
				' reachable and is disposed by the next load or by OnHandleDestroyed.
				imageStream = newstream
				Try
					Image = New Bitmap(imageStream)
				Catch exError As Exception
					ex = exError
					GoTo LoadError
				End Try
			End If
			' Set after the Image setter has cleared it. Swapping these two steps would leave the
			' path empty.
			lPicturePath = value
			lErrorMessage = ""
			Exit Property

LoadError:
			' Set directly rather than through Image, so imageR, the options controls and the
			' layout are not touched. With lImage at Nothing, OnPaint draws lErrorMessage in place
			' of the picture.
			lImage = Nothing
			lErrorMessage = "Sorry, the picture file could not be loaded." & _
				vbLf & "Path: " & value & _
			vbLf & "Exception message: " & ex.Message


		End Set
	End Property

	Public Property SuppressShowOptions() As Boolean
		Get
			Return lSuppressShowOptions
		End Get
		Set(ByVal value As Boolean)
			lSuppressShowOptions = value
		End Set
	End Property


	''' <summary>
	''' Binds the manager to the editor only while it is shown, and unbinds it when hidden.
	''' </summary>
	Private Sub chkbShowOptions_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		Dim chkbShowOptions As Checkbox = CType(sender, Checkbox)
		If chkbShowOptions.Checked Then
			peGraphicsManager.SetBoundItem(graphicsManager)
			peGraphicsManager.Visible = True
		Else
			peGraphicsManager.ClearBoundItems()
			peGraphicsManager.Visible = False
		End If
	End Sub

	''' <summary>
	''' Rebuilds the back buffer for the current size and creates a new GraphicsManagerClass around
	''' its Graphics. A zero width or height allocates nothing and leaves the previous buffer in
	''' place.
	''' </summary>
	Private Sub CreateBuffers()
		If Width = 0 OrElse Height = 0 Then
			Exit Sub
		End If

		' The old manager's handler is removed so that it no longer calls Refresh. Each resize
		' builds a new manager; border, shrink and save settings are copied over to it.
		Dim oldManager As GraphicsManagerClass = Nothing
		If Not graphicsBuffer Is Nothing Then
			graphicsBuffer.Dispose()
			If Not bufferTargetGraphics Is Nothing Then bufferTargetGraphics.Dispose()
			RemoveHandler graphicsManager.Changed, AddressOf graphicsManager_Changed
			oldManager = graphicsManager
		End If

		' The control Graphics is kept in bufferTargetGraphics, because the buffer renders onto it
		' and it is disposed on the next rebuild.
		Dim graphics As System.Drawing.Graphics = CreateGraphics()
		bufferTargetGraphics = graphics
		graphicsBuffer = graphicsBufferContext.Allocate(graphics, DisplayRectangle)
		graphicsManager = New GraphicsManagerClass(graphicsBuffer.Graphics)
		graphicsBuffer.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
		' Compositing, smoothing and pixel-offset settings lived on the disposed buffer Graphics,
		' so they return to defaults here. Only interpolation is set explicitly, to
		' NearestNeighbor.
		graphicsManager.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
		If Not oldManager Is Nothing Then
			graphicsManager.DrawImageBorder = oldManager.DrawImageBorder
			graphicsManager.SaveQuality = oldManager.SaveQuality
			graphicsManager.ShrinkInterpolationMode = oldManager.ShrinkInterpolationMode
			graphicsManager.ShrinkPercentage = oldManager.ShrinkPercentage
			graphicsManager.ShrinkSuffix = oldManager.ShrinkSuffix
		End If
		AddHandler graphicsManager.Changed, AddressOf graphicsManager_Changed
		' Rebinds the editor to the new manager. It is Nothing only during the constructor's first
		' call, which runs after the editor is built here, so in practice it is already set.
		If Not peGraphicsManager Is Nothing Then peGraphicsManager.SetBoundItem(graphicsManager)
	End Sub

	''' <summary>
	''' Makes imageR. Bitmaps up to 10,000,000 pixels are used as they are. Larger ones have both
	''' sides divided by pixels/10,000,000. For example, 5000x4000 (20,000,000 pixels) gives a ratio
	''' of 2 and a 2500x2000 copy.
	''' </summary>
	Private Sub GetReducedBmp(ByVal bmp As Bitmap)
		Dim sizeF As SizeF = bmp.Size
		Dim sizeMaxRatio As Single = 1
		Dim numPixels As Long = CLng(bmp.Width) * CLng(bmp.Height)
		If numPixels > 10000000 Then
			sizeMaxRatio = numPixels / 10000000.0F
		Else
			Me.imageR = bmp
			Exit Sub
		End If
		sizeF.Width = sizeF.Width / sizeMaxRatio
		sizeF.Height = sizeF.Height / sizeMaxRatio
		Dim sizeRounded As Size = Size.Round(sizeF)
		imageR = New Bitmap(bmp, sizeRounded)
	End Sub

	''' <summary>
	''' Repaints whenever a rendering setting on the manager changes, so edits in the property
	''' editor show at once.
	''' </summary>
	Private Sub graphicsManager_Changed( _
	ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
		Refresh()
	End Sub

	Public Sub New()
		' MaximumBuffer is set to the screen size so that back buffers up to full-screen size can
		' be kept in the context rather than made temporary.
		graphicsBufferContext = New BufferedGraphicsContext
		graphicsBufferContext.MaximumBuffer = My.Computer.Screen.Bounds.Size
		chkbShowOptions = New Checkbox
		chkbShowOptions.Name = "chkbShowOptions"
		chkbShowOptions.Text = "Show options"
		chkbShowOptions.Cursor = Cursors.Default
		chkbShowOptions.Location = New Point(3, ClientSize.Height - chkbShowOptions.Height)
		chkbShowOptions.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
		chkbShowOptions.Visible = False
		chkbShowOptions.AutoSize = False
		chkbShowOptions.Width = 130
		AddHandler chkbShowOptions.CheckedChanged, AddressOf Me.chkbShowOptions_CheckedChanged
		Me.Controls.Add(chkbShowOptions)

		'*****************************
		peGraphicsManager = New MainClassLibrary.PropertyEditor.Container
		peGraphicsManager.Name = "peGraphicsManager"
		peGraphicsManager.Cursor = Cursors.Default
		peGraphicsManager.BorderStyle = BorderStyle.Fixed3D
		peGraphicsManager.Size = New Size(250, 320)
		peGraphicsManager.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
		peGraphicsManager.Location = New Point(3, chkbShowOptions.Top - peGraphicsManager.Height)
		peGraphicsManager.Font = Font
		peGraphicsManager.Visible = False

		' interpModes and interpNames are parallel arrays: entry i of one labels entry i of the
		' other. Both are reused for the shrink interpolation combo.
		Dim interpModes() As Drawing2D.InterpolationMode = {High, Low, NearestNeighbor, _
		HighQualityBicubic, Bicubic, Bilinear, HighQualityBilinear}
		Dim interpNames() As String = {"High", "Low", "Nearest Neighbor", _
		"High Quality Bicubic", "Bicubic", "Bilinear", "High Quality Bilinear"}

		' Each property-name string, such as "DrawImageBorder", equals a GraphicsManagerClass
		' property name, and that is the item bound by SetBoundItem. Renaming either side would
		' break the pairing.
		peGraphicsManager.Add(New PropertyEditor.CheckBox(peGraphicsManager, "Draw image border", "DrawImageBorder", _
		"Determines whether a border will be drawn around the image", False, Nothing, Nothing, Nothing, Nothing, Nothing))

		peGraphicsManager.Add(New PropertyEditor.ComboBoxEnum(peGraphicsManager, "Compositing Mode", "CompositingMode", _
		GetType(Drawing2D.CompositingMode), "", False, Nothing, Nothing, Nothing, Nothing, 13))

		peGraphicsManager.Add(New PropertyEditor.ComboBoxEnum(peGraphicsManager, "Compositing Quality", "CompositingQuality", _
		GetType(Drawing2D.CompositingQuality), "", False, Nothing, Nothing, Nothing, Nothing, 13))

		peGraphicsManager.Add(New PropertyEditor.ComboBoxEnum(peGraphicsManager, "Interpolation Mode", "InterpolationMode", _
		interpModes, interpNames, "", False, Nothing, Nothing, Nothing, Nothing, 13))

		peGraphicsManager.Add(New PropertyEditor.ComboBoxEnum(peGraphicsManager, "Smoothing Mode", "SmoothingMode", _
		 GetType(Drawing2D.SmoothingMode), "", False, Nothing, Nothing, Nothing, Nothing, 13))

		' The save-related settings form a separate group and are read by SaveShrunkenPicture and
		' RotatePicture, not by painting.
		Dim controlsList As New List(Of MainClassLibrary.PropertyEditor.Control)
		controlsList.Add(New PropertyEditor.TextBox(peGraphicsManager, "Percentage", "ShrinkPercentage", "", False, Nothing, Nothing, Nothing, Nothing), False)
		controlsList.Add(New PropertyEditor.TextBox(peGraphicsManager, "Suffix", "ShrinkSuffix", "", False, Nothing, Nothing, Nothing, Nothing), False)
		controlsList.Add(New PropertyEditor.ComboBoxEnum(peGraphicsManager, "Interpolation Mode", "ShrinkInterpolationMode", interpModes, interpNames, "", False, Nothing, Nothing, Nothing, Nothing, 13), False)
		controlsList.Add(New PropertyEditor.NumericTextBox(peGraphicsManager, "Save Quality", "SaveQuality", "", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
		peGraphicsManager.AddGroup("Save shrunk", controlsList)

		Me.Controls.Add(peGraphicsManager)
		'************************************

		CreateBuffers()
		Me.cursorOpen = My.Resources.Icon20_HandOpen
		Me.cursorClosed = My.Resources.Icon20_HandClosed
		Me.Cursor = New Cursor(cursorOpen.Handle)
	End Sub

	Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
		If Not imageStream Is Nothing Then imageStream.Dispose()
		MyBase.OnHandleDestroyed(e)
	End Sub

	''' <summary>
	''' Left or middle button starts a pan. The current layout is snapshotted so the drag can be
	''' measured from it.
	''' </summary>
	Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
		If e.Button = Windows.Forms.MouseButtons.Middle OrElse e.Button = Windows.Forms.MouseButtons.Left Then
			Me.Cursor = New Cursor(cursorClosed.Handle)
			Me.layoutRectangleOld = Me.layoutRectangle
			panningBasePoint = e.Location
			Me.isPanning = True
		End If
		MyBase.OnMouseDown(e)
	End Sub

	Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
		' Takes focus on any mouse move so wheel messages reach this control.
		If Not Me.Focused Then Focus()
		If isPanning Then
			' Offsets are measured from the press point and applied to the snapshot, not
			' accumulated per move.
			Dim deltaX As Single = e.X - panningBasePoint.X
			Dim deltaY As Single = e.Y - panningBasePoint.Y
			' If the image is narrower than the client, a move is clamped so the image edges stay
			' inside the client. If it is wider, a move is clamped so no client edge is uncovered.
			' Min(0, …) and Max(0, …) keep an already out-of-range image from jumping, only
			' blocking further movement in that direction.
			If Me.layoutRectangle.Width < Me.ClientSize.Width Then
				If deltaX < 0 Then
					deltaX = Math.Max(deltaX, Math.Min(0, Me.ClientRectangle.Left - Me.layoutRectangleOld.Left))
				Else
					deltaX = Math.Min(deltaX, Math.Max(0, Me.ClientRectangle.Right - Me.layoutRectangleOld.Right))
				End If
			Else
				If deltaX < 0 Then

					deltaX = Math.Max(deltaX, Math.Min(0, Me.ClientRectangle.Right - Me.layoutRectangleOld.Right))
				Else
					deltaX = Math.Min(deltaX, Math.Max(0, Me.ClientRectangle.Left - Me.layoutRectangleOld.Left))
				End If
			End If
			If Me.layoutRectangle.Height < Me.ClientSize.Height Then
				If deltaY < 0 Then
					deltaY = Math.Max(deltaY, Math.Min(0, Me.ClientRectangle.Top - Me.layoutRectangleOld.Top))

				Else
					deltaY = Math.Min(deltaY, Math.Max(0, Me.ClientRectangle.Bottom - Me.layoutRectangleOld.Bottom))
				End If
			Else
				If deltaY < 0 Then
					deltaY = Math.Max(deltaY, Math.Min(0, Me.ClientRectangle.Bottom - Me.layoutRectangleOld.Bottom))

				Else
					deltaY = Math.Min(deltaY, Math.Max(0, Me.ClientRectangle.Top - Me.layoutRectangleOld.Top))
				End If
			End If


			Me.layoutRectangle.X = deltaX + Me.layoutRectangleOld.X
			Me.layoutRectangle.Y = deltaY + Me.layoutRectangleOld.Y
			Refresh()
		End If
		MyBase.OnMouseMove(e)
	End Sub

	Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
		' Commits the dragged position as the new base and restores the open-hand cursor.
		If e.Button = Windows.Forms.MouseButtons.Middle OrElse e.Button = Windows.Forms.MouseButtons.Left Then
			Me.isPanning = False
			Me.layoutRectangleOld = Me.layoutRectangle
			Refresh()
			Me.Cursor = New Cursor(cursorOpen.Handle)
		End If

		MyBase.OnMouseUp(e)
	End Sub

	Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
		If Not isPanning Then
			' Wheel zoom only acts when the pointer is over the image and no pan is in progress.
			If Not layoutRectangle.Contains(e.Location) Then Exit Sub
			' One notch (Delta 120) scales by 1.5 and a reverse notch by 1/1.5. The factor is
			' bounded so the new zoom stays within the limits; the next line rejects results that
			' still fall outside.
			Dim deltaScale As Double = Math1.Bounded(1.5 ^ (e.Delta / 120), minZoomScale / zoom, maxZoomScale / zoom)
			If (CDbl(zoom) * deltaScale < minZoomScale) OrElse (CDbl(zoom) * deltaScale > maxZoomScale) Then Exit Sub
			zoom = CSng(zoom * deltaScale)
			Dim rectangleF As RectangleF = Me.ClientRectangle
			Dim rectangleF2 As RectangleF = imageBounds

			' Keeps the image point under the cursor fixed. For example, X=100, cursor at 300 and
			' scale 1.5 give deltaX=(100-300)*0.5=-100, so X becomes 0, and the point 200 px from
			' the left edge, now 300 px in, is still at 300.
			Dim deltaX As Single = CSng((Me.layoutRectangle.X - e.X) * (deltaScale - 1))
			Dim deltaY As Single = CSng((Me.layoutRectangle.Y - e.Y) * (deltaScale - 1))
			Me.layoutRectangle.Width = rectangleF2.Width * zoom
			Me.layoutRectangle.Height = rectangleF2.Height * zoom
			Me.layoutRectangle.X += deltaX
			Me.layoutRectangle.Y += deltaY

			Me.layoutRectangleOld = Me.layoutRectangle
			Me.Refresh()
			MyBase.OnMouseWheel(e)
		End If
	End Sub

	''' <summary>
	''' Left empty because OnPaint clears the whole buffer with BackColor and renders it, so
	''' painting the background separately would only add a second draw.
	''' </summary>
	Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
		' do nothing

	End Sub

	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		' Everything is drawn into the back buffer and shown in one Render call.
		graphicsBuffer.Graphics.Clear(Me.BackColor)
		If lImage Is Nothing Then
			graphicsBuffer.Graphics.DrawString(lErrorMessage, Me.Font, Brushes.Black, Me.ClientRectangle, StringFormat.GenericDefault)
		Else
			graphicsBuffer.Graphics.DrawImage(imageR, Me.layoutRectangle)
		End If
		' The border uses layoutRectangle even when no image is loaded.
		If graphicsManager.DrawImageBorder Then graphicsBuffer.Graphics.DrawRectangle(Pens.LightGray, layoutRectangle.X, layoutRectangle.Y, layoutRectangle.Width, layoutRectangle.Height)
		If Me.chkbShowOptions.Visible Then
			' Blanks a margin of 8 by 4 pixels around the checkbox so its text stays readable over
			' the image.
			Using backBrush As New SolidBrush(Me.BackColor)
				graphicsBuffer.Graphics.FillRectangle(backBrush, Rectangle.Inflate(chkbShowOptions.Bounds, 8, 4))
			End Using
		End If
		graphicsBuffer.Render()
	End Sub

	Protected Overrides Sub OnResize(ByVal eventargs As EventArgs)
		MyBase.OnResize(eventargs)
		' Only the buffers are rebuilt. The zoom and position are kept, not reset.
		CreateBuffers()
		Refresh()
	End Sub

	Public Sub RotatePicture(ByVal clockwise As Boolean)
		If lImage Is Nothing Then Exit Sub

		' Metafiles are refused, as is any image that has a reduced display copy, because rotation
		' works only on the full bitmap shown as itself.
		If lImage.GetType Is GetType(Metafile) Then
			LogForm.Show(Me, "Error rotating image", "Sorry, this image is a metafile and cannot be rotated.", MessageBoxIcon.Exclamation)
			Exit Sub
		End If

		If Not imageR Is Nothing AndAlso Not imageR Is lImage Then
			LogForm.Show(Me, "Error rotating image", "Sorry, this image is too big to rotate this way.", MessageBoxIcon.Exclamation)
			Exit Sub
		End If

		Try
			Dim degrees As Single = 90
			If Not clockwise Then degrees *= -1
			Dim bmp As Bitmap = CType(lImage, Bitmap)
			' Width and height are swapped for the 90-degree turn. For non-indexed formats the
			' Graphics argument gives the new bitmap the source's resolution.
			Dim bmpNew As Bitmap
			' GDI+ cannot create a Graphics for indexed pixel formats, so those are rotated into a
			' 24bpp RGB bitmap. Other formats take the source's resolution through the Graphics
			' argument.
			Select Case bmp.PixelFormat
				Case Format1bppIndexed, Format4bppIndexed, Format8bppIndexed, Indexed
					bmpNew = New Bitmap(bmp.Height, bmp.Width, Drawing.Imaging.PixelFormat.Format24bppRgb)
				Case Else
					Using gSource As Graphics = System.Drawing.Graphics.FromImage(bmp)
						bmpNew = New Bitmap(bmp.Height, bmp.Width, gSource)
					End Using
			End Select
			'rotate the image 
			Dim matRotate As New Drawing2D.Matrix
			Using g As Graphics = System.Drawing.Graphics.FromImage(bmpNew)
				If clockwise Then
					' With the default prepend order the rotation is applied first, then the
					' shift. Clockwise maps (x,y) to (newWidth-y, x), so source (0,0) lands at the
					' top-right. Counter-clockwise maps (x,y) to (y, newHeight-x).
					matRotate.Translate(bmpNew.Width, 0)
				Else
					matRotate.Translate(0, bmpNew.Height)

				End If
				matRotate.RotateAt(degrees, New Point)
				g.Transform = matRotate
				g.DrawImage(bmp, 0, 0)
			End Using

			' Rotated .ico images are neither saved nor shown. An empty path asks for a
			' destination; otherwise the original file is overwritten.
			If Not lPicturePath.EndsWith(".ico") Then
				Dim destinationPath As String
				If lPicturePath = "" Then
					Dim dlgSaveFile As New System.Windows.Forms.SaveFileDialog
					dlgSaveFile.Filter = "All Image Files (*.bmp, *.gif, *.jpg, *.png, *.tif,*.tiff)|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff|Bitmap Files (*.bmp)|*.bmp|Graphics Interchange Format Files (*.gif)|*.gif|Jpeg Files (*.jpg, *.jpeg)|*.jpg;*.jpeg|Portable Network Graphics Files (*.png)|*.png|Tagged Image Format Files (*.tif, *.tiff)|*.tif;*.tiff"
					dlgSaveFile.Title = "Save reduced image"
					If dlgSaveFile.ShowDialog(Me) <> DialogResult.OK Then
						Exit Sub
					Else
						destinationPath = dlgSaveFile.FileName
					End If
				Else
					destinationPath = lPicturePath
				End If

				Dim saveErrorMessage As String = ""
				If ImageInfo.Save(bmpNew, destinationPath, graphicsManager.SaveQuality, saveErrorMessage) Then
					' Only when the file displayed was overwritten does the rotated bitmap replace
					' lImage. It is set directly so the path is kept, and the old bitmap is then
					' disposed. A file chosen in the dialog leaves the display unchanged.
					If destinationPath = lPicturePath Then
						Me.lImage = bmpNew
						GetReducedBmp(bmpNew)
						ResetLayout()
						bmp.Dispose()
					End If
				Else
					LogForm.Show(Me, "Error saving image", "Sorry, this image could not be saved: " & Me.lPicturePath &
						"" & vbLf & vbLf & "Exception message: " & saveErrorMessage, MessageBoxIcon.Exclamation)
				End If
			End If
		Catch ex As Exception
			LogForm.Show(Me, "Error rotating image", "Sorry, an error occurred while trying to rotate the image." & _
				vbLf & vbLf & "Exception message: " & ex.Message, MessageBoxIcon.Exclamation)
		End Try

	End Sub
	Public Sub SaveShrunkenPicture()
		If lImage Is Nothing Then Exit Sub
		If lImage.GetType Is GetType(Metafile) Then
			LogForm.Show(Me, "Error shrinking image", "Sorry, this image is a metafile and cannot be shrunk.", MessageBoxIcon.Exclamation)
			Exit Sub
		End If
		Dim bmpNew As Bitmap = Nothing
		Try
			' ShrinkPercentage 50 gives ratio 0.5, so a 3000x2000 bitmap becomes 1500x1000.
			' Indexed formats again go to a 24bpp target because they have no Graphics.
			Dim ratio As Single = graphicsManager.ShrinkPercentage / 100.0F
			Dim bmp As Bitmap = CType(lImage, Bitmap)
			Select Case bmp.PixelFormat
				Case Format1bppIndexed, Format4bppIndexed, Format8bppIndexed, Indexed
					bmpNew = New Bitmap(CInt(bmp.Width * ratio), CInt(bmp.Height * ratio), Drawing.Imaging.PixelFormat.Format24bppRgb)
				Case Else
					Using gSource As Graphics = System.Drawing.Graphics.FromImage(bmp)
						bmpNew = New Bitmap(CInt(bmp.Width * ratio), CInt(bmp.Height * ratio), gSource)
					End Using
			End Select

			Dim rectangle As Rectangle = New Rectangle(0, 0, bmpNew.Width, bmpNew.Height)
			Using g As Graphics = System.Drawing.Graphics.FromImage(bmpNew)
				g.InterpolationMode = graphicsManager.ShrinkInterpolationMode
				g.DrawImage(bmp, rectangle)
			End Using

			If Not lPicturePath.EndsWith(".ico") Then
				Dim destinationPath As String
				If lPicturePath = "" Then
					Dim dlgSaveFile As New System.Windows.Forms.SaveFileDialog
					dlgSaveFile.Filter = "All Image Files (*.bmp, *.gif, *.jpg, *.png, *.tif,*.tiff)|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff|Bitmap Files (*.bmp)|*.bmp|Graphics Interchange Format Files (*.gif)|*.gif|Jpeg Files (*.jpg, *.jpeg)|*.jpg;*.jpeg|Portable Network Graphics Files (*.png)|*.png|Tagged Image Format Files (*.tif, *.tiff)|*.tif;*.tiff"
					dlgSaveFile.Title = "Save reduced image"
					If dlgSaveFile.ShowDialog(Me) <> DialogResult.OK Then
						Exit Sub
					Else
						destinationPath = dlgSaveFile.FileName
					End If
				Else
					' With a known path, the copy goes to a name derived by RenameFile using
					' ShrinkSuffix, so the displayed file is normally left in place.
					destinationPath = RenameFile(lPicturePath, "", graphicsManager.ShrinkSuffix)
				End If

				Dim saveErrorMessage As String = ""
				If ImageInfo.Save(bmpNew, destinationPath, graphicsManager.SaveQuality, saveErrorMessage) Then
					' Taken only when the derived name equals the current path. Then the shrunk
					' bitmap becomes lImage, and the Finally block below leaves it undisposed.
					If destinationPath = lPicturePath Then
						Me.lImage = bmpNew
						GetReducedBmp(bmpNew)
						ResetLayout()
						bmp.Dispose()
					End If
				Else
					LogForm.Show(Me, "Error shrinking image", "Sorry, this image could not be saved: " & Me.lPicturePath &
						"" & vbLf & vbLf & "Exception message: " & saveErrorMessage, MessageBoxIcon.Exclamation)
				End If
			End If
		Catch ex As Exception
			LogForm.Show(Me, "Error shrinking image", "Sorry, an error occurred while trying to save the image." & _
				vbLf & vbLf & "Exception message: " & ex.Message, MessageBoxIcon.Exclamation)
		Finally
			' Also runs when the dialog is cancelled or the .ico branch is skipped, disposing any
			' shrunk bitmap that was not adopted as lImage.
			If Not bmpNew Is Nothing AndAlso Not bmpNew Is lImage Then bmpNew.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Fits and centres imageR and sets the zoom limits. An image that fits allows zoom from 1 up
	''' to the larger of the client/image ratios or 10, and starts at a tenth of that: 400x300 in
	''' 800x600 starts at 1. A larger image starts at the fit ratio with limits from half of it to
	''' ten times the larger ratio: 1600x1600 in 800x600 starts at 0.375, drawn as 600x600 at
	''' (100,0).
	''' </summary>
	Private Sub ResetLayout()
		imageBounds = imageR.GetBounds(Drawing.GraphicsUnit.Pixel)
		Dim rectangleFClient As RectangleF = ClientRectangle
		Dim rectangleFImage As RectangleF = imageBounds

		If rectangleFClient.Width >= rectangleFImage.Width AndAlso rectangleFClient.Height >= rectangleFImage.Height Then
			minZoomScale = 1
			maxZoomScale = (Math1.Max(New Double() {rectangleFClient.Width / rectangleFImage.Width, rectangleFClient.Height / rectangleFImage.Height, minZoomScale * 10}))
			zoom = CSng(maxZoomScale / 10)
		Else
			minZoomScale = Math.Min(rectangleFClient.Width / rectangleFImage.Width, rectangleFClient.Height / rectangleFImage.Height) * 0.5
			maxZoomScale = Math.Max(rectangleFClient.Width / rectangleFImage.Width, rectangleFClient.Height / rectangleFImage.Height) * 10
			zoom = CSng(minZoomScale * 2)
		End If
		layoutRectangle.Width = rectangleFImage.Width * zoom
		layoutRectangle.Height = rectangleFImage.Height * zoom
		layoutRectangle.X = CSng(0.5 * (rectangleFClient.Left + rectangleFClient.Right - rectangleFImage.Width * zoom))
		layoutRectangle.Y = CSng(0.5 * (rectangleFClient.Top + rectangleFClient.Bottom - rectangleFImage.Height * zoom))
		Me.layoutRectangleOld = Me.layoutRectangle
		Refresh()
	End Sub
	''' <summary>
	''' Clearing the path first also clears the image and the message, so the new message must be
	''' set afterwards or it would be erased.
	''' </summary>
	Public Sub SetMessage(ByVal msg As String)
		PicturePath = ""
		lErrorMessage = msg
		Refresh()
	End Sub
	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		Select Case CType(m.Msg, WM_MessageEnum)
			Case WM_MessageEnum.MouseWheel
				' Wheel messages first go to PreProcessMouseWheelMsg. Only when it returns False
				' does the control take focus and process the message normally, which leads to
				' OnMouseWheel.
				If Not Me.PreProcessMouseWheelMsg(m) Then
					Me.Focus()
					MyBase.WndProc(m)
				End If

			Case Else
				MyBase.WndProc(m)
		End Select
	End Sub


	''' <summary>
	''' Wraps the back buffer's Graphics for the property editor. The rendering properties read and
	''' write that Graphics directly and raise Changed, which makes the control repaint. The save
	''' and shrink settings are plain fields with no event, because they do not affect display.
	''' </summary>
	Private Class GraphicsManagerClass
		Implements IRaisesObjectChangedEvent

		Private lDrawImageBorder As Boolean = True
		Private graphics As Graphics
		Private lSaveQuality As Long = 75
		Private lShrinkInterpolationMode As Drawing2D.InterpolationMode = NearestNeighbor
		Private lShrinkPercentage As Byte = 50
		Private lShrinkSuffix As String = "-R"
		Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed

		Public Property CompositingMode() As Drawing2D.CompositingMode
			Get
				Return graphics.CompositingMode
			End Get
			Set(ByVal value As Drawing2D.CompositingMode)
				graphics.CompositingMode = value
				OnChanged(New ObjectChangedEventArgs(graphics, "CompositingMode"))
			End Set
		End Property

		Public Property CompositingQuality() As Drawing2D.CompositingQuality
			Get
				Return graphics.CompositingQuality
			End Get
			Set(ByVal value As Drawing2D.CompositingQuality)
				graphics.CompositingQuality = value
				OnChanged(New ObjectChangedEventArgs(graphics, "CompositingQuality"))
			End Set
		End Property

		Public Property DrawImageBorder() As Boolean
			Get
				Return lDrawImageBorder
			End Get
			Set(ByVal value As Boolean)
				lDrawImageBorder = value
				OnChanged(New ObjectChangedEventArgs(graphics, "DrawImageBorder"))
			End Set
		End Property

		Public Property InterpolationMode() As Drawing2D.InterpolationMode
			Get
				Return graphics.InterpolationMode
			End Get
			Set(ByVal value As Drawing2D.InterpolationMode)
				graphics.InterpolationMode = value
				OnChanged(New ObjectChangedEventArgs(graphics, "InterpolationMode"))
			End Set
		End Property

		Public Property PixelOffsetMode() As Drawing2D.PixelOffsetMode
			Get
				Return graphics.PixelOffsetMode
			End Get
			Set(ByVal value As Drawing2D.PixelOffsetMode)
				graphics.PixelOffsetMode = value
				OnChanged(New ObjectChangedEventArgs(graphics, "PixelOffsetMode"))
			End Set
		End Property

		''' <summary>
		''' The range attribute limits the quality to 0 through 100 for the numeric editor, and the
		''' value is passed as-is to ImageInfo.Save.
		''' </summary>
		<NumericValidationAttributes(UseRangeEnum.Both, 0, 100, False, False, False)>
		Public Property SaveQuality() As Long
			Get
				Return lSaveQuality
			End Get
			Set(ByVal value As Long)
				lSaveQuality = value
			End Set
		End Property

		Public Property ShrinkInterpolationMode() As Drawing2D.InterpolationMode
			Get
				Return lShrinkInterpolationMode
			End Get
			Set(ByVal value As Drawing2D.InterpolationMode)
				lShrinkInterpolationMode = value
			End Set
		End Property

		''' <summary>
		''' Limited to 1 through 100, so a shrink never produces a zero-size or enlarged image.
		''' </summary>
		<NumericValidationAttributes(UseRangeEnum.Both, 1, 100, False, False, False)>
		Public Property ShrinkPercentage() As Byte
			Get
				Return lShrinkPercentage
			End Get
			Set(ByVal value As Byte)
				lShrinkPercentage = value
			End Set
		End Property

		Public Property ShrinkSuffix() As String
			Get
				Return lShrinkSuffix
			End Get
			Set(ByVal value As String)
				lShrinkSuffix = value
			End Set
		End Property

		Public Property SmoothingMode() As Drawing2D.SmoothingMode
			Get
				Return graphics.SmoothingMode
			End Get
			Set(ByVal value As Drawing2D.SmoothingMode)
				graphics.SmoothingMode = value
				OnChanged(New ObjectChangedEventArgs(graphics, "SmoothingMode"))
			End Set
		End Property

		Public Sub New(ByVal g As Graphics)
			graphics = g
		End Sub

		Public Sub OnChanged(ByVal e As ObjectChangedEventArgs)
			RaiseEvent Changed(Me, e)
		End Sub
	End Class
End Class
