Option Strict On
Option Explicit On
Option Infer Off

Imports MainClassLibrary.Utility
Imports MainClassLibrary.MathUtility
Imports MainClassLibrary

Partial Public Class CadPanel
  Inherits Panel

#Region "Private Members"

#End Region

#Region "Public Members"

  ''' <summary>
  ''' Exports the current selection to an image file and restores panel state from a tagged,
  ''' line-based text stream. For export, the selection is sorted into draw order, its area is
  ''' clipped to the rotated view limit and padded by GetExportExtentsForSelection, and the result
  ''' is rendered and saved in a format chosen from the file extension. For reading, the public Read
  ''' scans to the begin tag and parses a version from the next line. The private Read then sends
  ''' each revision range to its own reader, while undo stays suppressed and the reading flag stays
  ''' set. Each version reader reads an options line, brackets loading with Open and Close, and
  ''' consumes settings, dictionaries and layer overrides in the order they appear in the file,
  ''' since the reader only moves forward. Each then skips to the end tag and applies the view limit
  ''' again.
  ''' </summary>
  Public Shared Sub ExportSelectedAsBitmap(ByVal cp As CadPanel, ByVal path As String)

    ' Sorting is done in place, so the panel's selection keeps the draw order after export.
    cp.lSelectedEntities.Sort(eEntity.DrawOrderComparer)        'make sure on top entities are last in list

    Dim format As Imaging.ImageFormat      'set image format from extension
    ' Only these five upper-cased extensions are matched. ".jpeg", ".tiff" or no extension falls
    ' to PNG while the file keeps the given name.
    Select Case System.IO.Path.GetExtension(path).ToUpper
      Case ".BMP"
        format = Imaging.ImageFormat.Bmp
      Case ".GIF"
        format = Imaging.ImageFormat.Gif
      Case ".JPG"
        format = Imaging.ImageFormat.Jpeg
      Case ".PNG"
        format = Imaging.ImageFormat.Png
      Case ".TIF"
        format = Imaging.ImageFormat.Tiff
      Case Else
        format = Imaging.ImageFormat.Png
    End Select

    Dim result As Drawing.Bitmap = Nothing
    ' Any failure in rendering or saving is shown to the user and not rethrown.
    Try
      ' The extents come from GetExportExtentsForSelection, and the draw context combines the
      ' Unselected and Export flags, so selected entities are drawn in their plain export form
      ' with the panel's alternate-colour and back-colour export settings.
      result = CadPanelArea.GetBitmap(cp.CurrentLayout, cp.lSelectedEntities, CadPanel.GetExportExtentsForSelection(cp),
                         cp.lExportImageResolution, Drawing.Imaging.PixelFormat.Format32bppArgb,
                         New DrawArgs(cp.CurrentEntityList, Nothing, Nothing, Nothing,
                                      DrawContextEnum.Unselected Or DrawContextEnum.Export, cp.lExportImageUsingAlternateColors, cp.lExportImageBackColor))
      ' The image is written in the format chosen above, and the path is used unchanged, so a
      ' ".jpeg" path is saved as PNG data under that name.
      result.Save(path, format)
    Catch ex As Exception
      MessageBox.Show(cp, "Sorry, the bitmap could not be saved: " & ex.Message, "Bitmap Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    Finally
      ' If GetBitmap throws, result is still Nothing, so the check avoids disposing a bitmap that
      ' was never made; otherwise the bitmap is released whether or not Save succeeded.
      If result IsNot Nothing Then result.Dispose()
    End Try

  End Sub
  '''<summary>Gets the list of pointers each time in order to account
  ''' for newly added and/or deleted entities in the list.</summary>
  Public Overridable Function GetDependencyList() As DependencyList
    ' The base panel builds a new, empty DependencyList on every call and keeps no cached copy, so
    ' each caller gets its own instance; derived panels can override this to fill it.
    Return New DependencyList
  End Function

  ''' <summary>
  ''' Computes the area to render: the selection's bounding box is intersected with the rotated view
  ''' on each axis separately. Where an axis has no overlap, that axis falls back to the full
  ''' selection, and the box is then padded.
  ''' </summary>
  Public Shared Function GetExportExtentsForSelection(ByVal cp As CadPanel) As BoundingBox
    Dim selection As New BoundingBox
    Dim result As BoundingBox
    ' The view limit is rotated by the view angle so that the selection is clipped against the
    ' visible area.
    Dim extents As New BoxRotated(cp.lCurrentViewLimit, cp.lViewAngle)
    result = New BoundingBox
    ' selection is filled from the bounding boxes of lSelectedEntities; the sort in
    ' ExportSelectedAsBitmap does not change this box, only the draw order.
    BoundingBox.CalculateExtents(selection, False, cp.lSelectedEntities)        'extents of selected members
    ' Each axis is the overlap of selection and view. With selection X 0..10 and view 5..20, X
    ' becomes 5 and the width 5.
    result.X = Math.Max(selection.Left, extents.Left)
    result.Y = Math.Max(selection.Bottom, extents.Bottom)
    Dim val As Double = Math.Min(selection.Right, extents.Right) - result.Left
    ' Without an overlap, the width would be zero or negative. With selection X 0..10 and view
    ' 15..20, X is first set to 15 and val is 10 - 15 = -5, so X goes back to 0 and the width to
    ' 10.
    If val > 0 Then
      result.Width = val
    Else
      result.Width = selection.Width
      result.X = selection.Left
    End If
    ' result.Bottom already holds the clipped Y set above. With selection Y 0..4 and view 2..30, Y
    ' is 2 and val is 4 - 2 = 2, so the height is 2.
    val = Math.Min(selection.Top, extents.Top) - result.Bottom
    If val > 0 Then
      result.Height = val
    Else
      result.Height = selection.Height
      result.Y = selection.Bottom
    End If
    ' The box is padded by 1% of its diagonal: a 5 by 12 box has a diagonal of 13, so 0.13 is
    ' passed to Box.Inflate.
    Box.Inflate(result, 0.01 * result.Diagonal)
    Return result
  End Function

  ''' <summary>
  ''' This is an empty hook for derived panels, and no event is raised when reading begins.
  ''' </summary>
  Protected Overridable Sub OnReadingBegun(ByVal e As EventArgs)
  End Sub

  ''' <summary>
  ''' Overrides should call this base method, or the ReadingComplete event is no longer raised after
  ''' a read.
  ''' </summary>
  Protected Overridable Sub OnReadingComplete(ByVal e As EventArgs)
    RaiseEvent ReadingComplete(Me, e)
  End Sub

  ''' <summary>
  ''' Entry point for loading a panel: finds the begin tag, reads the version line and hands the
  ''' stream to the version dispatcher. header and errLog are ByRef, so the caller sees the last
  ''' line read and any log text the readers add.
  ''' </summary>
  Public Shared Sub Read(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByRef header As String, ByRef errLog As String)
    ' Undo stays suppressed and the reading flag stays set for the whole dispatch, because
    ' property values are applied one by one through reflection. Both are cleared only after the
    ' version reader returns or throws.
    cp.isReading = True : cp.lSuppressUndo = True
    Try
      sr.ReadUntilTag("<<Begin CadPanel Data")
      header = sr.ReadBlankLines
      Dim parts() As String = header.Split(":"c)
      Dim fileVersion As Version
      If parts(0) = "Version" Then
        fileVersion = New Version(parts(1).Trim)
      Else
        fileVersion = New Version(1, 0, 0, 0)
      End If
      ' Exceptions from the dispatcher pass through to the caller after Finally clears the flags.
      Read(cp, sr, fileVersion, header, errLog)
    Finally
      cp.isReading = False : cp.lSuppressUndo = False
    End Try
  End Sub

  ''' <summary>
  ''' Selects the reader whose layout matches the file's revision, then restores the cursor and
  ''' regenerates the panel.
  ''' </summary>
  Private Shared Sub Read(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByRef header As String, ByRef errLog As String)
    Select Case fileVersion
      Case Is < New Version(1, 0, 1, 0)
        ' Each reader covers a range of revisions: 2 and 3 use Read_1_0_0_2, 6 and 7 use
        ' Read_1_0_0_6, 9 to 13 use Read_1_0_0_9, 14 to 19 use Read_1_0_0_14, and 20 to 24 use
        ' Read_1_0_0_20. A version string with fewer than four parts, such as "1.0", has revision
        ' -1 and falls into the "<= 3" branch.
        Select Case fileVersion.Revision
          Case 0
            Read_1_0_0_0(cp, sr, fileVersion, header, errLog)
          Case 1
            Read_1_0_0_1(cp, sr, fileVersion, header, errLog)
          Case Is <= 3
            Read_1_0_0_2(cp, sr, fileVersion, header, errLog)
          Case Is <= 4
            Read_1_0_0_4(cp, sr, fileVersion, header, errLog)
          Case Is <= 5
            Read_1_0_0_5(cp, sr, fileVersion, header, errLog)
          Case Is <= 7
            Read_1_0_0_6(cp, sr, fileVersion, header, errLog)
          Case Is <= 8
            Read_1_0_0_8(cp, sr, fileVersion, header, errLog)
          Case Is <= 13
            Read_1_0_0_9(cp, sr, fileVersion, header, errLog)
          Case Is <= 19
            Read_1_0_0_14(cp, sr, fileVersion, header, errLog)
          Case Is <= 24
            Read_1_0_0_20(cp, sr, fileVersion, header, errLog)
          Case Else
            Throw New Exception("Invalid file version: " & fileVersion.ToString)
        End Select
      Case Else
        Throw New Exception("Invalid file version: " & fileVersion.ToString)
    End Select
    ' Cursor.Position is in screen coordinates, so it is converted to panel client coordinates
    ' before the cursor is placed again after loading.
    cp.lCursorCP.LocationPCS = cp.PointToClient(Cursor.Position)
    ' This also runs when a revision 20 to 24 read returns early on cancel.
    cp.Regen()
  End Sub

  ''' <summary>
  ''' Reads revisions 20 to 24. Unlike the older readers, it reads an entity class header, builds
  ''' section tags from PersistObjectEnum numbers, checks for cancel between dictionaries and
  ''' resolves dictionary references in the post-dictionary settings.
  ''' </summary>
  Private Shared Sub Read_1_0_0_20(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByRef header As String, ByRef errLog As String)
    Dim endTag As String
    Dim context As IOContextEnum = IOContextEnum.File
    ' Drawing is held off from here until the last line, so partly loaded state is not painted.
    cp.lSuppressDraw = True
    cp.OnReadingBegun(New EventArgs)
    header = sr.ReadBlankLines
    ' Enum.Parse accepts comma-separated flag names. The text after the first '=' in a line like
    ' "x = Settings, LayerDictionary" becomes the combined flags, and each flag decides whether
    ' its section is present in the file.
    Dim options As IOOptionsEnum = CType([Enum].Parse(GetType(IOOptionsEnum), header.Split("="c)(1).Trim), IOOptionsEnum)
    ' The entity class header is read right after the options line and before Open, matching its
    ' position in this file layout.
    eEntity.cEntity.ReadEntityClassHeader(cp, sr)
    Dim propName As String = ""
    Dim propValue As String = ""
    Dim layerOverride As ILayerColorOverride
    ' Open and Close bracket everything read into the panel, and the sections must be consumed in
    ' exactly this order because the reader only moves forward.
    cp.Open()
    If (options And IOOptionsEnum.Settings) <> 0 Then
      ' The tag text depends on the numeric value of the enum member, so renumbering
      ' CadPanelPreDictSettings changes which tag is looked for.
      sr.ReadUntilTag("<<" & CInt(PersistObjectEnum.CadPanelPreDictSettings).ToString)
      header = sr.ReadBlankLines
      endTag = ">>" & CInt(PersistObjectEnum.CadPanelPreDictSettings).ToString
      Do While header <> endTag
        ' Unlike the older readers, the line is passed as written, with no "vbLf" text turned into
        ' a line feed.
        MainClassLibrary.Reflection.SetPropertyValue(cp, header)
        header = sr.ReadBlankLines
      Loop
    End If
    ' Custom dictionaries come before the built-in ones in every layout, so a derived panel's data
    ' is read at the same place it was written.
    cp.ReadCustomDictionaries(sr, fileVersion, context, header, errLog)
    If (options And IOOptionsEnum.EnityUIStateDictionary) <> 0 Then
      ' Every dictionary here is read with the File context and shares the ByRef header and
      ' errLog.
      cp.lEntityUIStateDictionary.Read(sr, fileVersion, context, header, errLog)
    End If
    ' A cancel returns at once, and the remaining sections and the end tag are left unread.
    If cp.CheckIfReadIsCanceled() Then Return
    If (options And IOOptionsEnum.LayerDictionary) <> 0 Then
      cp.lLayerDictionary.Read(sr, fileVersion, context, header, errLog)
    End If
    If cp.CheckIfReadIsCanceled() Then Return
    If (options And IOOptionsEnum.TextStyleDictionary) <> 0 Then
      cp.lTextStyleDictionary.Read(sr, fileVersion, context, header, errLog)
    End If
    If cp.CheckIfReadIsCanceled() Then Return
    If (options And IOOptionsEnum.BlockDictionary) <> 0 Then
      cp.lBlockDictionary.Read(sr, fileVersion, context, header, errLog)
    End If
    If cp.CheckIfReadIsCanceled() Then Return
    If (options And IOOptionsEnum.LayoutDictionary) <> 0 Then
      cp.lLayoutDictionary.Read(sr, fileVersion, context, header, errLog)
    End If
    If cp.CheckIfReadIsCanceled() Then Return
    ' Post-dictionary settings are read only after the dictionaries exist, because some of them
    ' refer to dictionary entries.
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<" & CInt(PersistObjectEnum.CadPanelPostDictSettings).ToString)
      header = sr.ReadBlankLines
      endTag = ">>" & CInt(PersistObjectEnum.CadPanelPostDictSettings).ToString
      Do While header <> endTag
        ' Like needs exactly "Name = value" with single spaces. "CurrentLayer = 3" is set to
        ' LayerDictionary(3); other lines are assigned as written.
        If header Like "CurrentLayout = *" Then
          MainClassLibrary.Reflection.ParseAssignmentString(header, propName, propValue)
          ' Integer.Parse throws on text that is not a whole number, which ends the read through
          ' the Finally in the public Read. "CurrentLayout = 2" assigns LayoutDictionary(2).
          MainClassLibrary.Reflection.SetPropertyValue(cp, propName, cp.LayoutDictionary(Integer.Parse(propValue)))
        ElseIf header Like "CurrentLayer = *" Then
          MainClassLibrary.Reflection.ParseAssignmentString(header, propName, propValue)
          MainClassLibrary.Reflection.SetPropertyValue(cp, propName, cp.LayerDictionary(Integer.Parse(propValue)))
        ElseIf header Like "CurrentTextStyle = *" Then
          MainClassLibrary.Reflection.ParseAssignmentString(header, propName, propValue)
          MainClassLibrary.Reflection.SetPropertyValue(cp, propName, cp.TextStyleDictionary(Integer.Parse(propValue)))
        Else
          ' All other lines go through the same one-argument assignment as the pre-dictionary
          ' settings.
          MainClassLibrary.Reflection.SetPropertyValue(cp, header)
        End If
        header = sr.ReadBlankLines
      Loop
      sr.ReadUntilTag("<<" & CInt(PersistObjectEnum.CadPanelLayerColorOverrides).ToString)
      header = sr.ReadBlankLines
      endTag = ">>" & CInt(PersistObjectEnum.CadPanelLayerColorOverrides).ToString
      Do While header <> endTag
        Dim prop As System.Reflection.PropertyInfo = Nothing
        ' Each line names a property path on the panel whose value must be an ILayerColorOverride;
        ' a value of any other type makes DirectCast throw.
        layerOverride = DirectCast(MainClassLibrary.Reflection.GetPropertyValue(cp, header, prop, Nothing, Nothing), ILayerColorOverride)
        ' Overrides are added one per line, in file order.
        cp.AddLayerOverride(layerOverride)
        header = sr.ReadBlankLines
      Loop
    End If
    ' Lets a derived panel read its trailing data before the end tag is searched for.
    cp.ReadCustomLast(sr, fileVersion, header, errLog)
    endTag = ">>End CadPanel Data"
    ' ReadUntilTag skips whatever lies between the last section read and the end tag.
    sr.ReadUntilTag(endTag)
    ' The view limit may have been replaced by a settings line, so it is applied again once
    ' everything is loaded.
    cp.SetViewLimit(cp.lCurrentViewLimit, True)
    ' Close runs before ReadingComplete is raised, and handlers run while drawing is still
    ' suppressed.
    cp.Close()
    cp.OnReadingComplete(New EventArgs)
    cp.lSuppressDraw = False
  End Sub

  ''' <summary>
  ''' Reads revisions 14 to 19. The section tags are literal text, and each setting line has "vbLf"
  ''' text replaced by a line feed. It has no entity class header, no cancel checks and no
  ''' dictionary lookups for the current layout, layer or text style.
  ''' </summary>
  Private Shared Sub Read_1_0_0_14(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByRef header As String, ByRef errLog As String)
    cp.lSuppressDraw = True
    cp.OnReadingBegun(New EventArgs)
    header = sr.ReadBlankLines
    Dim options As IOOptionsEnum = CType([Enum].Parse(GetType(IOOptionsEnum), header.Split("="c)(1).Trim), IOOptionsEnum)
    Dim layerOverride As ILayerColorOverride
    cp.Open()
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Pre-Dict Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Pre-Dict Settings"
        ' A multi-line value is stored on one line with the text "vbLf" between its lines. "Note =
        ' avbLfb" sets Note to "a", a line feed, then "b".
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
    End If
    cp.ReadCustomDictionaries(sr, fileVersion, IOContextEnum.File, header, errLog)
    If (options And IOOptionsEnum.EnityUIStateDictionary) <> 0 Then
      cp.lEntityUIStateDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.LayerDictionary) <> 0 Then
      cp.lLayerDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.TextStyleDictionary) <> 0 Then
      cp.lTextStyleDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.BlockDictionary) <> 0 Then
      cp.lBlockDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.LayoutDictionary) <> 0 Then
      cp.lLayoutDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Post-Dict Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Post-Dict Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
      sr.ReadUntilTag("<<Begin CadPanel LayerOverrides")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel LayerOverrides"
        Dim prop As System.Reflection.PropertyInfo = Nothing
        ' As in the newer reader, each line is a property path on the panel whose value is cast to
        ' ILayerColorOverride.
        layerOverride = DirectCast(MainClassLibrary.Reflection.GetPropertyValue(cp, header, prop, Nothing, Nothing), ILayerColorOverride)
        cp.AddLayerOverride(layerOverride)
        header = sr.ReadBlankLines
      Loop
    End If
    cp.ReadCustomLast(sr, fileVersion, header, errLog)
    ' The ByRef header is left holding the end tag for the caller.
    header = ">>End CadPanel Data"
    sr.ReadUntilTag(header)
    cp.SetViewLimit(cp.lCurrentViewLimit, True)
    cp.Close()
    cp.OnReadingComplete(New EventArgs)
    cp.lSuppressDraw = False
  End Sub

  ''' <summary>
  ''' Reads revisions 9 to 13: the same layout as Read_1_0_0_14, but with no entity UI state
  ''' dictionary, and drawing is not suppressed while loading.
  ''' </summary>
  Private Shared Sub Read_1_0_0_9(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByRef header As String, ByRef errLog As String)
    cp.OnReadingBegun(New EventArgs)
    header = sr.ReadBlankLines
    Dim options As IOOptionsEnum = CType([Enum].Parse(GetType(IOOptionsEnum), header.Split("="c)(1).Trim), IOOptionsEnum)
    Dim layerOverride As ILayerColorOverride
    cp.Open()
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Pre-Dict Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Pre-Dict Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
    End If
    cp.ReadCustomDictionaries(sr, fileVersion, IOContextEnum.File, header, errLog)
    If (options And IOOptionsEnum.LayerDictionary) <> 0 Then
      cp.lLayerDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.TextStyleDictionary) <> 0 Then
      cp.lTextStyleDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.BlockDictionary) <> 0 Then
      cp.lBlockDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.LayoutDictionary) <> 0 Then
      cp.lLayoutDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Post-Dict Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Post-Dict Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
      sr.ReadUntilTag("<<Begin CadPanel LayerOverrides")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel LayerOverrides"
        Dim prop As System.Reflection.PropertyInfo = Nothing
        layerOverride = DirectCast(MainClassLibrary.Reflection.GetPropertyValue(cp, header, prop, Nothing, Nothing), ILayerColorOverride)
        cp.AddLayerOverride(layerOverride)
        header = sr.ReadBlankLines
      Loop
    End If
    cp.ReadCustomLast(sr, fileVersion, header, errLog)
    header = ">>End CadPanel Data"
    sr.ReadUntilTag(header)
    cp.SetViewLimit(cp.lCurrentViewLimit, True)
    cp.Close()
    ' lSuppressDraw is never changed in this reader, so drawing stays as the caller left it.
    cp.OnReadingComplete(New EventArgs)
  End Sub

  ''' <summary>
  ''' Reads revision 8. The settings sections use the "Pre-Settings" and "Post-Settings" tags, and
  ''' no ReadCustomLast call is made before the end tag.
  ''' </summary>
  Private Shared Sub Read_1_0_0_8(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByRef header As String, ByRef errLog As String)
    cp.OnReadingBegun(New EventArgs)
    header = sr.ReadBlankLines
    Dim options As IOOptionsEnum = CType([Enum].Parse(GetType(IOOptionsEnum), header.Split("="c)(1).Trim), IOOptionsEnum)
    Dim layerOverride As ILayerColorOverride
    cp.Open()
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Pre-Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Pre-Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
    End If
    cp.ReadCustomDictionaries(sr, fileVersion, IOContextEnum.File, header, errLog)
    If (options And IOOptionsEnum.LayerDictionary) <> 0 Then
      cp.lLayerDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.TextStyleDictionary) <> 0 Then
      cp.lTextStyleDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.BlockDictionary) <> 0 Then
      cp.lBlockDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.LayoutDictionary) <> 0 Then
      cp.lLayoutDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Post-Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Post-Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
      sr.ReadUntilTag("<<Begin CadPanel LayerOverrides")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel LayerOverrides"
        Dim prop As System.Reflection.PropertyInfo = Nothing
        layerOverride = DirectCast(MainClassLibrary.Reflection.GetPropertyValue(cp, header, prop, Nothing, Nothing), ILayerColorOverride)
        cp.AddLayerOverride(layerOverride)
        header = sr.ReadBlankLines
      Loop
    End If
    ' Any data a derived panel wrote after the layer overrides is skipped by the scan to the end
    ' tag.
    header = ">>End CadPanel Data"
    sr.ReadUntilTag(header)
    cp.SetViewLimit(cp.lCurrentViewLimit, True)
    cp.Close()
    cp.OnReadingComplete(New EventArgs)
  End Sub

  ''' <summary>
  ''' Reads revisions 6 and 7: pre- and post-settings around the dictionaries, with no layer
  ''' override section and no ReadCustomLast call.
  ''' </summary>
  Private Shared Sub Read_1_0_0_6(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByRef header As String, ByRef errLog As String)
    cp.OnReadingBegun(New EventArgs)
    header = sr.ReadBlankLines
    Dim options As IOOptionsEnum = CType([Enum].Parse(GetType(IOOptionsEnum), header.Split("="c)(1).Trim), IOOptionsEnum)
    cp.Open()
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Pre-Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Pre-Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
    End If
    cp.ReadCustomDictionaries(sr, fileVersion, IOContextEnum.File, header, errLog)
    If (options And IOOptionsEnum.LayerDictionary) <> 0 Then
      cp.lLayerDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.TextStyleDictionary) <> 0 Then
      cp.lTextStyleDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.BlockDictionary) <> 0 Then
      cp.lBlockDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.LayoutDictionary) <> 0 Then
      cp.lLayoutDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Post-Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Post-Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
    End If
    header = ">>End CadPanel Data"
    sr.ReadUntilTag(header)
    cp.SetViewLimit(cp.lCurrentViewLimit, True)
    cp.Close()
    cp.OnReadingComplete(New EventArgs)
  End Sub

  ''' <summary>
  ''' Reads revision 5. There is one settings section, after the dictionaries, and neither
  ''' OnReadingBegun nor OnReadingComplete is called.
  ''' </summary>
  Private Shared Sub Read_1_0_0_5(ByVal cp As CadPanel, ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByRef header As String, ByRef errLog As String)
    header = sr.ReadBlankLines
    Dim options As IOOptionsEnum = CType([Enum].Parse(GetType(IOOptionsEnum), header.Split("="c)(1).Trim), IOOptionsEnum)
    cp.Open()
    ' Custom dictionaries are still read first, because this layout has no settings section before
    ' the dictionaries.
    cp.ReadCustomDictionaries(sr, fileVersion, IOContextEnum.File, header, errLog)
    If (options And IOOptionsEnum.LayerDictionary) <> 0 Then
      cp.lLayerDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.TextStyleDictionary) <> 0 Then
      cp.lTextStyleDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.BlockDictionary) <> 0 Then
      cp.lBlockDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    If (options And IOOptionsEnum.LayoutDictionary) <> 0 Then
      cp.lLayoutDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
    End If
    ' With a single section after the dictionaries, settings in this layout can refer to
    ' dictionary entries that are already loaded.
    If (options And IOOptionsEnum.Settings) <> 0 Then
      sr.ReadUntilTag("<<Begin CadPanel Settings")
      header = sr.ReadBlankLines
      Do While header <> ">>End CadPanel Settings"
        MainClassLibrary.Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
        header = sr.ReadBlankLines
      Loop
    End If
    header = ">>End CadPanel Data"
    sr.ReadUntilTag(header)
    cp.SetViewLimit(cp.lCurrentViewLimit, True)
    ' Reading ends here with no ReadingComplete event, so handlers of that event are not notified
    ' for revision 5 files.
    cp.Close()
  End Sub

#End Region

End Class
