' Moves CadPanel content between the panel and the Windows clipboard, saves a set of panel
' properties to a per-user settings file, and covers closing, command listing, reference
' dictionary lookup and resolving units and formats. Reading tries clipboard formats in a fixed
' priority: the panel's own serialized format, the exchange format, file drop lists, text, images
' and then enhanced metafiles. Each format becomes new entities plus a base point for placement.
' Writing sorts the selection by draw order and can put a JPEG drop list and a bitmap on the
' clipboard. It then writes the native and exchange text streams, can add a metafile, and closes
' the clipboard at the end. Global settings are read and written as property assignment lines
' between begin and end tags, driven by the panel's list of global setting names.
Imports System.Text
Imports System.Drawing.Imaging
Imports MainClassLibrary

Partial Public Class CadPanel
    Inherits Panel
    Implements IHelpProvider
    Implements IRaisesObjectChangedEvent, IRaisesStatusEvents
    Implements ITransformPCS
    Implements IUnitsProvider

#Region " Reading and writing of CadPanel data "

    ''' <summary>
    ''' Returns True when entitiesRead holds new entities to paste; on False, errLog carries the
    ''' reason. The ElseIf order sets the priority, so a clipboard holding several formats is read
    ''' only through the first one that matches. For example, a file drop list wins over text, and
    ''' text is tried before a bitmap image. Any exception in a branch becomes an errLog message
    ''' instead of propagating.
    ''' </summary>
    Friend Shared Function ReadFromClipboard(cp As CadPanel, ByRef entitiesRead As List(Of eEntity), ByRef basePoint As Vector2d, ByRef errLog As String) As Boolean

        Try
            ' The format name is built from the assembly name in the same way
            ' WriteCadPanelDataToClipboard builds it, so only data written by a panel from the
            ' same assembly matches here.
            If Clipboard.ContainsData(MainClassLibrary.Reflection.GetAssemblyName() & ".CadPanel") Then       'tell whether the clipboard contains objects that were copied from a CadPanel
                ' The second argument tells the native read (False) apart from the exchange read
                ' (True) in the next branch.
                If ReadCadPanelDataFromClipboard(cp, False, entitiesRead, basePoint, errLog) Then
                    Return True
                Else
                    Return False
                End If
            ElseIf Clipboard.ContainsData(cbExchangeName) Then 'tell whether the clipboard contains exchange objects derived from the entities here
                If ReadCadPanelDataFromClipboard(cp, True, entitiesRead, basePoint, errLog) Then
                    Return True
                Else
                    Return False
                End If
            ElseIf Clipboard.ContainsFileDropList Then
                If ReadBitmapDataFromClipboard(cp, entitiesRead, basePoint, errLog) Then
                    Return True
                Else
                    Return False
                End If
            ElseIf Clipboard.ContainsText Then
                ' Gives a derived panel the first chance to interpret the text; the base
                ' ReadTextFromClipboard always declines, so the fallback below runs.
                If cp.ReadTextFromClipboard(entitiesRead, basePoint, errLog) Then
                    Return True
                Else
                    Dim str As String = Clipboard.GetText
                    ' Text that ends in an image extension is taken as a path to an image file and
                    ' becomes a bitmap entity; any other text becomes a single text entity.
                    If ImageInfo.HasImageExtension(str, False) Then
                        Dim vec As New Vector2d

                        Dim bm As New eBitmap(cp.CurrentEntityList)
                        bm.Open()
                        ' For example, an annotation scale of 48 and a paste image scale of 1 give
                        ' Scale = 48 / 96 * 1 = 0.5.
                        bm.Scale = cp.CurrentLayout.AnnotationScale / 96.0 * cp.lPasteImageScale     'make the image approximately 96ppi
                        bm.FilePath = str
                        ' The bitmap is added only when Close succeeds, and the list is created
                        ' only when missing, so an existing list is appended to rather than
                        ' replaced.
                        If bm.Close(errLog) Then
                            If entitiesRead Is Nothing Then entitiesRead = New List(Of eEntity)
                            entitiesRead.Add(bm, False)

                            vec(0) += CType(bm.LayoutBox, Box).Width()
                            basePoint = New Vector2d               'set base point to zero to paste text so that it snaps to the current cursor position
                            Return True
                        Else
                            errLog = "Sorry, the image could not be added."
                            Return False
                        End If
                    Else
                        ' Text is the last fallback and takes the whole clipboard string as the
                        ' content of one entity.
                        Dim txt As New eText(CType(cp.CurrentEntityList, EntityList))
                        txt.Open()
                        txt.Text = str
                        basePoint = New Vector2d               'set base point to zero to paste text so that it snaps to the current cursor position
                        If txt.Close() Then
                            ' Unlike the bitmap branch, this replaces any list passed in with a
                            ' new one that holds only the text entity.
                            entitiesRead = New List(Of eEntity)(New eEntity() {txt})
                            Return True
                        Else
                            ' A text entity that fails to close ends with the generic "nothing
                            ' valid" message.
                            GoTo noParse
                        End If
                    End If
                End If
            ElseIf Clipboard.ContainsImage Then
                If ReadBitmapDataFromClipboard(cp, entitiesRead, basePoint, errLog) Then
                    Return True
                Else
                    Return False
                End If
            ElseIf Clipboard.ContainsData(DataFormats.EnhancedMetafile) Then
                ' The metafile is fetched through the native clipboard calls, using this panel's
                ' window handle.
                Dim mf As Metafile = ClipboardWinAPI.GetClipboardDataEnhMetafile(cp.Handle)
                If mf Is Nothing Then
                    errLog = "Metafile (emf) in the clipboard was invalid."
                    Return False
                Else
                    ' The eMetafile entity is given a file path rather than the image itself, so
                    ' the clipboard metafile is first saved to a file the user picks.
                    Dim src As New SaveFileDialog
                    ' The host is asked, through an event, to resolve the relative folder; if
                    ' nothing resolves it, the dialog starts on the desktop.
                    Dim rrp As New RelativePathRequestEventArgs(".\")
                    cp.RaiseRequestToResolveRelativePath(rrp)
                    If rrp.IsResolved Then
                        src.InitialDirectory = rrp.ResolvedPath
                    Else
                        src.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
                    End If
                    src.Title = "Save enhanced metafile: "
                    src.Filter = "Enhanced Metafiles: *.emf|*.emf"
                    If src.ShowDialog(cp) = System.Windows.Forms.DialogResult.OK Then
                        Using g As Graphics = cp.CreateGraphics
                            ' A new metafile is recorded to the chosen file, with the screen
                            ' device context as reference, and the clipboard metafile is drawn
                            ' into it at the origin. The recording graphics is disposed first and
                            ' the metafile next; the hdc is released last, after the metafile that
                            ' used it.
                            Dim src_mf As New Metafile(src.FileName, g.GetHdc(), EmfType.EmfOnly)
                            Using src_g As Graphics = System.Drawing.Graphics.FromImage(src_mf)
                                src_g.DrawImage(mf, 0, 0)
                            End Using
                            src_mf.Dispose()
                            g.ReleaseHdc()
                        End Using

                        Dim emf As New eMetafile(cp.CurrentEntityList)
                        emf.Open()
                        emf.FilePath = src.FileName
                        If entitiesRead Is Nothing Then entitiesRead = New List(Of eEntity)
                        ' If Close fails the entity is left out, yet the branch still returns True
                        ' with whatever the list already held.
                        If emf.Close Then entitiesRead.Add(emf, False)
                        basePoint = New Vector2d
                    Else
                        errLog = "Saving the metafile (emf) from the clipboard was canceled."
                        Return False
                    End If
                    Return True
                End If
            Else
' Reached when no known format is present, and by the jump from a text entity that fails to close.
noParse:
                errLog = "Could not read from clipboard because there was nothing valid in the clipboard."
                Return False
            End If
        Catch ex As Exception
            errLog = "Could not read from clipboard because it has invalid objects. Error message: " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Override point for derived panels that turn clipboard text into entities; returning True
    ''' claims the text and skips the default image-path and plain-text handling.
    ''' </summary>
    Protected Overridable Function ReadTextFromClipboard(ByRef entitiesRead As List(Of eEntity), ByRef basePoint As Vector2d, ByRef errLog As String) As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Builds a list of sources and makes one bitmap entity per source, laid out left to right. The
    ''' list holds either the keyword "CB" for an image held in the clipboard, or each path from the
    ''' drop list. Returns True if at least one bitmap closed successfully.
    ''' </summary>
    Friend Shared Function ReadBitmapDataFromClipboard(cp As CadPanel, ByRef entitiesRead As List(Of eEntity), ByRef basePoint As Vector2d, ByRef errLog As String) As Boolean

        Dim bmp As eBitmap
        Dim ex As Exception = Nothing

        Dim ls As New List(Of String)   'the list of file paths
        If Clipboard.ContainsImage Then
            Try
                ls.Add("CB", False)        'only works if you specify "false" for the "throwException" argument of Add
            Catch e As Exception
                errLog = "Sorry, the image could not be retrieved from the clipboard." & ControlChars.Lf & ControlChars.Lf & _
                "Exception message: " & ControlChars.Lf & e.Message
                Return False
            End Try
        Else
            ' A failing path records its message and the loop moves on to the next path, so errLog
            ' keeps only the last failure.
            Dim sc As Specialized.StringCollection = Clipboard.GetFileDropList()     'get the list of file paths from the clipboard

            For i As Integer = 0 To sc.Count - 1
                Try
                    ls.Add(sc(i), False)        'only works if you specify "false" for the "throwException" argument of Add
                Catch e As Exception
                    errLog = "Sorry, the image could not be retrieved from the clipboard." & ControlChars.Lf & ControlChars.Lf & _
                    "Exception message: " & ControlChars.Lf & e.Message
                End Try
            Next
            ' An empty drop list, or one where every Add failed, returns False without touching
            ' entitiesRead.
            If ls.Count = 0 Then Return False
        End If

        Dim anyBitmapAdded As Boolean = False

        Dim basePnt As New Vector2d

        For Each Path As String In ls
            If Path = "CB" Then                'the image path is the "image in clipboard" keyword?
                bmp = New eBitmap(cp.CurrentEntityList)
            Else
                bmp = CType(eBitmap.GetNewFromClipboard(cp.CurrentEntityList, Path), eBitmap)
            End If
            bmp.Open()

            If Path = "CB" Then
                Try
                    Dim winBmp As System.Drawing.Bitmap = CType(My.Computer.Clipboard.GetImage, System.Drawing.Bitmap)
                    ' Embeds the clipboard image in the entity and then hands it to the entity
                    ' class for processing in the background; on failure ex carries the reason.
                    If eBitmap.SetEmbeddedImage(bmp, winBmp, ImageInfo.ImageTypeEnum.GDIplus, ex) Then
                        bmp.EntityClass.ProcessImageAsync(bmp)
                    Else
                        errLog = "The image could not be embedded from the clipboard:" & ControlChars.Lf & ControlChars.Lf & _
                        "Exception message: " & ControlChars.Lf & ex.Message
                        Return False
                    End If
                Catch ex1 As Exception
                    errLog = "The image could not be embedded from the clipboard:" & ControlChars.Lf & ControlChars.Lf & _
                    "Exception message: " & ControlChars.Lf & ex1.Message
                    Return False
                End Try
            End If

            bmp.Scale = cp.CurrentLayout.AnnotationScale / 96.0 * cp.lPasteImageScale        'make the image approximately 96ppi
            ' Point0 is moved to basePnt with validation off, so the move does not connect the
            ' image to other entities. basePnt then advances by the image width and is assigned to
            ' Point1. For example, with basePnt at (0,0) and an image 200 wide, Point0 = (0,0) and
            ' Point1 = (200,0).
            bmp.Point0.CausesValidation = False                     'prevent this entity from connecting to other entities
            Vector2d.Assign(basePnt, bmp.Point0)                   'set the base point at the lower left corner of the bitmap
            bmp.Point0.CausesValidation = True                      'enable this entity to connect to other entities
            basePnt(0) += CType(bmp.LayoutBox, Box).Width            'set the base point so that it does not overlap with the previous image
            Vector2d.Assign(basePnt, bmp.Point1)

            ' A bitmap that fails to close is not added, and the next image starts at its right
            ' edge without the extra gap.
            If bmp.Close(errLog) Then
                If entitiesRead Is Nothing Then entitiesRead = New List(Of eEntity)
                entitiesRead.Add(bmp, False)

                ' Continuing the example, basePnt becomes (220,0), so the next image starts 10% of
                ' the previous width to the right.
                basePnt(0) += CType(bmp.LayoutBox, Box).Width * 0.1      'add a little spacing between images
                anyBitmapAdded = True
            End If
        Next
        ' The images keep their layout relative to the origin where the first image's Point0 was
        ' placed, and the returned base point is that same origin.
        basePoint = New Vector2d               'set base point to zero to paste text so that it snaps to the current cursor position
        Return anyBitmapAdded

    End Function

    ''' <summary>
    ''' Writes the current selection to the clipboard in up to four forms. Returns False with msg
    ''' set when the clipboard cannot be opened or when the native or exchange data cannot be
    ''' written. Sorting by draw order first makes every form list the entities in drawing order.
    ''' </summary>
    Friend Shared Function WriteSelectedToClipboard(cp As CadPanel, ByRef basePoint As Vector2d, ByRef msg As String) As Boolean

        cp.lSelectedEntities.Sort(eEntity.DrawOrderComparer)
        ' The export extents of the selection set the area rendered into the bitmap and the
        ' metafile. Entities are drawn as unselected in export context, using the panel's
        ' alternate-colour choice and export back colour.
        Dim maxbox As BoundingBox = CadPanel.GetExportExtentsForSelection(cp)
        Dim args As New DrawArgs(CType(cp.CurrentEntityList, EntityList), Nothing, Nothing, Nothing, DrawContextEnum.Unselected Or DrawContextEnum.Export,
                                     cp.lExportImageUsingAlternateColors, cp.lExportImageBackColor)

        If cp.lClipBitmap Then
            Try
                ' The bitmap is rendered at the export resolution in 32-bit ARGB.
                Dim bmp As Bitmap = CadPanelArea.GetBitmap(cp.CurrentLayout, cp.lSelectedEntities, maxbox, cp.lExportImageResolution, PixelFormat.Format32bppArgb, args)

                ' The bitmap is saved as a JPEG under a fixed name in the temp folder and offered
                ' as a file drop list, so each copy overwrites the same file.
                Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "CadPanelClip.jpg")
                bmp.Save(path, ImageFormat.Jpeg)

                Dim sc As New Collections.Specialized.StringCollection
                sc.Add(path)
                Clipboard.SetFileDropList(sc)
                ' Here the clipboard is opened after the drop list was set, and not through the
                ' emptying call used in the other branch.
                If Not ClipboardWinAPI.OpenClipboard(cp.Handle) Then
                    msg = "failed to open clipboard after writing bitmap to clipboard."
                    Return False
                End If
                ClipboardWinAPI.SetClipboardDataBitmap(cp.CreateGraphics.GetHdc, bmp)
            Catch ex As Exception
                ' If anything in the bitmap path throws, the clipboard is emptied and writing goes
                ' on with the other formats; msg is set only when even that fails.
                If Not ClipboardWinAPI.OpenAndEmptyClipboard(cp.Handle) Then
                    msg = "an exception occurred while trying to add the bitmap to the clipboard: " & ex.Message
                    Return False
                End If
            End Try
        Else
            If Not ClipboardWinAPI.OpenAndEmptyClipboard(cp.Handle) Then
                msg = "failed to open clipboard."
                Return False
            End If
        End If

        ' The native stream holds every selected entity, with dependencies gathered into the
        ' panel's dependency list. The exchange stream goes through
        ' FilterEntitySelectedAndBaseType instead.
        If Not WriteCadPanelDataToClipboard(cp, basePoint, msg) Then Return False
        If Not WriteCadPanelExchangeDataToClipboard(cp, basePoint, msg) Then Return False

        ' A metafile failure only sets msg; the clipboard is still closed and True is returned, so
        ' the formats already written stay on the clipboard.
        If cp.lClipMetafile Then
            Try
                Dim emf As Metafile = CadPanelArea.GetMetafile(cp.CurrentLayout, cp.SelectedEntities, maxbox, cp.lEMFType, args)
                ClipboardWinAPI.SetClipboardDataEnhMetafile(emf)
            Catch ex As Exception
                msg = "an exception occurred while trying to add the metafile to the clipboard: " & ex.Message
            End Try
        End If

        ClipboardWinAPI.CloseClipboard()

        Return True

    End Function

    ''' <summary>
    ''' Serializes the selection as text into a memory stream and stores it under the
    ''' assembly-specific format name that ReadFromClipboard checks first. The order is: begin tag,
    ''' version, entity class header, base point, current annotation scale, dependency data, the
    ''' filtered entities, end tag. Dependencies are collected before writing, so referenced objects
    ''' come ahead of the entities that use them.
    ''' </summary>
    Private Shared Function WriteCadPanelDataToClipboard(cp As CadPanel, ByRef basePoint As Vector2d, ByRef msg As String) As Boolean

        Dim deps As DependencyList = cp.GetDependencyList
        Dim context As IOContextEnum

        Dim stm As New System.IO.MemoryStream
        Dim sw As New System.IO.StreamWriter(stm)
        context = IOContextEnum.Clipboard

        ' With AutoFlush off, the single Flush before SetClipboardData makes sure the memory
        ' stream holds all the text when it is handed over.
        sw.AutoFlush = False
        sw.WriteLine("<<Begin TormeVex Clipboard")
        sw.WriteLine("Version: " & lCurrentFileVersion.ToString)
        sw.WriteLine()

        eEntity.cEntity.WriteEntityClassHeader(cp.entityClassRegistryBycType.Values, sw)      'write the known class versions before anything else
        sw.WriteLine()
        sw.WriteLine("Base point = " & (basePoint).ToString)
        sw.WriteLine("Current Annoscale = " & (cp.CurrentEntityList.AnnotationScale).ToString)
        For Each ent As eEntity In cp.lSelectedEntities
            eEntity.GetDependecies(ent, deps)              'get the list of dependencies of this entity
        Next

        deps.WriteDependencyData(cp, sw, context)

        Dim filtr As New EntityFilter(AddressOf FilterEntitySelected)                                'filter for output of entities
        cp.lCurrentEntityList.Write(sw, context, filtr)                                    'write all the selected CadPanel data 

        sw.WriteLine(">>End TormeVex Clipboard")
        sw.Flush()
        ' On failure the clipboard is closed here, because the caller returns at once and never
        ' reaches its own CloseClipboard.
        If Not ClipboardWinAPI.SetClipboardData(MainClassLibrary.Reflection.GetAssemblyName() & ".CadPanel", stm) Then        'add the objects
            sw.Close()
            ClipboardWinAPI.CloseClipboard()
            msg = "could not set clipboard data."
            Return False
        End If
        sw.Close()

        Return True

    End Function

    ''' <summary>
    ''' Uses the same layout as the native writer, but is stored under cbExchangeName and collects
    ''' into a fresh dependency list rather than the panel's.
    ''' </summary>
    Private Shared Function WriteCadPanelExchangeDataToClipboard(cp As CadPanel, ByRef basePoint As Vector2d, ByRef msg As String) As Boolean

        Dim deps As New DependencyList
        Dim context As IOContextEnum

        Dim stm As New System.IO.MemoryStream
        Dim sw As New System.IO.StreamWriter(stm)
        context = IOContextEnum.Clipboard

        sw.AutoFlush = False
        sw.WriteLine("<<Begin TormeVex Clipboard")
        sw.WriteLine("Version: " & lCurrentFileVersion.ToString)
        sw.WriteLine()

        eEntity.cEntity.WriteEntityClassHeader(cp.entityClassRegistryBycType.Values, sw)      'write the known class versions before anything else
        sw.WriteLine()
        sw.WriteLine("Base point = " & (basePoint).ToString)
        sw.WriteLine("Current Annoscale = " & (cp.CurrentEntityList.AnnotationScale).ToString)

        ' Only entities whose type is defined in the assembly returned by GetCallingAssembly add
        ' dependencies. Other entities the filter accepts are still written, but their referenced
        ' objects are not.
        Dim callingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetCallingAssembly

        For Each ent As eEntity In cp.lSelectedEntities
            If ent.GetType.Assembly Is callingAssembly Then eEntity.GetDependecies(ent, deps)        'get the list of dependencies of this entity, but only if it comes from the calling assembly
        Next

        deps.WriteDependencyData(cp, sw, context)

        Dim filtr As New EntityFilter(AddressOf FilterEntitySelectedAndBaseType)                                'filter all the BaseType selected entities
        cp.lCurrentEntityList.Write(sw, context, filtr)                                    'write all the selected CadPanel data 

        sw.WriteLine(">>End TormeVex Clipboard")
        sw.Flush()
        If Not ClipboardWinAPI.SetClipboardData(cbExchangeName, stm) Then        'add the objects
            sw.Close()
            ClipboardWinAPI.CloseClipboard()
            msg = "could not set clipboard data."
            Return False
        End If
        sw.Close()

        Return True

    End Function

    ''' <summary>
    ''' Copies every property named in the source's global settings list to the destination by
    ''' reflection, so both panels end with equal values under those names.
    ''' </summary>
    Public Shared Sub MatchGlobalSettings(ByVal source As CadPanel, ByVal destination As CadPanel)

        For Each name As String In source.globalSettingsNames
            MainClassLibrary.Reflection.SetPropertyValue(destination, name, MainClassLibrary.Reflection.GetPropertyValue(source, name))
        Next

    End Sub

    ''' <summary>
    ''' Reads the per-user file that WriteGlobalSettings creates; a missing file, or a version line
    ''' other than "Version = 1.1", leaves the panel unchanged. Each line up to the end tag is
    ''' applied as a property assignment, except DisplayColors lines, which are parsed into the
    ''' colour set.
    ''' </summary>
    Private Shared Sub ReadGlobalSettings(ByVal cp As CadPanel)

        Dim path As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "CadPanel", "GlobalSettings.txt")
        If Not IO.File.Exists(path) Then Exit Sub
        Dim reader As New Rdr(path)
        reader.ReadUntilTag("<<Begin CadPanel Global Settings")

        Dim s As String = reader.ReadLine       'the version will not be checked, but will be updated with the next SaveConfiguration
        If s <> "Version = 1.1" Then
            reader.Close()
            Exit Sub
        End If

        ' The flag is True while the lines are applied and is cleared only after the reader is
        ' closed.
        cp.isReadingGlobalSettings = True
        Do Until s = ">>End CadPanel Global Settings"
            If s Like "DisplayColors = *" Then
                Dim strArg As String = MainClassLibrary.Reflection.ParseAssignmentString(s)
                ColorSet.TryParse(strArg, cp.DisplayColors)
            Else
                MainClassLibrary.Reflection.SetPropertyValue(cp, s)      'set properties from the global settings
            End If

            s = reader.ReadLine
        Loop

        reader.Close()
        cp.isReadingGlobalSettings = False

    End Sub

    ''' <summary>
    ''' Creates the per-user folder when needed and overwrites the settings file. It writes the
    ''' begin tag, the version line that ReadGlobalSettings requires, one line per global setting
    ''' name, and the end tag.
    ''' </summary>
    Private Shared Sub WriteGlobalSettings(ByVal cp As CadPanel)

        Dim dir As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "CadPanel")
        If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)

        Dim path As String = IO.Path.Combine(dir, "GlobalSettings.txt")        'file path

        Dim wtr As New IO.StreamWriter(path)
        wtr.WriteLine("<<Begin CadPanel Global Settings")
        wtr.WriteLine("Version = 1.1")
        For Each s As String In cp.globalSettingsNames
            MainClassLibrary.Reflection.WritePropertyValue(wtr, cp, s)
        Next
        wtr.WriteLine(">>End CadPanel Global Settings")
        wtr.Close()

    End Sub

    ''' <summary>
    ''' Appends diagnostic state to a dump: the cursor and transactor state, the transaction log,
    ''' the current layout and its open entities, then the console log. An exception while
    ''' collecting is written into the dump instead of propagating, so a partly written section ends
    ''' with the error text.
    ''' </summary>
    Public Overridable Sub AddToDumpFile(ByVal sw As IO.StreamWriter, ByVal ex As Exception)

        sw.WriteLine("CadPanel Dump:")
        sw.WriteLine("")

        Try
            sw.WriteLine("Cursor data: ")
            If CursorCP.IsEngaged Then
                sw.WriteLine("Engaged transactor: " & CursorCP.Transactor.Name)
                If CursorCP.Transactor.HasBasePoint Then sw.WriteLine("Has base point: " & CursorCP.Transactor.BasePoint.ToString)
                If CursorCP.Transactor.HasTrackingPoint Then sw.WriteLine("Has tracking point: " & CursorCP.Transactor.TrackingPoint.ToString)
                sw.WriteLine("BasePointMode: " & CursorCP.BasePointMode.ToString)
                sw.WriteLine("Snap flags: " & CursorCP.SnapConstraint.Flags.ToString)
            Else
                sw.WriteLine("Not engaged")
            End If
            sw.WriteLine("")

            sw.WriteLine("Transaction log:")
            sw.WriteLine("Current transactor: " & CurrentTransactor.Name)
            ' Popping empties the transaction log, so after a dump the log no longer holds these
            ' entries.
            Do While transactionLog.Count > 0
                sw.WriteLine(transactionLog.Pop)
            Loop
            sw.WriteLine("")

            sw.WriteLine("Current layout: " & CurrentLayout.Name)
            sw.WriteLine("Open entities:")
            For Each ent As eEntity In CurrentEntityList
                If ent.IsOpen Then sw.WriteLine(ent.EntityClass.Name & ", Handle = " & ent.Handle.ToString)
            Next
            sw.WriteLine("")

            Console.WriteLog(sw)
        Catch ex1 As Exception
            sw.WriteLine("An error occurred while trying to write the CadPanel data:")
            sw.Write(MainClassLibrary.IO1.GetExceptionMessage(ex1))
        End Try

        sw.WriteLine("")

    End Sub

#End Region

#Region " Opening, closing and commands "

    ''' <summary>
    ''' Closes this CadPanel and raises the Closed event.
    ''' </summary>
    Public Sub Close()

        ' All parts are checked before any state changes, so a Close that throws leaves the panel
        ' open.
        If Not lIsOpen Then Throw New Exception("CadPanel not open.")
        If lBlockDictionary Is Nothing Then Throw New Exception("Null block dictionary.")
        If lLayerDictionary Is Nothing Then Throw New Exception("Null layer dictionary.")
        If lCurrentEntityList Is Nothing Then Throw New Exception("Null entity list.")

        ' Console input is enabled again, the panel is marked closed and regenerated, and only
        ' then is Closed raised.
        lConsole.IgnoreInput = False
        lIsOpen = False
        Regen()

        RaiseEvent Closed(Me, New EventArgs)

    End Sub

    Public Sub FlushAllTransactions()

        ' A handler that calls back into this method returns at once instead of raising the event
        ' again.
        If lIsFlushingAllTransactors Then Exit Sub
        lIsFlushingAllTransactors = True
        RaiseEvent FlushAllTransactors(Me, New EventArgs)
        lIsFlushingAllTransactors = False

    End Sub

    ''' <summary>
    ''' Returns a text listing the function keys and all registered commands with their aliases and tips.
    ''' </summary>
    Public Shared Function GetCommandsList(ByVal cp As CadPanel) As String

        Dim str As String
        Dim i As Integer
        Dim sb As New StringBuilder

        sb.Append("Help: F1" & ControlChars.Lf)
        sb.Append("Edit Annotation: F2" & ControlChars.Lf)
        sb.Append("Toggle snapping: F3" & ControlChars.Lf)
        sb.Append("Alternate colors: F4" & ControlChars.Lf)
        sb.Append("Round tracking distance: F7" & ControlChars.Lf)
        sb.Append("Toggle angle constraint: F8" & ControlChars.Lf)
        sb.Append("Change snap and angle constraint settings: Shift+RightClick while a command is active." & ControlChars.Lf)
        sb.Append(ControlChars.Lf)

        Dim cmd As ItCommand
        Dim cmds As New List(Of ItCommand)
        Dim lastIndex As Integer

        For Each cmd In cp.lCommandRegistry.Values
            If Not cmds.Contains(cmd) Then cmds.Add(cmd, False)     'the registry holds each command under several names
        Next
        ' Each distinct command appears once, sorted by name.
        cmds.Sort(tTransactor.ComparerByName)

        For Each cmd In cmds
            str = cmd.Name
            ' The first entry of Commands is left out and the rest are listed as aliases. For
            ' example, Commands = {"LINE", "L", "LN"} gives "Name (L, LN)".
            lastIndex = cmd.Commands.Length - 1
            If lastIndex > 0 Then
                str &= " ("
                For i = 1 To lastIndex
                    str &= cmd.Commands(i)
                    If i < lastIndex Then str &= ", "
                Next
                str &= ")"
            End If
            ' Padding with dots to 40 characters lines the tips up; longer entries are not cut, so
            ' their tips start further right.
            sb.Append(str.PadRight(40, "."c) & cmd.TipText & ControlChars.Lf)
        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Returns the dictionary that holds referenced objects of the given type.
    ''' </summary>
    Public Overridable Function GetReferenceDictionary(ByVal type As Type) As IReferenceDictionary

        ' The checks run in order, and the first base type that the given type derives from
        ' decides the result; a type matching none of them returns Nothing.
        If GetType(BlockDefinition).IsAssignableFrom(type) Then Return Me.BlockDictionary
        If GetType(EntityUIState).IsAssignableFrom(type) Then Return Me.EntityUIStateDictionary
        If GetType(Layer).IsAssignableFrom(type) Then Return Me.LayerDictionary
        If GetType(Layout).IsAssignableFrom(type) Then Return Me.LayoutDictionary
        If GetType(TextStyle).IsAssignableFrom(type) Then Return Me.TextStyleDictionary
        Return Nothing

    End Function

#End Region

#Region " Fields and properties "

#Region " Status and length and angle formats "

    ''' <summary>
    ''' Gets a format string that can be used in conjunction with a unit conversion method.
    ''' </summary>
    Public Function GetFormat(ByVal unitsDescriptor As Integer) As String
        ' Only descriptors 1 (tracking angle) and 3 (tracking length) have their own format
        ' string; every other value gets "auto".
        Select Case unitsDescriptor
            Case 1
                Return lAngleFormatTracking.Format      '"0.00"
            Case 3
                Return lLengthFormatTracking.Format       '"0.000-20"   'the last number is the maximum string length
            Case Else
                Return "auto"
        End Select
    End Function

    ''' <summary>
    ''' Returns the units that would be used by the format for a given unitsDescriptor
    ''' </summary>
    Public Overridable Function GetUnits(ByVal unitsID As Integer) As Units Implements IUnitsProvider.GetUnits
        ' IDs 2, 4, 6 and 8 give length units to the powers 1 to 4. IDs 3, 5, 7 and 9 give the
        ' tracking length format's units to the same powers, and 1 gives the tracking angle units.
        ' For example, ID 6 with length units of metres gives cubic metres.
        Select Case unitsID
            Case 2
                Return lLengthUnits
            Case 4
                Return Units.GetUnitsRaisedToPower(LengthUnits, 2)
            Case 6
                Return Units.GetUnitsRaisedToPower(LengthUnits, 3)
            Case 8
                Return Units.GetUnitsRaisedToPower(LengthUnits, 4)
            Case 1
                Return lAngleFormatTracking.Units
            Case 3
                Return lLengthFormatTracking.Units
            Case 5
                Return Units.GetUnitsRaisedToPower(lLengthFormatTracking.Units, 2)
            Case 7
                Return Units.GetUnitsRaisedToPower(lLengthFormatTracking.Units, 3)
            Case 9
                Return Units.GetUnitsRaisedToPower(lLengthFormatTracking.Units, 4)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Converts a number from the units named by a string to the units of the given unitsID.
    ''' </summary>
    Public Function Convert(ByVal number As Double, ByVal fromUnitsString As String, ByVal unitsID As Integer) As Double
        ' The units string is resolved first, then the number is converted into whatever GetUnits
        ' returns for the ID.
        Return Units.Convert(number, Units.GetUnits(fromUnitsString), GetUnits(unitsID))
    End Function

    ''' <summary>
    ''' Converts a number from the given units to the units of the given unitsID.
    ''' </summary>
    Public Function Convert(ByVal number As Double, ByVal fromUnits As Units, ByVal unitsID As Integer) As Double
        Return Units.Convert(number, fromUnits, GetUnits(unitsID))
    End Function

    ''' <summary>
    ''' Closed is raised by Close after the panel is marked closed; FlushAllTransactors is raised by
    ''' FlushAllTransactions.
    ''' </summary>
    Public Event Closed As EventHandler Implements IRaisesStatusEvents.Closed
    Public Event FlushAllTransactors As EventHandler Implements IRaisesStatusEvents.FlushAllTransactors
#End Region


#End Region

End Class
