Imports System.Threading, System.Reflection, System.Windows.Forms
Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Drawing

Partial Public Class CadPanel
    Inherits Panel

    '    File structure enumerations.
    '    Update code corresponding to these numbers if the order ever changes.

    Private Shared Sub Read_1_0_0_4(cp As CadPanel, sr As Rdr, fileVersion As Version, ByRef header As String, ByRef errLog As String)
        ' Bits from the file's IOOptions line select which dictionaries and whether the settings
        ' section follow. Each If tests one bit with a bitwise And, so a cleared bit skips that
        ' section entirely, and the reader must test the same bits the writer used.
        Dim flags As IOOptionsEnum
        Dim s() As String
        Dim limitBox As BoxAligned
        Dim value As String

        '        read file options
        header = sr.ReadBlankLines
        ' The first non-blank line is expected as 'IOOptions = ...'. The part after '=' is parsed
        ' by Enum.Parse, which accepts a comma-separated list of names and combines their bits. A
        ' line without '=' makes s(1) throw IndexOutOfRangeException.
        s = header.Split("=")
        flags = CType([Enum].Parse(GetType(IOOptionsEnum), s(1).Trim), IOOptionsEnum)
        ' Open is paired with the cp.Close that runs once the end tag has been consumed.
        cp.Open()

        ' In this version, custom dictionaries come before the built-in ones. An override must
        ' consume exactly its own section so that the layer dictionary read starts at the right
        ' place.
        cp.ReadCustomDictionaries(sr, fileVersion, IOContextEnum.File, header, errLog)
        If flags And IOOptionsEnum.LayerDictionary Then
            cp.lLayerDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
        End If
        If flags And IOOptionsEnum.TextStyleDictionary Then
            cp.lTextStyleDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
        End If
        If flags And IOOptionsEnum.BlockDictionary Then
            cp.lBlockDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
        End If
        If flags And IOOptionsEnum.LayoutDictionary Then
            cp.lLayoutDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
        End If

        If flags And IOOptionsEnum.Settings Then
            ' Settings are 'name = value' lines up to the end tag. A few names need special
            ' handling below, and every other line is assigned by reflection.
            sr.ReadUntilTag("<<Begin CadPanel Settings")
            header = sr.ReadBlankLines
            While header <> ">>End CadPanel Settings"
                ' ViewLimit needs Box.Parse and SetViewLimit rather than a plain property
                ' assignment. The value is the text after the first '='.
                If header Like "ViewLimit = *" Then
                    value = header.Substring(header.IndexOf("=") + 1).Trim
                    limitBox = Box.Parse(value)
                    cp.SetViewLimit(limitBox, True)
                ElseIf header Like "CurrentLayer = *" Then
                    ' The assigned text is looked up in the layer dictionary already read above,
                    ' which is why this section follows the dictionaries.
                    cp.CurrentLayer = cp.lLayerDictionary(Reflection.ParseAssignmentString(header))
                ElseIf header Like "CurrentLayout = *" Then
                    cp.CurrentLayout = cp.lLayoutDictionary(Reflection.ParseAssignmentString(header))
                ElseIf header Like "CurrentTextStyle = *" Then
                    cp.CurrentTextStyle = cp.lTextStyleDictionary(Reflection.ParseAssignmentString(header))
                Else
                    ' The whole line goes to SetPropertyValue as an assignment. Each literal
                    ' 'vbLf' token becomes a real line feed, so 'Note = AvbLfB' sets a two-line
                    ' value.
                    Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
                End If
                header = sr.ReadBlankLines
            End While
        End If

        ' Anything after the settings is skipped up to the end tag, and header is left holding
        ' that tag for the caller.
        header = ">>End CadPanel Data"
        sr.ReadUntilTag(header)
        cp.Close()

    End Sub

    ''' <summary>
    ''' Works like Read_1_0_0_4, but this version has no usable option bits. The options line is
    ''' consumed, all sections are assumed present, and there is no custom-dictionary section or
    ''' CurrentLayout setting.
    ''' </summary>
    Private Shared Sub Read_1_0_0_2(cp As CadPanel, sr As Rdr, fileVersion As Version, ByRef header As String, ByRef errLog As String)
        Dim flags As IOOptionsEnum
        Dim s() As String
        Dim limitBox As BoxAligned
        Dim value As String

        '        read file options
        header = sr.ReadBlankLines
        s = header.Split("=")
        flags = IOOptionsEnum.All
        cp.Open()

        If flags And IOOptionsEnum.LayerDictionary Then
            cp.lLayerDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
        End If
        If flags And IOOptionsEnum.TextStyleDictionary Then
            cp.lTextStyleDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
        End If
        If flags And IOOptionsEnum.BlockDictionary Then
            cp.lBlockDictionary.Read(sr, fileVersion, IOContextEnum.File, header, errLog)
        End If

        If flags And IOOptionsEnum.Settings Then
            sr.ReadUntilTag("<<Begin CadPanel Settings")
            header = sr.ReadBlankLines
            While header <> ">>End CadPanel Settings"
                If header Like "ViewLimit = *" Then
                    value = header.Substring(header.IndexOf("=") + 1).Trim
                    limitBox = Box.Parse(value)
                    cp.SetViewLimit(limitBox, True)
                ElseIf header Like "CurrentLayer = *" Then
                    cp.CurrentLayer = cp.lLayerDictionary(Reflection.ParseAssignmentString(header))
                ElseIf header Like "CurrentTextStyle = *" Then
                    cp.CurrentTextStyle = cp.lTextStyleDictionary(Reflection.ParseAssignmentString(header))
                Else
                    Reflection.SetPropertyValue(cp, header.Replace("vbLf", vbLf))
                End If
                header = sr.ReadBlankLines
            End While
        End If

        ' After the settings, and with the LayoutDictionary bit set, the entity list is read into
        ' the panel's current entity list. This Read takes the version before the reader, unlike
        ' the dictionary Read calls.
        If flags And IOOptionsEnum.LayoutDictionary Then
            cp.lCurrentEntityList.Read(fileVersion, sr, IOContextEnum.File, header, errLog)
        End If
        header = ">>End CadPanel Data"
        sr.ReadUntilTag(header)
        cp.Close()

    End Sub

    Private Shared Sub Read_1_0_0_1(cp As CadPanel, sr As Rdr, fileVersion As Version, ByRef header As String, ByRef errLog As String)

        Dim ms As New IO.MemoryStream
        Dim sw As New IO.StreamWriter(ms)
        Dim fileName As String

        ' Lines are taken with ReadLine, so blank lines are copied through as they are.
        header = sr.ReadLine
        While header <> ">>End CadPanel Data"
            ' An Image block is consumed as a fixed run of lines: two copied lines, the
            ' outline-only flag, the file name, two more copied lines and the
            ' outline-not-selectable flag. The two flags are not copied; they are folded into one
            ' Visibility line.
            If header = "<<Begin Entity: Image" Then
                Dim entityHeader As String = ""
                entityHeader += sr.ReadLine & vbLf
                entityHeader += sr.ReadLine & vbLf
                Dim outlineOnly As Boolean = Boolean.Parse(Reflection.ParseAssignmentString(sr.ReadLine))
                fileName = sr.ReadLine
                entityHeader += fileName & vbLf
                ' The entity kind comes from the extension, ignoring case. 'plan.emf' gives 'EMF'
                ' and becomes a Metafile, while 'photo.png' gives 'PNG' and becomes a Bitmap. The
                ' begin tag is prepended so it comes before the lines already gathered.
                Dim extension As String = IO.Path.GetExtension(fileName).ToUpper.TrimStart(".")
                If extension = "WMF" OrElse extension = "EMF" Then
                    entityHeader = "<<Begin Entity: Metafile" & vbLf & entityHeader
                Else
                    entityHeader = "<<Begin Entity: Bitmap" & vbLf & entityHeader
                End If
                entityHeader += sr.ReadLine & vbLf
                entityHeader += sr.ReadLine & vbLf
                Dim outlineNotSelectable As Boolean = Boolean.Parse(Reflection.ParseAssignmentString(sr.ReadLine))
                ' Visibility mapping: outline-only True gives OutlineOnly whatever the other flag
                ' says. Both flags False gives ImageAndOutline. Outline-only False with
                ' not-selectable True gives ImageOnly.
                If outlineOnly Then
                    entityHeader += "Visibility = " & eImage.VisibilityEnum.OutlineOnly.ToString & vbLf
                ElseIf Not outlineOnly AndAlso Not outlineNotSelectable Then
                    entityHeader += "Visibility = " & eImage.VisibilityEnum.ImageAndOutline.ToString & vbLf
                Else
                    entityHeader += "Visibility = " & eImage.VisibilityEnum.ImageOnly.ToString & vbLf
                End If
                sw.Write(entityHeader)
                sw.WriteLine(sr.ReadLine)
                sw.WriteLine(sr.ReadLine)
                sw.WriteLine("FillCount = 0")
                sw.WriteLine("HoleCount = 0")
            Else
                sw.WriteLine(header)
            End If
            header = sr.ReadLine
        End While
        ' The end tag is written too, so the rebuilt stream ends where the reader expects. Flush
        ' and Position = 0 are needed first; otherwise buffered text would be missing or reading
        ' would start at the end of the stream.
        sw.WriteLine(header)
        sw.Flush()
        ms.Position = 0
        Dim newFileVersion As New Version(1, 0, 0, 2)
        Read(cp, New Rdr(ms), newFileVersion, header, errLog)

    End Sub

    Private Shared Sub Read_1_0_0_0(cp As CadPanel, sr As Rdr, fileVersion As Version, ByRef header As String, ByRef errLog As String)

        Dim ms As New IO.MemoryStream
        Dim sw As New IO.StreamWriter(ms)
        Dim s() As String
        Dim flags As IOOptionsEnum

        ' Each comma-separated name is parsed on its own, and unknown names are dropped by the
        ' empty Catch. A value of 'LayerDictionary, Foo' yields 'LayerDictionary,'; Settings is
        ' always appended, giving 'IOOptions = LayerDictionary,Settings'.
        s = Reflection.ParseAssignmentString(header).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        header = ""
        For Each value As String In s
            Try
                flags = CType([Enum].Parse(GetType(IOOptionsEnum), value.Trim), IOOptionsEnum)
                header += flags.ToString & ","
            Catch ex As Exception
            End Try
        Next
        header += "Settings"
        sw.WriteLine("IOOptions = " & header)

        header = sr.ReadBlankLines
        ' AnnotationScale and LineStyleScale are taken from the loose header lines and regrouped
        ' into a new settings section. Defaults of 50 and 1 apply when a line is absent, and an
        ' unparsable value becomes 0 because TryParse sets its output to 0 on failure.
        Dim annoScale As Double = 50
        Dim styleScale As Double = 1
        ' All other lines up to the print area are copied through unchanged.
        While header <> "<<Begin Print Area"
            If header Like "AnnotationScale = *" Then
                Double.TryParse(Reflection.ParseAssignmentString(header), annoScale)
            ElseIf header Like "LineStyleScale = *" Then
                Double.TryParse(Reflection.ParseAssignmentString(header), styleScale)
            Else
                sw.WriteLine(header)
            End If
            header = sr.ReadLine
        End While

        sw.WriteLine("<<Begin CadPanel Settings")
        sw.WriteLine("AnnotationScale = " & annoScale.ToString)
        sw.WriteLine("LineStyleScale = " & styleScale.ToString)
        sw.WriteLine(">>End CadPanel Settings")

        ' The print area block is discarded. The remaining lines up to the end tag are copied, and
        ' the result is re-read as version 1.0.0.1.
        sr.ReadUntilTag(">>End Print Area")
        header = sr.ReadBlankLines
        While header <> ">>End CadPanel Data"
            sw.WriteLine(header)
            header = sr.ReadLine
        End While
        sw.WriteLine(header)
        sw.Flush()
        ms.Position = 0
        Dim newFileVersion As New Version(1, 0, 0, 1)
        Read(cp, New Rdr(ms), newFileVersion, header, errLog)

    End Sub

    ''' <summary>
    ''' Empty hook called by Read_1_0_0_4 before the layer dictionary, and by the clipboard reader
    ''' only for the non-exchange format. An override must read exactly the section its writer
    ''' produced.
    ''' </summary>
    Protected Overridable Sub ReadCustomDictionaries(sr As Rdr, fileVersion As Version, ioContext As IOContextEnum,
                                                     ByRef header As String, ByRef errorLog As String)

    End Sub
    ''' <summary>
    ''' Empty hook that derived panels override to read trailing data of their own.
    ''' </summary>
    Protected Overridable Sub ReadCustomLast(sr As Rdr, fileVersion As Version, ByRef header As String, ByRef errLog As String)

    End Sub

    ''' <summary>
    ''' Reads one line of pipe-separated values and assigns them in order, so values(i) belongs to
    ''' propertyNames(i), and the writer must use the same name list. A name with no matching
    ''' property is skipped without shifting the pairing. A line with fewer values than names throws
    ''' when values(i) is indexed.
    ''' </summary>
    Public Shared Sub ReadPropertyValues(rdr As Rdr, cp As CadPanel, ioContext As IOContextEnum, obj As Object, propertyNames As String())
        Dim s As String = rdr.ReadBlankLines
        Dim value As String
        Dim values() As String = s.Split("|")
        Dim pinfo As PropertyInfo
        Dim indexes As Object() = Nothing
        Dim uoBase As Object = Nothing
        Dim refDict As IReferenceDictionary
        For i As Integer = 0 To propertyNames.Length - 1
            value = propertyNames(i)
            ' Besides the PropertyInfo, GetPropertyInfo returns through uoBase and indexes the
            ' target object and index arguments used by the non-reference assignment below.
            pinfo = Reflection.GetPropertyInfo(obj, value, uoBase, indexes)
            If pinfo IsNot Nothing Then
                ' Reference-typed properties hold identifiers, not values, and 'Nothing' clears
                ' them. With a reference dictionary for the type, a file value is an integer index
                ' ('3' gives refDict(3)) and any other context gives a key. Without one, the text
                ' is evaluated with GetPropertyValue against cp.
                If GetType(IReference).IsAssignableFrom(pinfo.PropertyType) Then
                    If values(i) = "Nothing" Then
                        Reflection.SetPropertyValue(obj, value, Nothing)
                    Else
                        refDict = cp.GetReferenceDictionary(pinfo.PropertyType)
                        If refDict Is Nothing Then
                            Reflection.SetPropertyValue(obj, value, Reflection.GetPropertyValue(cp, values(i)))
                        Else
                            If ioContext And IOContextEnum.File Then
                                Reflection.SetPropertyValue(obj, value, refDict(Integer.Parse(values(i))))
                            Else
                                Reflection.SetPropertyValue(obj, value, refDict.ItemByKey(values(i)))
                            End If
                        End If
                    End If
                Else
                    If pinfo.PropertyType Is GetType(String) Then
                        ' String values go through ReplaceQualifiers with the same '|' separator
                        ' that WritePropertyValues passes to GetFormattedValue.
                        values(i) = Reflection.ReplaceQualifiers(values(i), "|")
                    End If
                    Reflection.SetPropertyValue(uoBase, pinfo, values(i), indexes)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The properties whose setters raise GlobalSettingChanged; they are kept in the global
    ''' settings file rather than in the document.
    ''' </summary>
    Protected Overridable Sub RequestGlobalPropertyNames(ByRef propertyNames As List(Of String))
        propertyNames.AddRange({"AnnotationSpacing", "ArrowMoveFactor", "ClipBitmap", "ClipMetafile", "DisplayColors", "DownAndDragMode", "EMFType",
                                "ExportImageBackColor", "ExportImageResolution", "ExportImageUsingAlternateColors", "PasteImageScale",
                                "PasteOverwriteBlockDefinitions", "PasteOverwriteLayerDefinitions", "PrintBackColor", "PrintUsingAlternateColors",
                                "RenderTextPlainUI", "ShowOrigin", "ThinLines"})
    End Sub

    ''' <summary>
    ''' These overridable methods append to the list they are given, so an override that skips the
    ''' base call drops the base names.
    ''' </summary>
    Protected Overridable Sub RequestPostDictPropertyNames(ByRef propertyNames As List(Of String))
        propertyNames.Add("ViewAngle")                                  '    whether to use current angle for reference
    End Sub

    Protected Overridable Sub RequestPreDictPropertyNames(ByRef propertyNames As List(Of String))
        propertyNames.Add("AngleFormatDimensionDefault.UnitsType")      '    Used in conjunction with current units to display an angle value in the conventional way.
        propertyNames.Add("AngleFormatDimensionDefault.Precision")      '    how many decimal places are displayed in an angle value
        propertyNames.Add("AngleFormatDimensionDefault.ShowUnits")       '    whether to show the angle units text when an angle is displayed
        propertyNames.Add("AngleFormatTracking.UnitsType")              '    Used in conjunction with current units to display an angle value in the conventional way.
        propertyNames.Add("AngleFormatTracking.Precision")              '    how many decimal places are displayed in an angle value
        propertyNames.Add("DisplayAlternateColors")                     '    when false, cp.Layer.Color will be used. When true, cp.Layer.DisplayColor will be used.
        propertyNames.Add("LengthUnits")                                '    whether to use inches, feet, meters, centimeters, millimeters, etc.
        propertyNames.Add("LengthFormatDimensionDefault.UnitsType")     '    Used in conjunction with current units to display a length value in the conventional way.
        propertyNames.Add("LengthFormatDimensionDefault.FormatType")    '    whether to use a common form such as feet or inches or a decimal form such as millimeters or meters.
        propertyNames.Add("LengthFormatDimensionDefault.Precision")     '    how many decimal places are displayed in a length value
        propertyNames.Add("LengthFormatDimensionDefault.ShowUnits")     '    whether to show the length units text when a length is displayed
        propertyNames.Add("LengthFormatTracking.UnitsType")             '    Used in conjunction with current units to display a length value in the conventional way.
        propertyNames.Add("LengthFormatTracking.FormatType")            '    whether to use a common form such as feet or inches or a decimal form such as millimeters or meters.
        propertyNames.Add("LengthFormatTracking.Precision")             '    how many decimal places are displayed in a length value
        propertyNames.Add("MaskTransparency")                           '    Used to transparently mask various UI displays. Stored here in memory but only pertinent while the program is running.
        propertyNames.Add("RoundingDistance")                           '    Used to snap UI points to nearby whole values.
        propertyNames.Add("DefaultLayout.AnnotationScale")              '    the ratio of view panel to world distance of default layout
    End Sub

    ''' <summary>
    ''' Writes the panel as one CadPanel Data block. The order is: transactions flushed, then the
    ''' header with the current version and options, the entity class header, pre-dictionary
    ''' settings, the dictionaries, post-dictionary settings, layer color overrides, the
    ''' WriteCustomLast hook, and finally the end tag. Each filter is handed to its own dictionary's
    ''' Write, and entityFilter goes to the layout dictionary.
    ''' </summary>
    Public Shared Sub Write(cp As CadPanel, tw As IO.TextWriter, options As IOOptionsEnum, entityUIStateFilter As FilterReference,
                            layerFilter As FilterReference, textStyleFilter As FilterReference, blockFilter As FilterReference, layoutFilter As FilterReference, entityFilter As EntityFilter)
        Dim ioContext As IOContextEnum = IOContextEnum.File
        '        write object header, version number and iooptions flags
        cp.FlushAllTransactions()
        tw.WriteLine("<<Begin CadPanel Data")
        tw.WriteLine("Version: " & lCurrentFileVersion.ToString)
        ' The options line is the one the version readers split on '=' and parse back with
        ' Enum.Parse.
        tw.WriteLine("IOOptions = " & options.ToString)
        tw.WriteLine()

        eEntity.cEntity.WriteEntityClassHeader(cp.entityClassRegistryBycType.Values, tw)
        tw.WriteLine()

        If options And IOOptionsEnum.Settings Then
            tw.WriteLine("")
            ' Section tags are the numeric PersistObjectEnum values, written as '<<n' and '>>n'.
            tw.WriteLine("<<" & CInt(PersistObjectEnum.CadPanelPreDictSettings).ToString)
            For Each propertyName As String In cp.docSettingsPreDictLst
                Reflection.WritePropertyValue(tw, cp, propertyName)
            Next
            cp.WriteCustomDocumentPreDictSettings(tw, ioContext)
            tw.WriteLine(">>" & CInt(PersistObjectEnum.CadPanelPreDictSettings).ToString)
            tw.WriteLine("")
        End If

        '        write dictionaries
        cp.WriteCustomDictionaries(tw, ioContext)
        ' Each dictionary is written only when its bit is set, so a reader must test the same bits
        ' in the same order.
        If options And IOOptionsEnum.EnityUIStateDictionary Then cp.lEntityUIStateDictionary.Write(tw, ioContext, entityUIStateFilter)
        If options And IOOptionsEnum.LayerDictionary Then cp.lLayerDictionary.Write(tw, ioContext, layerFilter)
        If options And IOOptionsEnum.TextStyleDictionary Then cp.lTextStyleDictionary.Write(tw, ioContext, textStyleFilter)
        If options And IOOptionsEnum.BlockDictionary Then cp.lBlockDictionary.Write(tw, ioContext, blockFilter)
        If options And IOOptionsEnum.LayoutDictionary Then cp.lLayoutDictionary.Write(tw, ioContext, layoutFilter, entityFilter)

        If options And IOOptionsEnum.Settings Then
            tw.WriteLine("")
            tw.WriteLine("<<" & CInt(PersistObjectEnum.CadPanelPostDictSettings).ToString)
            ' The current layout, layer and text style are written as IOIndex numbers after their
            ' dictionaries, so a reader can resolve them against entries it has already loaded.
            tw.WriteLine("CurrentLayout = " & cp.lCurrentLayout.IOIndex.ToString)
            tw.WriteLine("CurrentLayer = " & cp.lCurrentLayer.IOIndex.ToString)
            tw.WriteLine("CurrentTextStyle = " & cp.lCurrentTextStyle.IOIndex.ToString)
            cp.WriteCustomDocumentPostDictSettings(tw, ioContext)
            For Each propertyName As String In cp.docSettingsPostDictLst
                Reflection.WritePropertyValue(tw, cp, propertyName)
            Next
            tw.WriteLine(">>" & CInt(PersistObjectEnum.CadPanelPostDictSettings).ToString)
            tw.WriteLine("")

            '          write Layer Color overrides
            tw.WriteLine("<<" & CInt(PersistObjectEnum.CadPanelLayerColorOverrides).ToString)
            ' Only overrides with non-empty text are written, and each value is written as a whole
            ' line.
            For Each kvp As KeyValuePair(Of ILayerColorOverride, String) In cp.layerOverrides
                If kvp.Value <> "" Then tw.WriteLine(kvp.Value)
            Next
            tw.WriteLine(">>" & CInt(PersistObjectEnum.CadPanelLayerColorOverrides).ToString)

            tw.WriteLine("")
            cp.WriteCustomLast(tw, ioContext)
            tw.WriteLine("")
        End If

        tw.WriteLine(">>End CadPanel Data")
        tw.WriteLine()
    End Sub

    ''' <summary>
    ''' Loads block definitions from a stream. The entity class header is read first, then the
    ''' dictionary in Clipboard context with a fixed Version rather than one taken from the stream.
    ''' Afterwards entityClassHeader_Props is set to Nothing.
    ''' </summary>
    Public Shared Sub ReadBlockDefinitions(cp As CadPanel, strm As IO.Stream, dict As BlockDictionary)

        Dim sr As New Rdr(strm)
        eEntity.cEntity.ReadEntityClassHeader(cp, sr)
        dict.Read(sr, New Version(1, 0, 0, 24), IOContextEnum.Clipboard, "", "")
        cp.entityClassHeader_Props = Nothing

    End Sub
    ''' <summary>
    ''' Writes a version line, the entity class header and the whole block dictionary, with no
    ''' filter and in Clipboard context, to a new file at path.
    ''' </summary>
    Public Shared Sub WriteBlockDictionary(cp As CadPanel, path As String)
        Dim sw As New IO.StreamWriter(path)
        sw.WriteLine("Version: " & CadPanel.CurrentFileVersion.ToString)
        eEntity.cEntity.WriteEntityClassHeader(cp.entityClassRegistryBycType.Values, sw)
        cp.BlockDictionary.Write(sw, IOContextEnum.Clipboard, Nothing)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Empty hook called by Write before the built-in dictionaries; an override writes its own
    ''' dictionary sections there.
    ''' </summary>
    Protected Overridable Sub WriteCustomDictionaries(sw As IO.TextWriter, ioContext As IOContextEnum)

    End Sub
    ''' <summary>
    ''' Empty hook called by Write inside the post-dictionary section, right after the current
    ''' layout, layer and text style lines.
    ''' </summary>
    Protected Overridable Sub WriteCustomDocumentPostDictSettings(sw As IO.TextWriter, ioContext As IOContextEnum)

    End Sub
    ''' <summary>
    ''' Empty hook called by Write after the layer color overrides and before the end tag.
    ''' </summary>
    Protected Overridable Sub WriteCustomLast(sw As IO.TextWriter, ioContext As IOContextEnum)

    End Sub
    ''' <summary>
    ''' Empty hook called by Write inside the pre-dictionary settings section, after the listed
    ''' properties.
    ''' </summary>
    Protected Overridable Sub WriteCustomDocumentPreDictSettings(sw As IO.TextWriter, ioContext As IOContextEnum)

    End Sub

    ''' <summary>
    ''' Writer counterpart of ReadPropertyValues: one line of the pNames values, joined by '|' in
    ''' the same order. A missing or empty name list writes nothing, not even a blank line, and a
    ''' name that does not resolve throws.
    ''' </summary>
    Public Shared Sub WritePropertyValues(sw As IO.TextWriter, cp As CadPanel, ioContext As IOContextEnum, obj As Object, pNames As String())
        '        write data to the file (default fmt="G17")
        '        write property values to the buffer
        Dim fld As String
        Dim propInfo As PropertyInfo = Nothing
        Dim value As Object
        Dim formattedValue As String
        Dim refDict As IReferenceDictionary
        Dim reference As IReference
        Dim k, m As Integer
        If pNames Is Nothing OrElse pNames.Length = 0 Then
            Return
        End If
        m = pNames.Length

        If m <> 0 Then
            Dim s As New System.Text.StringBuilder
            For Each fld In pNames
                value = Reflection.GetPropertyValue(obj, fld, propInfo, Nothing, Nothing)
                If propInfo Is Nothing Then
                    Throw New Exception("Property '" & fld & "' not found for object of type '" & obj.GetType.Name & "'.")
                End If
                ' References are written as identifiers: IOIndex in File context, Name in any
                ' other context. When the panel has no dictionary for the type, the owner's name
                ' is prefixed, giving for example 'Layers(3)' in a file or 'Layers(Main)'
                ' elsewhere; ReadPropertyValues evaluates that text against cp.
                If GetType(IReference).IsAssignableFrom(propInfo.PropertyType) Then
                    If value Is Nothing Then
                        s.Append("Nothing")
                    Else
                        refDict = cp.GetReferenceDictionary(propInfo.PropertyType)
                        reference = value
                        If ioContext And IOContextEnum.File Then
                            If refDict Is Nothing Then
                                s.Append(reference.Owner.Name & "(" & reference.IOIndex.ToString & ")")
                            Else
                                s.Append(reference.IOIndex.ToString)
                            End If
                        Else
                            If refDict Is Nothing Then
                                s.Append(reference.Owner.Name & "(" & reference.Name & ")")
                            Else
                                s.Append(reference.Name)
                            End If
                        End If
                    End If
                Else
                    ' Other values are formatted by GetFormattedValue, with '|' passed as the
                    ' separator character.
                    formattedValue = Reflection.GetFormattedValue(value, "", False, propInfo, True, "|"c)
                    s.Append(formattedValue)
                End If
                '    place the string in the buffer currently being used by the thread
                k += 1
                If k < m Then
                    s.Append("|"c)
                End If
            Next
            sw.WriteLine(s.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a selected entity whose concrete type is defined in the assembly that
    ''' called this function.
    ''' </summary>
    Private Shared Function FilterEntitySelectedAndBaseType(e As eEntity) As Boolean
        If Not e.IsSelected OrElse e.GetType.Assembly IsNot Assembly.GetCallingAssembly Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Pastes entities from the Windows clipboard. The private '&lt;assembly&gt;.CadPanel' format
    ''' also carries custom dictionaries, while the exchange format does not. Dictionaries are read
    ''' before the entities, text and leaders are rescaled by the stored ratio, and the
    ''' ReadingFromClipboard event may cancel or trim the result. Every False return sets errLog.
    ''' </summary>
    Friend Shared Function ReadCadPanelDataFromClipboard(cp As CadPanel, asExchange As Boolean, ByRef entitiesRead As List(Of eEntity),
                                                         ByRef basePoint As Vector2d, ByRef errLog As String) As Boolean
        Dim baseVersion As Version
        Dim pasteBasePoint As Vector2d
        '           from the windows clipboard
        Dim data() As Byte = Nothing
        Dim clipboardName As String
        Dim scaleRatio As Double

        ' entitiesRead may arrive already holding entities. New ones are appended, and the Count
        ' checks below include any that were already there.
        If entitiesRead Is Nothing Then entitiesRead = New List(Of eEntity)

        If asExchange Then
            clipboardName = cbExchangeName
        Else
            clipboardName = Reflection.GetAssemblyName & ".CadPanel"
        End If

        If Not IO1.ClipboardWinAPI.GetClipboardData(cp.Handle, clipboardName, data) Then
            errLog = "Could not read from clipboard because there were no valid objects in the clipboard."
            Return False
        Else
            Dim entity As eEntity
            Dim args As ClipboardReadEventArgs
            Dim ms As New IO.MemoryStream(data)
            Dim fv As String = ""
            Dim ss() As String
            Dim sr As New Rdr(ms)
            sr.ReadUntilTag("<<Begin TormeVex Clipboard")
            ' fv receives the matching 'Version: x' line. Without a 'Version' prefix the data is
            ' treated as 1.0.0.0. Anything older than the current file version is rejected, while
            ' equal or newer versions go on.
            sr.ReadUntilWildCardTag("Version:*", fv)
            ss = fv.Split(":"c)
            If ss(0) = "Version" Then
                baseVersion = New Version(ss(1).Trim)
            Else
                baseVersion = New Version(1, 0, 0, 0)
            End If
            If baseVersion < lCurrentFileVersion Then
                errLog = "Data in clipboard not current version."
                Return False
            End If
            eEntity.cEntity.ReadEntityClassHeader(cp, sr)
            ' The paste base point and the scale ratio each sit on their own assignment line, in
            ' that order. A basePoint supplied by the caller is not replaced; it is passed with
            ' the parsed point to Vector2d.Assign.
            pasteBasePoint = Vector2d.Parse(Reflection.ParseAssignmentString(sr.ReadBlankLines))
            If basePoint Is Nothing Then
                basePoint = pasteBasePoint
            Else
                Vector2d.Assign(pasteBasePoint, basePoint)
            End If
            scaleRatio = Double.Parse(Reflection.ParseAssignmentString(sr.ReadBlankLines))

            ' The layer, text style and block dictionaries are read in Clipboard context before
            ' the entity list, with fv passed as the header argument.
            cp.LayerDictionary.Read(sr, baseVersion, IOContextEnum.Clipboard, fv, errLog)
            cp.TextStyleDictionary.Read(sr, baseVersion, IOContextEnum.Clipboard, fv, errLog)
            cp.BlockDictionary.Read(sr, baseVersion, IOContextEnum.Clipboard, fv, errLog)

            If Not asExchange Then cp.ReadCustomDictionaries(sr, baseVersion, IOContextEnum.Clipboard, fv, errLog)

            '      check for a legal section header and a legal (nonzero length) object name
            sr.ReadUntilWildCardTag("<<" & CInt(PersistObjectEnum.EntityList).ToString & ":*", fv)
            Dim annotationScale As Double = Double.Parse(sr.ReadBlankLines)

            ' The entity list section holds an annotation scale line, then the entity count. That
            ' many entity reads follow, and any read that returns Nothing is left out of the list.
            Dim lnum As Integer = Integer.Parse(sr.ReadBlankLines)
            For i As Integer = 1 To lnum
                entity = eEntity.Read(sr, baseVersion, IOContextEnum.Clipboard, fv, cp.CurrentEntityList, errLog)
                If entity IsNot Nothing Then
                    ' Text and leader entities are rescaled from scaleRatio to the current entity
                    ' list's annotation scale, each between its own Open and Close.
                    If GetType(eText).IsAssignableFrom(entity.GetType) Then
                        entity.Open()
                        eText.ScaleForNewAnnoScale(entity, scaleRatio, cp.CurrentEntityList.AnnotationScale)
                        entity.Close("")
                    ElseIf GetType(eLeader).IsAssignableFrom(entity.GetType) Then
                        entity.Open()
                        eLeader.ScaleForNewAnnoScale(entity, scaleRatio, cp.CurrentEntityList.AnnotationScale)
                        entity.Close("")
                    End If

                    entitiesRead.Add(entity)
                End If
            Next

            ms.Close()
            ms.Dispose()

            If entitiesRead.Count = 0 Then
                errLog = "Could not read from clipboard because there was nothing in the clipboard."
                Return False
            End If

            ' Handlers get the list itself. They may cancel and supply the error text through
            ' Message, or remove entities; a list they empty is reported as having no valid
            ' objects.
            args = New ClipboardReadEventArgs(entitiesRead)
            cp.OnReadingFromClipboard(args)
            If args.Cancel Then
                errLog = args.Message
                Return False
            ElseIf entitiesRead.Count = 0 Then
                errLog = "Could not read from clipboard because there were no valid objects in the clipboard."
                Return False
            Else
                Return True
            End If
        End If
    End Function

End Class
