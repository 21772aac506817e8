' Holds an image entity whose picture comes either from a file on disk or from an encoded stream
' embedded with the drawing, together with the nested class that loads, scales and derives display
' variants of it. Loading runs through ProcessImageInternal, which reads the file or stream, caps
' the pixel count and stores the result. Bitonal and grayscale variants are built lazily on first
' read and dropped by ClearImage or a new embedding. BitonalMap, ColorMap and the clipboard paste
' build a new bitmap, then either overwrite the file or go through SetEmbeddedImage, and finally
' call ProcessImage again unless only the outline is shown. Most setters require the entity to be
' open, and bitonal images listen to their layer so that colour edits are re-rendered when the
' layer closes.
Option Strict On

Imports MainClassLibrary
Imports MainClassLibrary.IO1

Public Class eBitmap
    Inherits eImage

#Region " Properties "

    ''' <summary>
    ''' When true, the entity is subscribed to its layer's Changed and Closed events; the Bitonal
    ''' and Layer setters keep that subscription in step with this flag.
    ''' </summary>
    Private lBitonal As Boolean     'self explanatory
    ''' <summary>
    ''' Encoded bytes of an embedded image. SetEmbeddedImage creates it and loads lImage from it,
    ''' ProcessImageInternal and WriteEmbeddedImage decode from it, and ClearImage disposes it. GDI+
    ''' needs the source stream of an image loaded with Image.FromStream to stay open for that
    ''' image's lifetime, so the stream is kept as a field.
    ''' </summary>
    Private embeddedStream As IO.MemoryStream

    Public Property Bitonal As Boolean
        Get
            Return lBitonal
        End Get
        Set(value As Boolean)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If

            ' The early exit on an unchanged value stops the same handlers being added twice,
            ' which would run each handler twice per event. It also stops handlers being removed
            ' when they were never added.
            If value = lBitonal Then Exit Property
            lBitonal = value

            If value Then
                'hook up to layer color changes
                AddHandler lLayer.Closed, AddressOf Layer_Closed
                AddHandler lLayer.Changed, AddressOf Layer_Changed
            Else
                'unhook from layer color changes
                RemoveHandler lLayer.Closed, AddressOf Layer_Closed
                RemoveHandler lLayer.Changed, AddressOf Layer_Changed
            End If
        End Set
    End Property

    Private lEmbeddedFormat As ImageInfo.ImageTypeEnum = ImageInfo.ImageTypeEnum.Jpeg
    Public Property EmbeddedFormat() As ImageInfo.ImageTypeEnum
        Get
            Return lEmbeddedFormat
        End Get
        Set(ByVal value As ImageInfo.ImageTypeEnum)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If

            ' Gif, Wmf and Unknown are rejected here, so a format set through this property can be
            ' passed to ImageInfo.Save by SetEmbeddedImage.
            If Not IsValidEmbedmentFormat(value) Then
                Throw New Exception("Invalid format.")
            End If

            lEmbeddedFormat = value
        End Set
    End Property

    Private lEmbeddedQuality As Integer = 100
    <NumericValidationAttributes(UseRangeEnum.Minimum Or UseRangeEnum.Maximum,
        0, 100)>
    Public Property EmbeddedQuality() As Integer
        Get
            Return lEmbeddedQuality
        End Get
        Set(ByVal value As Integer)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If

            ' The attribute only declares the range; the setter enforces it itself.
            If value < 0 OrElse value > 100 Then
                Throw New Exception("Value out of range: 0 <= value <= 100")
            End If

            lEmbeddedQuality = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base property with the bitmap-specific class, so callers reach
    ''' CreateBitonalImage, CreateGrayscaleImage and ProcessImage without a cast.
    ''' </summary>
    Public Shadows ReadOnly Property EntityClass() As cBitmap
        Get
            Return CType(MyBase.EntityClass, cBitmap)
        End Get
    End Property

    Private lImageBitonal As Image
    Public ReadOnly Property ImageBitonal() As Image
        Get
            ' Built on first read, and only once the file state is Resolved; before that the
            ' getter returns Nothing. The cBitmap call writes its result back into lImageBitonal,
            ' and that cache lasts until ClearImage or SetEmbeddedImage resets it.
            If lImageBitonal Is Nothing AndAlso FileState = FileStateEnum.Resolved Then
                EntityClass.CreateBitonalImage(Me, False)
            End If

            Return lImageBitonal
        End Get

    End Property
    Private lImageBitonalAlt As Image
    Public ReadOnly Property ImageBitonalAlt() As Image
        Get
            ' Same lazy pattern as ImageBitonal, but the foreground comes from the layer's
            ' ColorAlternate.
            If lImageBitonalAlt Is Nothing AndAlso FileState = FileStateEnum.Resolved Then
                EntityClass.CreateBitonalImage(Me, True)
            End If

            Return lImageBitonalAlt
        End Get

    End Property
    Private lImageGrayscale As Image
    Public ReadOnly Property ImageGrayscale() As Image
        Get
            If lImageGrayscale Is Nothing AndAlso FileState = FileStateEnum.Resolved Then
                EntityClass.CreateGrayscaleImage(Me)
            End If

            Return lImageGrayscale
        End Get

    End Property

    ''' <summary>
    ''' Expressed in millions of pixels. The default 10,000,000 reads as 10, and setting 25 stores
    ''' 25,000,000 through ImageSizeCap, so the open check and the reprocessing apply. Math.Round
    ''' rounds halves to even by default, so a cap of 2,500,000 reads as 2.
    ''' </summary>
    Public Property ImageSizeCapMpx() As Int64
        Get
            Return CLng(Math.Round(lImageSizeCap / 1000000, 0))
        End Get

        Set(value As Int64)
            ImageSizeCap = CLng(value * 1000000.0)
        End Set
    End Property

    ''' <summary>
    ''' Maximum pixel count (width times height) kept in memory; ProcessImageInternal scales larger
    ''' sources down to about this many pixels.
    ''' </summary>
    Private lImageSizeCap As Int64 = 10000000
    Public Property ImageSizeCap() As Int64
        Get
            Return lImageSizeCap
        End Get
        Set(ByVal value As Int64)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            ' An unchanged cap skips the costly reload below.
            If lImageSizeCap = value Then Exit Property

            lImageSizeCap = value
            ' Reloads the image under the new cap, except when only the outline is drawn.
            If Visibility <> VisibilityEnum.OutlineOnly Then EntityClass.ProcessImage(Me)
        End Set
    End Property

    ''' <summary>
    ''' Not guarded by IsOpen. For a bitonal image the handlers move from the old layer to the new
    ''' one around the assignment; otherwise the old layer would keep triggering reprocessing and
    ''' colour changes on the new layer would go unnoticed.
    ''' </summary>
    Public Overrides Property Layer() As Layer
        Get
            Return MyBase.Layer
        End Get
        Set(ByVal value As Layer)
            If lBitonal Then
                'unhook from original layer
                RemoveHandler lLayer.Changed, AddressOf Layer_Changed
                RemoveHandler lLayer.Closed, AddressOf Layer_Closed

                lLayer = value

                'hook up to new layer
                AddHandler lLayer.Changed, AddressOf Layer_Changed 'hook up to layer color changes
                AddHandler lLayer.Closed, AddressOf Layer_Closed

                ' The new layer can have a different colour, and bitonal rendering takes its
                ' colour from the layer, so the image is rebuilt.
                If FileState = FileStateEnum.Resolved AndAlso Visibility <> VisibilityEnum.OutlineOnly Then EntityClass.ProcessImage(Me)
            Else
                lLayer = value
            End If
        End Set
    End Property

    Private lOpacity As Double = 1
    <NumericValidationAttributes(UseRangeEnum.Minimum Or UseRangeEnum.Maximum,
           0.0#, 1.0#)>
    Public Property Opacity() As Double
        Get
            Return lOpacity
        End Get
        Set(ByVal Value As Double)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If

            If Value < 0 OrElse Value > 1 Then
                Throw New Exception("Value must be between zero and one.")
            End If
            lOpacity = Value
        End Set
    End Property

#End Region 'Properties 

    ''' <summary>
    ''' Reduces the current image to two colours through ImageInfo.GetBitonalMapped with tolerance
    ''' tol. An embedded image is re-encoded into its stream in EmbeddedFormat; a file image
    ''' overwrites ResolvedFilePath in the format implied by that path. Failures go into errorMsg
    ''' and are not thrown.
    ''' </summary>
    Public Shared Sub BitonalMap(ByVal img As eBitmap, ByVal tol As Integer,
                                 ByVal backColor As Color, ByVal foreColor As Color)
        'this maps to black and white
        If img.FileState <> FileStateEnum.Resolved Then Exit Sub

        Dim bmpOriginal As Bitmap
        Dim fs As IO.FileStream = Nothing
        ' Works on a clone, so lImage itself is never changed by the mapping; each path below
        ' disposes the clone.
        bmpOriginal = CType(img.lImage.Clone, Bitmap)
        Try
            Dim bmp As Bitmap = ImageInfo.GetBitonalMapped(bmpOriginal, tol, backColor, foreColor)

            If img.IsEmbedded Then
                Dim ex As Exception = Nothing
                If Not SetEmbeddedImage(img, bmp, img.EmbeddedFormat, ex) Then
                    img.errorMsg = "Could not load image: " & ex.Message
                End If
                bmpOriginal.Dispose()
            Else
                If fs IsNot Nothing Then fs.Close()
                bmpOriginal.Dispose()
                bmp.Save(img.ResolvedFilePath, ImageInfo.GetImageFormat(img.ResolvedFilePath))
            End If
            bmp.Dispose()

        Catch ex As Exception
            img.errorMsg = "Could not load image: " & ex.Message
            If fs IsNot Nothing Then fs.Close()
            bmpOriginal.Dispose()
        End Try

        ' Runs after both success and failure, reloading the displayed image from whatever source
        ' now exists.
        If img.Visibility <> VisibilityEnum.OutlineOnly Then img.EntityClass.ProcessImage(img)
    End Sub

    ''' <summary>
    ''' Frees the embedded stream and the three cached variants, setting the variants to Nothing so
    ''' the lazy getters rebuild them on the next read.
    ''' </summary>
    Protected Overrides Sub ClearImage()
        If lIsEmbedded Then embeddedStream.Dispose()
        MyBase.ClearImage()

        If lImageBitonal IsNot Nothing Then
            lImageBitonal.Dispose()
            lImageBitonal = Nothing
        End If

        If lImageBitonalAlt IsNot Nothing Then
            lImageBitonalAlt.Dispose()
            lImageBitonalAlt = Nothing
        End If

        If lImageGrayscale IsNot Nothing Then
            lImageGrayscale.Dispose()
            lImageGrayscale = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Replaces pixels within tol of findColor by replaceWithColor. asRGB chooses an RGB comparison
    ''' over an HSL one. It then stores and reloads the result in the same way as BitonalMap.
    ''' </summary>
    Public Shared Sub ColorMap(ByVal img As eBitmap, ByVal findColor As Color,
                               ByVal replaceWithColor As Color, ByVal tol As Byte,
                               ByVal asRGB As Boolean)
        If img.FileState <> FileStateEnum.Resolved Then Exit Sub
        ' A replacement colour with any transparency (alpha below 255) switches the embedded
        ' format to PNG so the alpha survives re-encoding; JPEG, the default, has no alpha
        ' channel. The field is written directly, bypassing the setter's open check.
        If replaceWithColor.A <> 255 AndAlso img.lEmbeddedFormat <> ImageInfo.ImageTypeEnum.Png Then
            img.lEmbeddedFormat = ImageInfo.ImageTypeEnum.Png
        End If

        Dim bmpOriginal As Bitmap
        Dim fs As IO.FileStream = Nothing
        bmpOriginal = CType(img.lImage.Clone, Bitmap)
        Try
            Dim bmp As Bitmap

            If asRGB Then
                bmp = ImageInfo.GetColorMappedRGB(bmpOriginal, findColor, replaceWithColor, CByte(tol))
            Else
                bmp = ImageInfo.GetColorMappedHSL(bmpOriginal, findColor, replaceWithColor, CByte(tol))
            End If

            If img.IsEmbedded Then
                Dim ex As Exception = Nothing
                If Not SetEmbeddedImage(img, bmp, img.EmbeddedFormat, ex) Then
                    img.errorMsg = "Could not load image: " & ex.Message
                End If
                bmpOriginal.Dispose()
            Else
                If fs IsNot Nothing Then fs.Close()
                bmpOriginal.Dispose()
                bmp.Save(img.ResolvedFilePath, ImageInfo.GetImageFormat(img.ResolvedFilePath))
            End If
            bmp.Dispose()

        Catch ex As Exception
            img.errorMsg = "Could not load image: " & ex.Message
            If fs IsNot Nothing Then fs.Close()
            bmpOriginal.Dispose()
        End Try

        If img.Visibility <> VisibilityEnum.OutlineOnly Then img.EntityClass.ProcessImage(img)
    End Sub

    ''' <summary>
    ''' Encodes bmp into a fresh memory stream at quality 100, marks the entity as embedded, and
    ''' reloads lImage from that stream so the display shows what the encoding produced. Returns
    ''' False with ex set when saving fails; in that case the path fields and lIsEmbedded are not
    ''' touched.
    ''' </summary>
    Friend Shared Function SetEmbeddedImage(ByVal eBmp As eBitmap, ByVal bmp As Bitmap, ByVal frmt As ImageInfo.ImageTypeEnum,
                                            Optional ByRef ex As Exception = Nothing) As Boolean
        Try
            ' Unknown means keep the current EmbeddedFormat; clipboard bitmaps pass Unknown.
            If frmt <> ImageInfo.ImageTypeEnum.Unknown Then eBmp.lEmbeddedFormat = frmt

            eBmp.embeddedStream = New IO.MemoryStream()
            If Not ImageInfo.Save(CType(bmp, Bitmap), eBmp.lEmbeddedFormat, eBmp.embeddedStream, 100) Then
                ex = New Exception("The image could not be saved in the embedded format.")
                Return False
            End If

            eBmp.embeddedStream.Flush()

        Catch ex2 As Exception
            ex = ex2
            Return False
        End Try

        ' These placeholder paths mark an image that lives only in embeddedStream.
        eBmp.lFileName = "<embedded>"
        eBmp.lFilePath = "<embedded>"
        eBmp.lFolder = "<embedded>"
        eBmp.lResolvedFilePath = "<embedded>"
        eBmp.lIsEmbedded = True

        eBmp.lImage = Drawing.Image.FromStream(eBmp.embeddedStream)
        ' Clearing the variants forces them to be derived from the new image on their next read.
        eBmp.lImageGrayscale = Nothing
        eBmp.lImageBitonal = Nothing
        eBmp.lImageBitonalAlt = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Gives dest the embedded image of source. If source's path still starts with
    ''' "&lt;embedFrom&gt;", the embedding has not happened yet. When it names "&lt;ent&gt;" plus a
    ''' layout and handle matching dest itself, dest is just marked embedded. Otherwise dest takes
    ''' over the pending path and PendingEmbed state. Any other prefix fails. A source that already
    ''' has a stream is decoded and re-encoded into dest in source's format.
    ''' </summary>
    Friend Shared Function SetEmbeddedImage(ByVal source As eBitmap, ByVal dest As eBitmap,
                                     Optional ByRef ex As Exception = Nothing) As Boolean
        Dim path As String
        Dim id As Long
        Dim lo As Layout
        Dim sr() As String
        Dim bmp As Bitmap

        If source.lFilePath.StartsWith("<embedFrom>") Then
            path = source.lFilePath.Substring("<embedFrom>".Length)

            If path.StartsWith("<ent>") Then
                ' For example "<embedFrom><ent>L1|42" splits into {"L1", "42"}: the layout is
                ' looked up under key "L1" and 42 is parsed as the handle.
                sr = source.lFilePath.Substring("<embedFrom><ent>".Length).Split("|"c)
                lo = source.CadPanel.LayoutDictionary(sr(0))
                id = Long.Parse(sr(1))
                ' Layouts are compared by reference, so the match must be the same Layout object
                ' as dest's.
                If lo Is dest.Layout AndAlso id = dest.Handle Then
                    dest.lFilePath = "<embedded>"
                    Return True
                End If
            Else
                ex = New Exception("Invalid embed path: " & source.lFilePath)
                Return False
            End If

            dest.lFilePath = source.lFilePath
            dest.FileState = FileStateEnum.PendingEmbed
            Return True

        Else
            ' A separate decoded bitmap gives dest its own stream. It can be disposed right after
            ' the call because SetEmbeddedImage reloads lImage from dest's new stream.
            bmp = CType(Drawing.Image.FromStream(source.embeddedStream), Bitmap)
            SetEmbeddedImage = SetEmbeddedImage(dest, bmp, source.lEmbeddedFormat, ex)
            bmp.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Clears the path and the embedded flag and sets the Error state, so the entity is no longer
    ''' treated as pending an embed; msg is shown inside errorMsg.
    ''' </summary>
    Friend Shared Sub SetEmbedError(ByVal img As eBitmap, ByVal msg As String)
        img.lFilePath = ""
        img.errorMsg = "Sorry, the image could not be embedded from the clipboard:" & vbLf & vbLf _
            & "Error message: " & vbLf & msg
        img.lIsEmbedded = False
        img.FileState = FileStateEnum.Error
    End Sub

    ''' <summary>
    ''' Creates an entity that is only pending its embed: the path after "&lt;embedFrom&gt;" is
    ''' resolved later by SetEmbeddedImage.
    ''' </summary>
    Public Shared Function GetNewFromClipboard(eLst As EntityList, path As String) As Object
        Return New eBitmap(eLst) With {.lIsEmbedded = True,
                                       .lFilePath = "<embedFrom>" & path,
                                       .FileState = FileStateEnum.PendingEmbed}
    End Function

    ''' <summary>
    ''' Takes an image from the clipboard, either as a bitmap or as a single copied file with an
    ''' image extension, and embeds it in eImg. If the entity list or entity was closed, it is
    ''' opened here and closed again on both success and failure. A failure message goes into
    ''' errMsg.
    ''' </summary>
    Friend Shared Function SetImageFromClipboard(ByVal eImg As eBitmap,
                                     Optional ByRef errMsg As String = "") As Boolean
        Dim cp As CadPanel
        Dim currentBmp As Bitmap = Nothing
        Dim currentFrmt As ImageInfo.ImageTypeEnum
        Dim iseListOpen As Boolean
        Dim wasOpen As Boolean
        Dim ex As Exception

        If My.Computer.Clipboard.ContainsImage Then
            Try
                currentBmp = CType(My.Computer.Clipboard.GetImage(), Bitmap)
                ' A pasted bitmap has no source file format; Unknown tells SetEmbeddedImage to
                ' keep the current EmbeddedFormat.
                currentFrmt = ImageInfo.ImageTypeEnum.Unknown
            Catch ex2 As Exception
                errMsg = "Sorry, the image could not be retrieved from the clipboard." & vbLf & vbLf _
                    & "Exception message: " & vbLf & ex2.Message
                Return False
            End Try

        ElseIf My.Computer.Clipboard.ContainsFileDropList Then
            Dim strCol As Collections.Specialized.StringCollection
            strCol = My.Computer.Clipboard.GetFileDropList

            ' Accepts exactly one file whose extension counts as an image; otherwise the messages
            ' below tell several files apart from no image.
            If strCol.Count = 1 AndAlso ImageInfo.HasImageExtension(strCol(0), True) Then
                Try
                    currentBmp = New Bitmap(strCol(0))
                    ' The type read from the file path is passed on to SetEmbeddedImage as the new
                    ' embedded format.
                    currentFrmt = ImageInfo.GetImageType(strCol(0))
                Catch ex2 As Exception
                    errMsg = "Sorry, the image could not be retrieved from the clipboard." & vbLf & vbLf _
                        & "Exception message: " & vbLf & ex2.Message
                    Return False
                End Try

            Else
                If strCol.Count > 1 Then
                    errMsg = "Multiple files found in the clipboard."
                Else
                    errMsg = "No image found in the clipboard."
                End If
                Return False
            End If
        Else
            errMsg = "No image found in the clipboard."
            Return False
        End If

        cp = eImg.CadPanel
        iseListOpen = eImg.EntityList.IsOpen
        ' The list is opened before the entity and closed after it, on both the failure and
        ' success paths.
        If Not iseListOpen Then eImg.EntityList.Open()

        wasOpen = eImg.IsOpen
        If Not wasOpen Then eImg.Open()

        ex = Nothing
        If Not eBitmap.SetEmbeddedImage(eImg, currentBmp, currentFrmt, ex) Then
            currentBmp.Dispose()
            errMsg = "Sorry, the image could not be embedded from the clipboard:" & vbLf & vbLf _
                & "Exception message: " & vbLf & ex.Message
            If Not wasOpen Then eImg.Close("")
            If Not iseListOpen Then eImg.EntityList.Close()
            Return False
        End If
        currentBmp.Dispose()

        SetImageFromClipboard = True
        ' When the entity was opened here, the result of Close (which can fill errMsg) becomes the
        ' return value.
        If Not wasOpen Then SetImageFromClipboard = eImg.Close(errMsg)
        If Not iseListOpen Then eImg.EntityList.Close()

        ' The image is reloaded only after the entity and list are closed again.
        If eImg.Visibility <> VisibilityEnum.OutlineOnly Then eImg.EntityClass.ProcessImage(eImg)
    End Function

    ''' <summary>
    ''' Decodes the stream and writes it to tw through ImageInfo.EmbedImage using EmbeddedFormat and
    ''' EmbeddedQuality. This is where the quality setting takes effect; the in-memory stream is
    ''' always written at 100. tw must really be a StreamWriter, or the CType throws
    ''' InvalidCastException.
    ''' </summary>
    Friend Shared Function WriteEmbeddedImage(ByVal eBmp As eBitmap, ByVal tw As IO.TextWriter,
                                              ByRef errMsg As String) As Boolean
        Dim bmp As Bitmap = CType(Drawing.Image.FromStream(eBmp.embeddedStream), Bitmap)
        WriteEmbeddedImage = ImageInfo.EmbedImage(bmp, CType(tw, IO.StreamWriter),
                                       eBmp.lEmbeddedFormat, eBmp.lEmbeddedQuality, errMsg)
        bmp.Dispose()
    End Function

    ''' <summary>
    ''' Only Gif, Unknown and Wmf are refused; every other image type counts as embeddable.
    ''' </summary>
    Public Shared Function IsValidEmbedmentFormat(ByVal frmt As ImageInfo.ImageTypeEnum) As Boolean
        If frmt = ImageInfo.ImageTypeEnum.Gif OrElse
          frmt = ImageInfo.ImageTypeEnum.Unknown OrElse
          frmt = ImageInfo.ImageTypeEnum.Wmf Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Set by Layer_Changed and consumed by Layer_Closed, so any number of colour edits made while
    ''' a layer is open cause one reprocess when it closes.
    ''' </summary>
    Private layerColorChanged As Boolean
    Private Sub Layer_Changed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
        ' The Like pattern matches any property name containing "Color", such as Color and
        ' ColorAlternate.
        If e.ChangedPropertyName Like "*Color*" Then layerColorChanged = True
    End Sub

    Private Sub Layer_Closed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
        If layerColorChanged AndAlso lBitonal AndAlso
            FileState = FileStateEnum.Resolved AndAlso Visibility <> VisibilityEnum.OutlineOnly Then _
               EntityClass.ProcessImage(Me)
        ' Reset on every close, whether or not a reprocess happened.
        layerColorChanged = False
    End Sub

    ''' <summary>
    ''' Each bitmap uses the single cBitmap object the panel holds for this type.
    ''' </summary>
    Public Sub New(eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(eBitmap.cBitmap)))
    End Sub

    ''' <summary>
    ''' Per-panel class object for bitmaps. It supplies draw priority, editor and persisted property
    ''' names, copies bitmap state between entities, builds the derived images and performs the
    ''' scaled load.
    ''' </summary>
    Public Class cBitmap
        Inherits cImage

        ''' <summary>
        ''' Names of the properties persisted for bitmaps, filled in by the constructor.
        ''' </summary>
        Private lIOPropertyNames As String()

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Bitmap
            End Get
        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                ' Each read returns a new editor instance.
                Return (New EntityEditorBitmap(CadPanel))
            End Get
        End Property

        Public Overrides ReadOnly Property eType As System.Type
            Get
                Return GetType(eBitmap)
            End Get
        End Property

        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        ''' <summary>
        ''' Copies base state, then the bitonal flag, embedded format and opacity. The cached
        ''' variants are cloned only when more than the outline is shown and the file state is not
        ''' one of the unloaded states listed below. Because they are cloned, each entity can
        ''' dispose its own copies.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            MyBase.Assign(source, dest)

            Dim imgSource As eBitmap = CType(source, eBitmap)
            Dim imgDest As eBitmap = CType(dest, eBitmap)
            imgDest.lBitonal = imgSource.lBitonal
            imgDest.lEmbeddedFormat = imgSource.lEmbeddedFormat
            imgDest.lOpacity = imgSource.lOpacity

            If imgDest.Visibility <> VisibilityEnum.OutlineOnly Then
                Select Case imgDest.FileState
                    Case FileStateEnum.Unknown, FileStateEnum.NoFilePath, FileStateEnum.FileNotFound,
                        FileStateEnum.IncompatibleFileFormat, FileStateEnum.Loading
                        Exit Sub
                End Select

                If imgSource.lImageBitonal IsNot Nothing Then imgDest.lImageBitonal = CType(imgSource.lImageBitonal.Clone, Image)
                If imgSource.lImageBitonalAlt IsNot Nothing Then imgDest.lImageBitonalAlt = CType(imgSource.lImageBitonalAlt.Clone, Image)
                If imgSource.lImageGrayscale IsNot Nothing Then imgDest.lImageGrayscale = CType(imgSource.lImageGrayscale.Clone, Image)
            End If
        End Sub

        ''' <summary>
        ''' Copies the same three bitmap fields as Assign, then the base state. No images or cached
        ''' variants are copied.
        ''' </summary>
        Public Overrides Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity)
            Dim imgSource As eBitmap = CType(source, eBitmap)
            Dim imgDest As eBitmap = CType(dest, eBitmap)
            imgDest.lBitonal = imgSource.lBitonal
            imgDest.lEmbeddedFormat = imgSource.lEmbeddedFormat
            imgDest.lOpacity = imgSource.lOpacity

            MyBase.AssignPartialHomogeneous(source, dest)
        End Sub

        ''' <summary>
        ''' Shares references rather than cloning, so both entities point at the same Image objects
        ''' and disposing them through either entity affects both.
        ''' </summary>
        Friend Shared Sub AssignTempImage(ByVal imgSrc As eBitmap, ByVal imgDest As eBitmap)
            imgDest.lImage = imgSrc.lImage
            imgDest.lImageBitonal = imgSrc.lImageBitonal
            imgDest.lImageBitonalAlt = imgSrc.lImageBitonalAlt
            imgDest.lImageGrayscale = imgSrc.lImageGrayscale
        End Sub

        ''' <summary>
        ''' Draws lImage at 1:1 through grayscale ImageAttributes that also carry the entity's
        ''' opacity. Nearest-neighbour interpolation copies pixels without blending, and the result
        ''' is stored for the ImageGrayscale getter.
        ''' </summary>
        Public Sub CreateGrayscaleImage(ByVal eBmp As eBitmap)
            Dim bmp As Bitmap = New Bitmap(eBmp.lImage.Width, eBmp.lImage.Height)
            Dim sz As Size = Size.Round(eBmp.lImage.Size)

            Using g As Graphics = Graphics.FromImage(bmp) 'the original bitmap
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor

                'draw the bitmap
                g.DrawImage(eBmp.lImage, New Rectangle(0, 0, sz.Width, sz.Height),
                            0, 0, sz.Width, sz.Height, GraphicsUnit.Pixel, GetGrayscaleAtts(eBmp))
            End Using

            eBmp.lImageGrayscale = bmp
        End Sub

        ''' <summary>
        ''' Maps lImage to the layer's Color (or ColorAlternate when alt is true) on a transparent
        ''' background with a fixed tolerance of 50, and stores the result in the field the matching
        ''' lazy getter checks.
        ''' </summary>
        Public Sub CreateBitonalImage(ByVal eBmp As eBitmap, ByVal alt As Boolean)
            Dim bmpTarget As Bitmap
            Dim lclr As Color

            If alt Then
                lclr = eBmp.Layer.ColorAlternate
            Else
                lclr = eBmp.Layer.Color
            End If

            ' The CType requires lImage to actually be a Bitmap.
            bmpTarget = ImageInfo.GetBitonalMapped(CType(eBmp.lImage, Bitmap), 50, Color.Transparent, lclr)
            If alt Then
                eBmp.lImageBitonalAlt = bmpTarget
            Else
                eBmp.lImageBitonal = bmpTarget
            End If
        End Sub

        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eBitmap(eLst)
        End Function

        ''' <summary>
        ''' Builds grayscale attributes with the entity's opacity converted to Single, for use by
        ''' CreateGrayscaleImage.
        ''' </summary>
        Private Function GetGrayscaleAtts(ByVal img As eBitmap) As Imaging.ImageAttributes
            GetGrayscaleAtts = New Imaging.ImageAttributes
            ImageInfo.SetImageAttributesGrayscale(GetGrayscaleAtts, CSng(img.Opacity))
        End Function

        ''' <summary>
        ''' Recolours bmp in place, pixel by pixel: a pixel whose R, G, B average is below 200
        ''' becomes the layer colour, and any other becomes Color.Empty. For example (100, 150, 200)
        ''' averages 150 and takes the layer colour, while (210, 220, 230) averages 220 and is
        ''' cleared.
        ''' </summary>
        Private Shared Sub MapBitonal(ByVal img As eBitmap, ByVal alternateColor As Boolean, ByVal bmp As Bitmap)
            Dim i, j As Integer
            Dim ttl As Single
            Dim newColor As Color
            Dim clr As Color

            If alternateColor Then
                newColor = img.Layer.ColorAlternate
            Else
                newColor = img.Layer.Color
            End If

            For i = 0 To bmp.Width - 1
                For j = 0 To bmp.Height - 1
                    clr = bmp.GetPixel(i, j)
                    ' Converting to Single makes the sum floating-point, so 255 + 255 + 255 cannot
                    ' overflow Byte arithmetic.
                    ttl = (CSng(clr.R) + CSng(clr.G) + clr.B) / 3
                    If ttl < 200 Then bmp.SetPixel(i, j, newColor) Else bmp.SetPixel(i, j, Color.Empty)
                Next
            Next
        End Sub

        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Bitmap")
            ' Includes EmbeddedFormat, EmbeddedQuality and ImageSizeCap, so the bitmap-specific
            ' settings are listed alongside the shared image properties.
            lIOPropertyNames = New String() {"Visibility", "Bitonal", "Point0", "Point1", "ScaleY_X", "Opacity",
                                             "DisplayInGrayscale", "IsMirrored", "FilePath", "SoftenEdges",
                                             "EmbeddedFormat", "EmbeddedQuality", "ImageSizeCap"}
        End Sub

        Public Overrides Function PrintInContext(ByVal e As eEntity, ByVal args As DrawArgs) As Boolean
            ' This bitmap class is printed only when the Bitmap flag is set in the graphics
            ' context.
            Return ((args.GraphicsContext And GraphicsContextEnum.Bitmap) > 0)
        End Function

        ''' <summary>
        ''' Loads the source from the embedded stream or from the file, scales it down when its
        ''' pixel count exceeds the cap, sets ImageBounds to the result and assigns it to Image.
        ''' Returns False with errorMsg set when reading or scaling fails. Returns False without a
        ''' message when processing is cancelled.
        ''' </summary>
        Protected Friend Overrides Function ProcessImageInternal(ByVal eImg As eImage) As Boolean
            Dim eBmp As eBitmap = CType(eImg, eBitmap)
            Dim imgOriginal As Bitmap
            Dim fs As IO.FileStream = Nothing

            If eBmp.IsEmbedded Then
                Try
                    imgOriginal = CType(Drawing.Image.FromStream(eBmp.embeddedStream), Bitmap)
                Catch ex As Exception
                    eBmp.errorMsg = "Could not read embedded image: " & ex.Message
                    Return False
                End Try
            Else
                ' The stream is opened outside the Try, so an error opening the file reaches the
                ' caller rather than errorMsg.
                fs = New IO.FileStream(eImg.ResolvedFilePath, IO.FileMode.Open, IO.FileAccess.Read)

                Dim frmt As ImageInfo.ImageTypeEnum
                Try
                    imgOriginal = CType(Drawing.Image.FromStream(fs), Bitmap)
                    frmt = ImageInfo.GetImageType(eImg.ResolvedFilePath)
                    ' A file's own type becomes the embedded format when it can be embedded. For
                    ' example, a PNG file sets Png, while a GIF leaves the previous format in
                    ' place.
                    If IsValidEmbedmentFormat(frmt) Then eBmp.lEmbeddedFormat = frmt

                Catch ex As Exception
                    eBmp.errorMsg = "Could not image file: " & ex.Message
                    fs.Close()
                    Return False
                End Try
            End If

            Try
                If eImg.processorArgs.IsCanceled Then Exit Try

                Dim sourceSize As Size = imgOriginal.Size
                Dim multiplier As Single = 1
                ' Multiplying as Long keeps very large images from overflowing Integer; 50,000 by
                ' 50,000 is 2.5 billion, above the Int32 maximum.
                Dim factor As Long = CLng(imgOriginal.Width) * CLng(imgOriginal.Height)
                If factor > eBmp.lImageSizeCap Then
                    ' The ratio compares pixel counts, not edge lengths, so each side is divided
                    ' by its square root. For example, 4000 x 3000 is 12,000,000 pixels; with the
                    ' default cap of 10,000,000 the multiplier is about 1.095 and the target is
                    ' 3651 x 2739.
                    multiplier = CSng(Math.Sqrt(factor / eBmp.lImageSizeCap))
                End If

                ' With no cap exceeded the multiplier stays 1 and the size is unchanged; CInt
                ' rounds each divided edge to the nearest whole pixel.
                Dim targetSize As Size = New Size(CInt(sourceSize.Width / multiplier), CInt(sourceSize.Height / multiplier))

                eBmp.ImageBounds = New RectangleF(0, 0, CSng(targetSize.Width), CSng(targetSize.Height))

                Dim bmp As Bitmap = Nothing
                ' This constructor sets the target size; the DrawImage below then repaints it from
                ' the source with an explicit interpolation mode.
                bmp = New Bitmap(imgOriginal, targetSize)

                Using g As Graphics = Graphics.FromImage(bmp) 'the original bitmap
                    ' Bicubic smooths a downscale, while nearest neighbour at 1:1 copies pixels
                    ' unchanged.
                    If multiplier <> 1 Then g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic _
                        Else g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor

                    'draw the bitmap
                    g.DrawImage(imgOriginal, New Rectangle(0, 0, targetSize.Width, targetSize.Height),
                                    0, 0, sourceSize.Width, sourceSize.Height, GraphicsUnit.Pixel)
                End Using

                eBmp.Image = bmp
                If fs IsNot Nothing Then fs.Close()
                imgOriginal.Dispose()
                Return True
            Catch ex As Exception
                eBmp.errorMsg = "Could not load image: " & ex.Message
            End Try

            ' Reached after a cancellation or a caught exception; the file stream and the decoded
            ' source are released before returning False.
            If fs IsNot Nothing Then fs.Close()
            imgOriginal.Dispose()
            Return False
        End Function

    End Class

End Class
