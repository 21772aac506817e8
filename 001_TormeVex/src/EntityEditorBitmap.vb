' Specialises the image entity editor for bitmap entities. It adds appearance controls (bitonal
' flag, opacity, and buttons that open the bitonal-map and color-map dialogs) and image-source
' controls (embedding, format, quality, size cap, clipboard read and an embed/extract button).
' Each button handler first requires a non-empty selection. It then opens the entity list, opens
' and closes each edited entity around its change, and closes the list.
' PropertyEditor_BindingUpdated is hooked when the source controls are built and re-examines the
' selection on each binding change. It sets the bEmbed button's text, enablement and Tag, which
' bEmbed_Click later reads to choose between extracting and embedding.
Imports System.Drawing.Imaging
Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor
Imports MainClassLibrary.IO1

Public Class EntityEditorBitmap : Inherits EntityEditorImage

#Region " Properties "
  ''' <summary>
  ''' The three overrides tie this editor to the bitmap entity class and type and supply its title
  ''' prefix.
  ''' </summary>
  Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
    Get
      EntityClass = CadPanel.GetEntityClass(GetType(eBitmap.cBitmap))
    End Get
  End Property
  Public Overrides ReadOnly Property TitlePrefix() As String
    Get
      Return "Bitmap image"
    End Get
  End Property
  Public Overrides ReadOnly Property TypeEdited() As System.Type
    Get
      Return GetType(eBitmap)
    End Get
  End Property
#End Region

#Region " Event Handling "

  Protected Overrides Sub AddAppearanceControls(ByRef pe As Container, ByRef pes As List(Of Control))
    pes.Add(New PropertyEditor.CheckBox(propertyEditor, "Bitonal", "Bitonal", _
                    "Determines whether the image is treated as black and white (two-tone) image." & vbLf & _
                    "If so, pixels will take on color by layer.", False), False)
    ' The opacity track bar spans 0 to 1 and has a reset button handled by
    ' GetUnityValue_ButtonClick.
    pes.Add(New PropertyEditor.TrackBar(propertyEditor, "Opacity", "Opacity", _
                        "Enter image opacity.", False, _
                        New ButtonClickEventHandler(AddressOf GetUnityValue_ButtonClick), My.Resources.Icon_Undo, , _
                        0, 1, False, False, 50), False)
    pes.Add(New PropertyEditor.Button(propertyEditor, "Bitonal map", _
                    New ButtonClickEventHandler(AddressOf bBitonalMap_Click), _
                    ""))
    pes.Add(New PropertyEditor.Button(propertyEditor, "Color map", _
                    New ButtonClickEventHandler(AddressOf bColorMap_Click), _
                    ""))
  End Sub

  Private Sub bBitonalMap_Click(sender As Object, e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
    If propertyEditor.BoundItemCount = 0 Then ParentEditor.StatusStrip.PostMessage("Select at lease one image", MessageType:=MainClassLibrary.StatusMessageTypeEnum.Error) : Exit Sub
    Dim bm As New BitonalMapDialog
    ' Only the first selected entity's image is given to the dialog as a preview, but the chosen
    ' colors and tolerance are later applied to every bound item.
    Dim eb As eBitmap = propertyEditor.BoundItems(0)
    bm.Bmp = eb.Image
    If bm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
      ' The entity list is opened before the StatusDialog runs the per-item work and closed after
      ' it returns, so all changes fall within one open/close pair.
      eb.EntityList.Open()
      Using stds As New StatusDialog
        ' The values are packed into an Object array because the status dialog hands a single args
        ' object to bBitonalColorMapHandler; the element order here must match the unpacking
        ' there.
        stds.ShowDialog(AddressOf bBitonalColorMapHandler, _
                        New Object() {bm.bForeColor.SelectedColor, _
                        bm.bBackColor.SelectedColor, _
                        CInt(bm.tbTolerance.Value)})
      End Using
      eb.EntityList.Close()
    End If
  End Sub

  ''' <summary>
  ''' Runs as the StatusDialog work callback. Progress is sized to the bound item count and advanced
  ''' once per item, including items whose file is not resolved, so with 3 items of which one is
  ''' unresolved the bar still reaches 3 of 3.
  ''' </summary>
  Private Sub bBitonalColorMapHandler(ByVal ss As StatusDialog, ByVal args As Object)
    Dim bb As Color = args(0)
    Dim fc As Color = args(1)
    Dim tol As Integer = args(2)
    ss.StartProgress("Creating new images...", propertyEditor.BoundItems.Count)
    For Each eb As eBitmap In propertyEditor.BoundItems
      If eb.FileState = eImage.FileStateEnum.Resolved Then
        ' Open and Close for each entity go through CadPanel.TryInvoke with EditEntThreadSafe,
        ' while BitonalMap itself is called directly between them.
        CadPanel.TryInvoke(New GenericDelegate2(AddressOf EditEntThreadSafe), eb, True)
        eBitmap.BitonalMap(eb, tol, fc, bb)
        CadPanel.TryInvoke(New GenericDelegate2(AddressOf EditEntThreadSafe), eb, False)
      End If
      ' Checking ButtonClicked before Increase ends the loop after the current item once the
      ' dialog's button is pressed; EndProgress still runs.
      If ss.ButtonClicked Then Exit For
      ss.Increase()
    Next
    ss.EndProgress()
  End Sub

  Private Sub bColorMap_Click(sender As Object, e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
    If propertyEditor.BoundItemCount = 0 Then ParentEditor.StatusStrip.PostMessage("Select at lease one image", MessageType:=MainClassLibrary.StatusMessageTypeEnum.Error) : Exit Sub
    Dim cmd As New ColorMapDialog
    cmd.bFromColor.ColorBarBackColor = CadPanel.BackColor
    cmd.bToColor.ColorBarBackColor = CadPanel.BackColor
    ' As with the bitonal map, only the first selection's image feeds the dialog preview, while
    ' the results go to all bound items.
    Dim eb As eBitmap = propertyEditor.BoundItems(0)
    cmd.Bmp = eb.Image
    If cmd.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
      ' Dialog values are read once before the loop, so every resolved item gets the same from/to
      ' colors, tolerance and RGB flag.
      Dim fc As Color = cmd.bFromColor.SelectedColor
      Dim tc As Color = cmd.bToColor.SelectedColor
      Dim tol As Integer = cmd.tbTolerance.Value
      Dim is32 As Boolean = cmd.rbRGB.Checked
      eb.EntityList.Open()
      ' Unlike the bitonal map, this loop runs inline without a progress dialog and opens each
      ' entity directly; items whose file is not resolved are skipped.
      For Each eb In propertyEditor.BoundItems
        If eb.FileState = eImage.FileStateEnum.Resolved Then
          eb.Open()
          eBitmap.ColorMap(eb, fc, tc, tol, is32)
          eb.Close()
        End If
      Next
      eb.EntityList.Close()
    End If
  End Sub

  ''' <summary>
  ''' The button's Tag, set by PropertyEditor_BindingUpdated, selects the action. Tag 0 (all
  ''' selected images embedded) writes each image to a file the user picks and points FilePath at
  ''' it. Tag 1 (none embedded) embeds each image in its EmbeddedFormat.
  ''' </summary>
  Private Sub bEmbed_Click(sender As Object, e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
    If propertyEditor.BoundItemCount = 0 Then ParentEditor.StatusStrip.PostMessage("Select at lease one image", MessageType:=MainClassLibrary.StatusMessageTypeEnum.Error) : Exit Sub
    Dim bb As PropertyEditor.Button = sender
    Dim eb As eBitmap
    If bb.ButtonControl.Tag = 0 Then
      Dim sfd As New SaveFileDialog
      sfd.Filter = "All Image Files (*.bmp, *.gif, *.jpg, *.png, *.tif,*.tiff)|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff|Bitmap Files (*.bmp)|*.bmp|Graphics Interchange Format Files (*.gif)|*.gif|Jpeg Files (*.jpg, *.jpeg)|*.jpg;*.jpeg|Portable Network Graphics Files (*.png)|*.png|Tagged Image Format Files (*.tif, *.tiff)|*.tif;*.tiff"
      ' FilterIndex is 1-based, so 5 preselects the Portable Network Graphics entry that follows
      ' All, Bmp, Gif and Jpeg.
      sfd.FilterIndex = 5
      CadPanel.CurrentEntityList.Open()
      For Each eb In propertyEditor.BoundItems
        sfd.Title = "Save image file for entity (" & eb.ToString & "): "
        ' Cancelling the dialog for one entity skips only that entity; the loop goes on to the
        ' next.
        If sfd.ShowDialog(CadPanel) = Windows.Forms.DialogResult.OK Then
          ' The saved format comes from ImageInfo.GetImageFormat applied to the chosen file name,
          ' not from the selected filter.
          eb.Image.Save(sfd.FileName, ImageInfo.GetImageFormat(sfd.FileName))
          eb.Open()
          eb.FilePath = sfd.FileName
          eb.Close()
        End If
      Next
      CadPanel.CurrentEntityList.Close()
    Else
      ' ex is filled by SetEmbeddedImage when it returns False; a failure shows a message but does
      ' not stop the loop over the remaining images.
      Dim ex As Exception = Nothing
      CadPanel.CurrentEntityList.Open()
      For Each eb In propertyEditor.BoundItems
        eb.Open()
        If Not eBitmap.SetEmbeddedImage(eb, eb.Image, eb.EmbeddedFormat, ex) Then
          MessageBox.Show(Me, "Sorry, an error occurred trying to embed the image (" & eb.ToString & ")." & vbLf & vbLf & "Exception Message:" & vbLf & ex.Message, "Error Embedding Image", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        eb.Close()
        ' Images shown only as outlines are not reprocessed after embedding.
        If eb.Visibility <> eImage.VisibilityEnum.OutlineOnly Then eb.EntityClass.ProcessImage(eb)
      Next
      CadPanel.CurrentEntityList.Close()
    End If
  End Sub

  Private Sub bReadFromClipboard_Click(sender As Object, e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
    ' Unlike the other buttons, this one demands exactly one selected image.
    If propertyEditor.BoundItemCount <> 1 Then ParentEditor.StatusStrip.PostMessage("Select only one image", MessageType:=MainClassLibrary.StatusMessageTypeEnum.Error) : Exit Sub
    Dim eb As eBitmap = propertyEditor.BoundItems(0)
    eb.EntityList.Open()
    eb.Open()
    Dim errMsg As String = ""
    ' errMsg receives the failure text when SetImageFromClipboard returns False; the entity and
    ' its list are closed in either case.
    If Not eBitmap.SetImageFromClipboard(eb, errMsg) Then
      MessageBox.Show(Me, "Sorry, an error occurred trying to read the clipboard." & vbLf & vbLf & "Error Message:" & vbLf & errMsg, "Error Reading Image from Clipboard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End If
    eb.Close()
    eb.EntityList.Close()
  End Sub

  ''' <summary>
  ''' Kept as a field so PropertyEditor_BindingUpdated can retitle and enable it; it stays Nothing
  ''' until AddImageSourceControls runs.
  ''' </summary>
  Private bEmbed As PropertyEditor.Button

  Protected Overrides Sub AddImageSourceControls(ByRef pe As Container, ByRef pes As List(Of Control))
    pes.Add(New PropertyEditor.CheckBox(propertyEditor, "Embedded", "IsEmbedded", _
                    "Determines whether the image is saved in the CadPanel file or to an external file.", True), False)
    ' The enum values and the display names are matched by position.
    pes.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Embedded Format", "EmbeddedFormat", _
                    {ImageInfo.ImageTypeEnum.Bmp, ImageInfo.ImageTypeEnum.Gif, ImageInfo.ImageTypeEnum.Jpeg, ImageInfo.ImageTypeEnum.Png, ImageInfo.ImageTypeEnum.Tiff}, _
                    {"Bmp", "Gif", "Jpeg", "Png", "Tiff"}, _
                    "Select format that file is saved in.", False, , , , , 13), False)
    pes.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Embedded Quality", "EmbeddedQuality", _
                    "Enter quality of saved, embedded image.", False, , , , "auto"))
    pes.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Image Size Cap (Mpx)", "ImageSizeCapMpx", _
                    "Enter the value, in megapixels, that represents the maximum allowed size of the image for display. The saved image retains full resolution; this only affects how the image is displayed. If the value is too large, the image may not be able to be displayed.", False, , , , "auto"))
    pes.Add(New PropertyEditor.Button(propertyEditor, "Read from Clipboard", _
                    New ButtonClickEventHandler(AddressOf bReadFromClipboard_Click), _
                    "Click to get image from clipboard."))
    ' Created with empty text; its caption, tooltip and Tag are filled in by
    ' PropertyEditor_BindingUpdated.
    bEmbed = New PropertyEditor.Button(propertyEditor, "", _
                    New ButtonClickEventHandler(AddressOf bEmbed_Click), _
                    "")
    pes.Add(bEmbed)
    ' Hooking BindingUpdated here keeps the embed button in step with each new selection.
    AddHandler pe.BindingUpdated, AddressOf PropertyEditor_BindingUpdated
  End Sub

  Protected Overrides Sub PropertyEditor_BindingUpdated(sender As Object, e As EventArgs)
    ' 0 = not set
    ' -1 = all are not embedded
    ' 1 = all are embedded
    ' -2 = some are embedded, some are not
    Dim eall As Integer = 0
    ' Example: a selection of embedded, embedded and not embedded gives 1, 1, then -2, which
    ' disables the button; an empty selection leaves 0 and also disables it.
    For Each eb As eBitmap In propertyEditor.BoundItems
      If eall = 0 Then
        If eb.IsEmbedded Then eall = 1 Else eall = -1
      Else
        If (eb.IsEmbedded AndAlso eall = -1) OrElse (Not eb.IsEmbedded AndAlso eall = 1) Then eall = -2
      End If
    Next
    Select Case eall
      Case 0, -2
        If bEmbed IsNot Nothing Then bEmbed.Enabled = False
      Case -1
        bEmbed.Enabled = True
        bEmbed.ButtonControl.Text = "Embed image"
        bEmbed.ToolTipText = "Click to save image internally inside the CadPanel file."
        ' Tag 1 tells bEmbed_Click to embed the images.
        bEmbed.ButtonControl.Tag = 1
      Case 1
        bEmbed.Enabled = True
        bEmbed.ButtonControl.Text = "Extract image"
        bEmbed.ToolTipText = "Click to save image externally instead of inside the CadPanel file."
        ' Tag 0 tells bEmbed_Click to extract the images to files.
        bEmbed.ButtonControl.Tag = 0
    End Select
  End Sub

  ''' <summary>
  ''' Lets Open or Close be passed to CadPanel.TryInvoke as one two-argument delegate, with the flag
  ''' choosing which is called.
  ''' </summary>
  Private Sub EditEntThreadSafe(ByVal e As eEntity, ByVal asOpen As Boolean)
    If asOpen Then
      e.Open()
    Else
      e.Close()
    End If
  End Sub

#End Region

#Region " Construction "
  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp)
  End Sub

#End Region
End Class
