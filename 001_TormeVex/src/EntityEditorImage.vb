' Builds the property-editor panel for image entities in three groups: Image Source, Appearance
' and Geometry. InitilizePropertyEditorControls fills one shared list with a group's built-in
' controls, calls an overridable hook so derived editors can append their own, passes the list to
' the container's AddGroup, then clears it for the next group. The Reload button reloads every
' bound image. The nested ImagePathEditor browses for the saved path, first asking the CadPanel to
' resolve paths that start with "." so the dialog can open at the file's real folder.
Imports System.IO
Imports MainClassLibrary

''' <summary>
''' Abstract base for image entity editors, and the three Add hooks do nothing here. A subclass
''' overrides only the hooks whose groups it needs to extend.
''' </summary>
Public MustInherit Class EntityEditorImage
  Inherits EntityEditorClassSpecific

  ''' <summary>
  ''' Called after Visibility, Mirrored, Soften Edges and Grayscale are in pes, and before the
  ''' Appearance group is added. Anything added here therefore appears at the end of that group.
  ''' </summary>
  Protected Overridable Sub AddAppearanceControls(ByRef pe As PropertyEditor.Container, ByRef pes As MainClassLibrary.List(Of PropertyEditor.Control))
  End Sub

  ''' <summary>
  ''' Called after the six built-in Image Source controls, from Saved path through Reload image, are
  ''' in pes, and before that group is added.
  ''' </summary>
  Protected Overridable Sub AddImageSourceControls(ByRef pe As PropertyEditor.Container, ByRef pes As MainClassLibrary.List(Of PropertyEditor.Control))
  End Sub

  ''' <summary>
  ''' Called after the grip, angle, scale and Fills/Holes controls are in pes, and just before the
  ''' Geometry group is added.
  ''' </summary>
  Protected Overridable Sub AddGeometryControls(ByRef pe As PropertyEditor.Container, ByRef pes As MainClassLibrary.List(Of PropertyEditor.Control))
  End Sub

  Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
    Dim pes As New MainClassLibrary.List(Of PropertyEditor.Control)

    ' The saved-path browser is first in the group, ahead of the Folder and File name parts and
    ' the resolved path.
    pes.Add(New ImagePathEditor(propertyEditor, CadPanel, Me))
    pes.Add(New PropertyEditor.FolderBrowser(propertyEditor, "Folder", "Folder", "Enter the folder where the image file can be found." _
                                                , False _
                                                , Nothing))
    pes.Add(New PropertyEditor.TextBox(propertyEditor, "File name", "FileName", "Enter the file name." _
                                           , False))
    pes.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "File state", "FileState", GetType(eImage.FileStateEnum) _
                                                , "Indicates whether the file was found at the saved path and has a compatible format." _
                                                , True _
                                                , Nothing))
    pes.Add(New PropertyEditor.FileBrowser(propertyEditor, "Resolved path", "ResolvedFilePath", "Indicates the resolved path in cases where the saved path is a relative path (i.e. states with '.\')." _
                                               , True _
                                               , Nothing, "All files, *.*|*.*"))
    pes.Add(New PropertyEditor.Button(propertyEditor, "Reload image", AddressOf ReloadButton_Click _
                                              , "Click to reload image(s)." _
                                              , False _
                                              , Nothing))
    AddImageSourceControls(pe, pes)
    pe.AddGroup("Image Source", pes)

    ' Clearing starts the next group from an empty list. Without it, the Image Source controls
    ' would be handed to AddGroup again with Appearance.
    pes.Clear()
    pes.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Visibility", "Visibility", GetType(eImage.VisibilityEnum) _
                                                , "Select visibility option." _
                                                , False _
                                                , Nothing))
    pes.Add(New PropertyEditor.CheckBox(propertyEditor, "Mirrored", "IsMirrored" _
                                                , "Determines whether the image is mirrored." _
                                                , False _
                                                , Nothing))
    pes.Add(New PropertyEditor.CheckBox(propertyEditor, "Soften Edges", "SoftenEdges" _
                                                , "Determines whether the image appears pixelated (faster rendering) or softer (slower rendering)." _
                                                , False _
                                                , Nothing))
    pes.Add(New PropertyEditor.CheckBox(propertyEditor, "Grayscale", "DisplayInGrayscale" _
                                                , "Determines whether the image is displayed in grayscale." _
                                                , False _
                                                , Nothing))
    AddAppearanceControls(pe, pes)
    pe.AddGroup("Appearance", pes)

    pes.Clear()
    ' The numbers 0, 1 and 2 choose which grip each box edits. All three share
    ' GetGripLocation_ButtonClick, so that handler has to tell the boxes apart.
    pes.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "First point", 0 _
                           , "Enter first point." _
                           , False _
                           , AddressOf GetGripLocation_ButtonClick))
    pes.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Second point", 1 _
                           , "Enter second point." _
                           , False _
                           , AddressOf GetGripLocation_ButtonClick))
    pes.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Y/X scale grip", 2 _
                           , "Enter control point." _
                           , False _
                           , AddressOf GetGripLocation_ButtonClick))
    pes.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Angle", "Angle" _
                                           , CadPanel.AngleFormatTracking _
                                           , 1 _
                                           , "Enter orientation angle." _
                                           , False _
                                           , AddressOf GetAngle_ButtonClick))
    ' Scale and Scale Y/X both pick their value through GetDistance_ButtonClick, and both pass
    ' "auto" as the last argument.
    pes.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Scale", "Scale" _
                                           , "Enter scale factor." _
                                           , False _
                                           , AddressOf GetDistance_ButtonClick _
                                           , Nothing, Nothing, "auto"))
    pes.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Scale Y/X", "ScaleY_X" _
                                           , "Enter scale factor of the image y-axis relative to the x-axis." _
                                           , False _
                                           , AddressOf GetDistance_ButtonClick, Nothing, Nothing, "auto"))
    ' The two list boxes differ only in label, property name and the final flag: True for Fills,
    ' False for Holes.
    pes.Add(New EditorBase.CompoundSubShapeListBox(pe, "Fills", "Fills", True))
    pes.Add(New EditorBase.CompoundSubShapeListBox(pe, "Holes", "Holes", False))
    AddGeometryControls(pe, pes)
    pe.AddGroup("Geometry", pes)
  End Sub

  ''' <summary>
  ''' The For Each converts each bound item to eImage, so every bound item must be an eImage. If a
  ''' selection mixes in another type, the conversion throws an InvalidCastException.
  ''' </summary>
  Private Sub ReloadButton_Click(ByVal sender As System.Object, ByVal e As PropertyEditor.ButtonClickArgs)
    Dim img As eImage
    For Each img In propertyEditor.BoundItems
      img.Reload()
    Next
  End Sub

  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp)
  End Sub

  Public Class ImagePathEditor
    Inherits PropertyEditor.FileBrowser

    Private cadPanel As CadPanel
    Private owner As EntityEditorClassSpecific
    ''' <summary>
    ''' Replaces the base browse action so that relative saved paths can be resolved before the
    ''' dialog opens.
    ''' </summary>
    Protected Overrides Sub Button_Click(ByVal sender As System.Object, ByVal e As PropertyEditor.ButtonClickArgs)
      Dim ofd As New OpenFileDialog

      Dim filePath = textBox.Text

      ' A value such as ".\pics\a.png" is treated as relative and sent to the panel as a
      ' resolution request. The resolved path is used only if a handler sets IsResolved. Otherwise
      ' the raw text is kept, and File.Exists then checks it against the process working
      ' directory.
      If filePath.StartsWith(".") Then
        Dim args As New IO1.RelativePathRequestEventArgs(filePath)
        cadPanel.RaiseRequestToResolveRelativePath(args)
        If args.IsResolved Then
          filePath = args.ResolvedPath
        End If
      End If

      ' If the file exists, the dialog opens in its folder with the file preselected. A missing or
      ' unresolved path falls back to the user's Desktop.
      If File.Exists(filePath) Then
        ofd.InitialDirectory = Path.GetDirectoryName(filePath)
        ofd.FileName = Path.GetFileName(filePath)
      Else
        ofd.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
      End If

      ofd.Title = "Browse for file for image path  "
      ofd.Filter = FileFilter
      ' Only an OK result writes the chosen path back into the control, so Cancel leaves the saved
      ' path unchanged. The dialog is disposed on both outcomes.
      If ofd.ShowDialog(Me) = DialogResult.OK Then InputControlValue = ofd.FileName
      ofd.Dispose()
    End Sub
    Public Sub New(ByVal parentEditor As PropertyEditor.Container, ByVal cp As CadPanel, ByVal owner As EntityEditorClassSpecific _
                  )
      ' The base is set up as the "Saved path" browser for FilePath, with an image-type filter.
      ' The Button_Click override reads that filter back through FileFilter.
      MyBase.New(parentEditor, "Saved path", "FilePath", "Enter file path", False, Nothing, "All Image Files (*.bmp, *.gif, *.jpg, *.png, *.tif,*.tiff, *wmf, *.emf)|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*wmf;*.emf|Bitmap Files (*.bmp)|*.bmp|Graphics Interchange Format Files (*.gif)|*.gif|Jpeg Files (*.jpg, *.jpeg)|*.jpg;*.jpeg|Portable Network Graphics Files (*.png)|*.png|Tagged Image Format Files (*.tif, *.tiff)|*.tif;*.tiff|Metafiles (*.wmf, *.emf)|*.wmf;*.emf")
      ' Points the base's button at the override above, so clicks run the relative-path resolution
      ' instead of a plain browse.
      ButtonCallback = AddressOf Button_Click
      cadPanel = cp
      Me.owner = owner
    End Sub
  End Class
End Class
