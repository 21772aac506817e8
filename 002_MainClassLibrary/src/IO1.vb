Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' Text file reading (Rdr and its tag functions), embedded and user-editable resources, image,
''' file, clipboard and date helpers shared by all parts.
''' </summary>
Public Module IO1

#Region "Delegates, enums and event args"

    Public Delegate Sub GenericDelegate()
    Public Delegate Sub GenericDelegate1(ByVal arg As Object)
    Public Delegate Sub GenericDelegate2(ByVal arg0 As Object, ByVal arg1 As Object)
    Public Delegate Sub GenericDelegate6(ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object,
                                         ByVal arg3 As Object, ByVal arg4 As Object, ByVal arg5 As Object)
    Public Delegate Sub RelativePathRequestEventHandler(ByVal sender As Object, ByVal e As RelativePathRequestEventArgs)

    ''' <summary>
    ''' Numbers written in file tags, e.g. "&lt;&lt;90:name".
    ''' </summary>
    Public Enum TAG
        EntityClassHeader = 90
    End Enum

    ''' <summary>
    ''' Asks the host to turn a path starting with "." into a full path.
    ''' </summary>
    Public Class RelativePathRequestEventArgs : Inherits EventArgs
        Public Sub New(ByVal relativePath As String)
            Me.RelativePath = relativePath
        End Sub
        Public ReadOnly Property RelativePath As String
        Public Property IsResolved As Boolean
        Public Property ResolvedPath As String
    End Class

#End Region

#Region "Rdr and tag reading"

    ''' <summary>
    ''' A StreamReader for the tagged text files: "&lt;&lt;Begin X" ... "&gt;&gt;End X" blocks of
    ''' "Name = value" lines.
    ''' </summary>
    Public Class Rdr : Inherits StreamReader

        Public Sub New(ByVal path As String)
            MyBase.New(path)
        End Sub

        Public Sub New(ByVal path As String, ByVal encoding As System.Text.Encoding)
            MyBase.New(path, encoding)
        End Sub

        Public Sub New(ByVal stream As Stream)
            MyBase.New(stream)
        End Sub

        ''' <summary>
        ''' Position in the underlying stream; setting it discards the buffered text.
        ''' </summary>
        Public Property Position As Long
            Get
                Return BaseStream.Position
            End Get
            Set(ByVal value As Long)
                BaseStream.Position = value
                DiscardBufferedData()
            End Set
        End Property

        Public ReadOnly Property Length As Long
            Get
                Return BaseStream.Length
            End Get
        End Property

        Public Function ReadBlankLines() As String
            Return IO1.ReadBlankLines(Me)
        End Function

        Public Function ReadUntilTag(ByVal tag As String) As Boolean
            Return IO1.ReadUntilTag(Me, tag)
        End Function

        Public Function ReadUntil(ByVal tag As String) As Boolean
            Return IO1.ReadUntilTag(Me, tag)
        End Function

        Public Function ReadUntilWildCardTag(ByVal pattern As String, ByRef line As String) As Boolean
            Return IO1.ReadUntilWildCardTag(Me, pattern, line)
        End Function

    End Class

    ''' <summary>
    ''' Returns the next line that is not blank, or Nothing at the end of the stream.
    ''' </summary>
    Public Function ReadBlankLines(ByVal sr As TextReader) As String
        Dim line As String
        Do
            line = sr.ReadLine
        Loop While line IsNot Nothing AndAlso line.Trim = ""
        Return line
    End Function

    ''' <summary>
    ''' Reads past the first line that equals tag (trimmed); False when the stream ends first.
    ''' </summary>
    Public Function ReadUntilTag(ByVal sr As TextReader, ByVal tag As String) As Boolean
        Dim line As String = sr.ReadLine
        Do Until line Is Nothing
            If line.Trim = tag Then Return True
            line = sr.ReadLine
        Loop
        Return False
    End Function

    Public Function ReadUntil(ByVal sr As TextReader, ByVal tag As String) As Boolean
        Return ReadUntilTag(sr, tag)
    End Function

    ''' <summary>
    ''' Reads past the first line that matches pattern (VB Like, trimmed) and returns it in line.
    ''' </summary>
    Public Function ReadUntilWildCardTag(ByVal sr As TextReader, ByVal pattern As String, ByRef line As String) As Boolean
        Dim s As String = sr.ReadLine
        Do Until s Is Nothing
            If s.Trim Like pattern Then
                line = s.Trim
                Return True
            End If
            s = sr.ReadLine
        Loop
        Return False
    End Function

#End Region

#Region "Resources"

    ''' <summary>
    ''' Finds the resource in whichever loaded assembly embeds it (the calling one first); its
    ''' manifest name is name or ends with "." &amp; name. Nothing when none does.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Function GetEmbeddedResource(ByVal name As String) As Stream
        Dim assemblies = New System.Reflection.Assembly() {System.Reflection.Assembly.GetCallingAssembly}.Concat(AppDomain.CurrentDomain.GetAssemblies)
        For Each asm As System.Reflection.Assembly In assemblies
            If asm.IsDynamic Then Continue For
            For Each resName As String In asm.GetManifestResourceNames
                If resName = name OrElse resName.EndsWith("." & name, StringComparison.Ordinal) Then Return asm.GetManifestResourceStream(resName)
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The user-editable copy of a resource, in the user's application data folder.
    ''' </summary>
    Private Function GetUserResourcePath(ByVal name As String) As String
        Dim dir As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "Resources")
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, name)
    End Function

    ''' <summary>
    ''' Opens the user copy: for reading only when it exists, for writing it is created anew.
    ''' </summary>
    Public Function TryGetUserResource(ByVal name As String, ByVal access As FileAccess, ByRef stream As Stream) As Boolean
        Try
            Dim p As String = GetUserResourcePath(name)
            If access = FileAccess.Read Then
                If Not File.Exists(p) Then Return False
                stream = New FileStream(p, FileMode.Open, access)
            Else
                stream = New FileStream(p, FileMode.Create, access)
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function GetUserOrEmbeddedResource(ByVal name As String) As Stream
        Dim s As Stream = Nothing
        If TryGetUserResource(name, FileAccess.Read, s) Then Return s
        Return GetEmbeddedResource(name)
    End Function

    ''' <summary>
    ''' Overwrites the user copy with the embedded resource.
    ''' </summary>
    Public Function TryCopyToUserResource(ByVal name As String) As Boolean
        Dim src As Stream = GetEmbeddedResource(name), trg As Stream = Nothing
        If src Is Nothing OrElse Not TryGetUserResource(name, FileAccess.Write, trg) Then Return False
        Try
            src.CopyTo(trg)
            Return True
        Catch
            Return False
        Finally
            src.Close()
            trg.Close()
        End Try
    End Function

#End Region

#Region "Messages"

    ''' <summary>
    ''' Type, message and stack trace of ex and of each inner exception.
    ''' </summary>
    Public Function GetExceptionMessage(ByVal ex As Exception) As String
        Dim s As String = ""
        Do Until ex Is Nothing
            s &= ex.GetType.FullName & ": " & ex.Message & vbLf & ex.StackTrace & vbLf & vbLf
            ex = ex.InnerException
        Loop
        Return s
    End Function

    ''' <summary>
    ''' Appends a note to the dump file in the temp folder; never throws.
    ''' </summary>
    Public Sub TryWriteDumpMsg(ByVal title As String, ByVal msg As String)
        Try
            File.AppendAllText(Path.Combine(Path.GetTempPath, Application.ProductName & " Dump.txt"),
                               Date.Now.ToString("s") & " " & title & vbLf & msg & vbLf & vbLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new mail in the desktop's mail program; body is already URL-encoded.
    ''' </summary>
    Public Function SendEmail(ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByRef errMsg As String) As Boolean
        Try
            Process.Start("mailto:" & toAddress & "?subject=" & Uri.EscapeDataString(subject) & "&body=" & body)
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    Public Sub PlaySystemSound(ByVal icon As MessageBoxIcon)
        Select Case icon
            Case MessageBoxIcon.Error
                My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Hand)
            Case MessageBoxIcon.Exclamation
                My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
            Case MessageBoxIcon.Information
                My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)
            Case MessageBoxIcon.Question
                My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Question)
        End Select
    End Sub

#End Region

#Region "Paths and dates"

    Public Function PathIsDirectory(ByVal path As String) As Boolean
        Return Directory.Exists(path)
    End Function

    ''' <summary>
    ''' The path with prefix and suffix added around the file name, before the extension.
    ''' </summary>
    Public Function RenameFile(ByVal path As String, ByVal prefix As String, ByVal suffix As String) As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(path), prefix & IO.Path.GetFileNameWithoutExtension(path) & suffix & IO.Path.GetExtension(path))
    End Function

    Private Function PathIsValid(ByVal path As String, ByVal mustExist As Boolean, ByVal exists As Boolean, ByRef msg As String) As Boolean
        If path Is Nothing OrElse path.Trim = "" Then
            msg = "The path is empty."
        ElseIf path.IndexOfAny(IO.Path.GetInvalidPathChars) >= 0 Then
            msg = "The path contains invalid characters."
        ElseIf mustExist AndAlso Not exists Then
            msg = "'" & path & "' does not exist."
        Else
            Return True
        End If
        Return False
    End Function

    Public Class FileInfo
        Public Enum AccessibilityEnum
            Read = FileAccess.Read
            ReadWrite = FileAccess.ReadWrite
        End Enum

        ''' <summary>
        ''' True when the file can be opened with the access asked for and no sharing.
        ''' </summary>
        Public Shared Function CheckAcessibility(ByVal path As String, ByVal access As AccessibilityEnum) As Boolean
            Try
                Using New FileStream(path, FileMode.Open, CType(access, FileAccess), FileShare.None)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Shared Function PathIsValid(ByVal path As String, ByVal mustExist As Boolean, ByRef msg As String) As Boolean
            Return IO1.PathIsValid(path, mustExist, File.Exists(path), msg)
        End Function

        Public Shared Function GetSize(ByVal path As String) As Long
            Return New System.IO.FileInfo(path).Length
        End Function
    End Class

    Public Class DirectoryInfo
        Public Shared Function PathIsValid(ByVal path As String, ByVal mustExist As Boolean, ByRef msg As String) As Boolean
            Return IO1.PathIsValid(path, mustExist, Directory.Exists(path), msg)
        End Function

        ''' <summary>
        ''' Total size of the files in the folder and its subfolders.
        ''' </summary>
        Public Shared Function GetSize(ByVal path As String) As Long
            Return New System.IO.DirectoryInfo(path).EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length)
        End Function
    End Class

    ''' <summary>
    ''' The standard format that shows all of d: date only, with time, or with seconds.
    ''' </summary>
    Public Function GetDateFormat(ByVal d As Date) As String
        If d.TimeOfDay = TimeSpan.Zero Then Return "d"
        If d.Second = 0 AndAlso d.Millisecond = 0 Then Return "g"
        Return "G"
    End Function

    ''' <summary>
    ''' The largest interval of which d1 - d0 is a whole number; the number is returned in increment.
    ''' </summary>
    Public Function GetDateInterval(ByVal d0 As Date, ByVal d1 As Date, ByRef increment As Double) As DateIntervalEnum
        Dim months As Integer = (d1.Year - d0.Year) * 12 + d1.Month - d0.Month
        If months <> 0 AndAlso d0.AddMonths(months) = d1 Then
            If months Mod 12 = 0 Then increment = months \ 12 : Return DateIntervalEnum.Years
            increment = months : Return DateIntervalEnum.Months
        End If
        Dim ts As TimeSpan = d1 - d0
        If ts.Ticks Mod TimeSpan.TicksPerDay = 0 Then increment = ts.TotalDays : Return DateIntervalEnum.Days
        If ts.Ticks Mod TimeSpan.TicksPerHour = 0 Then increment = ts.TotalHours : Return DateIntervalEnum.Hours
        If ts.Ticks Mod TimeSpan.TicksPerMinute = 0 Then increment = ts.TotalMinutes : Return DateIntervalEnum.Minutes
        If ts.Ticks Mod TimeSpan.TicksPerSecond = 0 Then increment = ts.TotalSeconds : Return DateIntervalEnum.Seconds
        increment = ts.TotalMilliseconds : Return DateIntervalEnum.Milliseconds
    End Function

    Public Function AddDateInterval(ByVal d As Date, ByVal increment As Double, ByVal interval As DateIntervalEnum) As Date
        Select Case interval
            Case DateIntervalEnum.Years : Return d.AddYears(CInt(increment))
            Case DateIntervalEnum.Months : Return d.AddMonths(CInt(increment))
            Case DateIntervalEnum.Days : Return d.AddDays(increment)
            Case DateIntervalEnum.Hours : Return d.AddHours(increment)
            Case DateIntervalEnum.Minutes : Return d.AddMinutes(increment)
            Case DateIntervalEnum.Seconds : Return d.AddSeconds(increment)
            Case DateIntervalEnum.Milliseconds : Return d.AddMilliseconds(increment)
        End Select
        Return d
    End Function

#End Region

#Region "TableResource"

    ''' <summary>
    ''' A table read from an embedded text resource: a header line of column names, a line of units
    ''' (blank for unitless columns), then one line per row; fields are separated by tabs.
    ''' </summary>
    Public Class TableResource

        Private lHeader As String(), lUnits As Units(), lRows As New System.Collections.Generic.List(Of String())

        Public Sub New(ByVal resourceName As String)
            Using sr As New Rdr(GetEmbeddedResource(resourceName))
                lHeader = sr.ReadLine.Split(CChar(vbTab))
                Dim u As String() = sr.ReadLine.Split(CChar(vbTab))
                ReDim lUnits(lHeader.Length - 1)
                For i As Integer = 0 To Math.Min(u.Length, lHeader.Length) - 1
                    If u(i).Trim <> "" Then lUnits(i) = MainClassLibrary.Units.GetUnits(u(i).Trim)
                Next
                Dim line As String = sr.ReadBlankLines
                Do Until line Is Nothing
                    lRows.Add(line.Split(CChar(vbTab)))
                    line = sr.ReadBlankLines
                Loop
            End Using
        End Sub

        Public ReadOnly Property HeaderCount As Integer
            Get
                Return lHeader.Length
            End Get
        End Property

        ''' <summary>
        ''' Units of column col, Nothing for a unitless column.
        ''' </summary>
        Public ReadOnly Property Units(ByVal col As Integer) As Units
            Get
                Return lUnits(col)
            End Get
        End Property

        Public Function EnumerateHeader() As IEnumerable(Of String)
            Return lHeader
        End Function

        Public Function EnumerateRows() As IEnumerable(Of String())
            Return lRows
        End Function

        Public Function EnumerateColumn(ByVal columnName As String) As IEnumerable(Of String)
            Dim c As Integer = Array.IndexOf(lHeader, columnName)
            Return lRows.Select(Function(r) r(c))
        End Function

        ''' <summary>
        ''' Finds the first row whose value in column columnName equals value.
        ''' </summary>
        Public Function GetRow(ByVal columnName As String, ByVal value As String, ByRef row As Row, ByRef errorMsg As String) As Boolean
            Dim c As Integer = Array.IndexOf(lHeader, columnName)
            If c < 0 Then
                errorMsg = "Column '" & columnName & "' not found."
                Return False
            End If
            For Each r As String() In lRows
                If r(c) = value Then
                    row = New Row(Me, r)
                    Return True
                End If
            Next
            errorMsg = "No row with " & columnName & " = '" & value & "'."
            Return False
        End Function

        Public Class Row
            Private lTable As TableResource, lValues As String()

            Friend Sub New(ByVal table As TableResource, ByVal values As String())
                lTable = table : lValues = values
            End Sub

            Public ReadOnly Property Value(ByVal columnName As String) As String
                Get
                    Return lValues(Array.IndexOf(lTable.lHeader, columnName))
                End Get
            End Property
        End Class

    End Class

#End Region

#Region "ImageInfo"

    ''' <summary>
    ''' Image file types, formats and pixel mapping.
    ''' </summary>
    Public Class ImageInfo

        Public Enum ImageTypeEnum
            Unknown
            Bmp
            Gif
            Jpeg
            Png
            Tiff
            Wmf
            ''' <summary>An image held in memory without a file format; saved as Png.</summary>
            GDIplus
        End Enum

        Private Const embeddedImageBegin As String = "<<Begin Embedded Image", embeddedImageEnd As String = ">>End Embedded Image"

        Public Shared Function GetImageType(ByVal path As String) As ImageTypeEnum
            Select Case IO.Path.GetExtension(path).ToLower
                Case ".bmp" : Return ImageTypeEnum.Bmp
                Case ".gif" : Return ImageTypeEnum.Gif
                Case ".jpg", ".jpeg" : Return ImageTypeEnum.Jpeg
                Case ".png" : Return ImageTypeEnum.Png
                Case ".tif", ".tiff" : Return ImageTypeEnum.Tiff
                Case ".wmf", ".emf" : Return ImageTypeEnum.Wmf
            End Select
            Return ImageTypeEnum.Unknown
        End Function

        Public Shared Function GetImageFormat(ByVal imageType As ImageTypeEnum) As ImageFormat
            Select Case imageType
                Case ImageTypeEnum.Bmp : Return ImageFormat.Bmp
                Case ImageTypeEnum.Gif : Return ImageFormat.Gif
                Case ImageTypeEnum.Jpeg : Return ImageFormat.Jpeg
                Case ImageTypeEnum.Tiff : Return ImageFormat.Tiff
                Case ImageTypeEnum.Wmf : Return ImageFormat.Wmf
            End Select
            Return ImageFormat.Png
        End Function

        Public Shared Function GetImageFormat(ByVal path As String) As ImageFormat
            Return GetImageFormat(GetImageType(path))
        End Function

        Public Shared Function HasMetafileExtension(ByVal path As String) As Boolean
            Return GetImageType(path) = ImageTypeEnum.Wmf
        End Function

        ''' <summary>
        ''' True for a raster image extension; with checkExists the file must also exist.
        ''' </summary>
        Public Shared Function HasImageExtension(ByVal path As String, ByVal checkExists As Boolean) As Boolean
            Dim t As ImageTypeEnum
            Try
                t = GetImageType(path)
            Catch
                Return False
            End Try
            If t = ImageTypeEnum.Unknown OrElse t = ImageTypeEnum.Wmf Then Return False
            Return Not checkExists OrElse File.Exists(path)
        End Function

        ''' <summary>
        ''' Saves bmp in the given type; quality (0-100) applies to Jpeg. Errors are thrown.
        ''' </summary>
        Public Shared Function Save(ByVal bmp As Bitmap, ByVal imageType As ImageTypeEnum, ByVal stream As Stream, ByVal quality As Long) As Boolean
            Dim frmt As ImageFormat = GetImageFormat(imageType)
            Dim codec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders.FirstOrDefault(Function(c) c.FormatID = frmt.Guid)
            If imageType = ImageTypeEnum.Jpeg AndAlso codec IsNot Nothing Then
                Dim ps As New EncoderParameters(1)
                ps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, quality)
                bmp.Save(stream, codec, ps)
            Else
                bmp.Save(stream, frmt)
            End If
            Return True
        End Function

        Public Shared Function Save(ByVal bmp As Bitmap, ByVal path As String, ByVal quality As Long, ByRef errorMsg As String) As Boolean
            Try
                Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
                    Return Save(bmp, GetImageType(path), fs, quality)
                End Using
            Catch ex As Exception
                errorMsg = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes bmp as base64 text between the embedded image tags; ExtractImage reads it back.
        ''' </summary>
        Public Shared Function EmbedImage(ByVal bmp As Bitmap, ByVal sw As StreamWriter, ByVal imageType As ImageTypeEnum, ByVal quality As Long, ByRef errorMsg As String) As Boolean
            Try
                Using ms As New MemoryStream
                    Save(bmp, imageType, ms, quality)
                    sw.WriteLine(embeddedImageBegin)
                    sw.WriteLine(Convert.ToBase64String(ms.ToArray, Base64FormattingOptions.InsertLineBreaks))
                    sw.WriteLine(embeddedImageEnd)
                End Using
                Return True
            Catch ex As Exception
                errorMsg = ex.Message
                Return False
            End Try
        End Function

        Public Shared Function ExtractImage(ByVal sr As TextReader, ByRef bmp As Bitmap) As Boolean
            If Not ReadUntilTag(sr, embeddedImageBegin) Then Return False
            Dim sb As New System.Text.StringBuilder, line As String = sr.ReadLine
            Do Until line Is Nothing OrElse line.Trim = embeddedImageEnd
                sb.Append(line.Trim)
                line = sr.ReadLine
            Loop
            Try
                Using ms As New MemoryStream(Convert.FromBase64String(sb.ToString)), img As Image = Image.FromStream(ms)
                    bmp = New Bitmap(img)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Shared Function GetSystemIcon(ByVal icon As MessageBoxIcon) As Icon
            Select Case icon
                Case MessageBoxIcon.Error : Return SystemIcons.Error
                Case MessageBoxIcon.Exclamation : Return SystemIcons.Warning
                Case MessageBoxIcon.Information : Return SystemIcons.Information
                Case MessageBoxIcon.Question : Return SystemIcons.Question
            End Select
            Return SystemIcons.Application
        End Function

        ''' <summary>
        ''' The Win32 call frees an icon handle; icons made by the managed runtime here free their
        ''' own handles, so nothing is left to release.
        ''' </summary>
        Public Shared Sub DestroyIcon(ByVal handle As IntPtr)
        End Sub

        Public Shared Sub SetImageAttributesOpacity(ByVal atts As ImageAttributes, ByVal opacity As Single)
            atts.SetColorMatrix(New ColorMatrix With {.Matrix33 = opacity})
        End Sub

        Public Shared Sub SetImageAttributesGrayscale(ByVal atts As ImageAttributes, ByVal opacity As Single)
            atts.SetColorMatrix(New ColorMatrix(New Single()() {
                New Single() {0.3F, 0.3F, 0.3F, 0, 0}, New Single() {0.59F, 0.59F, 0.59F, 0, 0},
                New Single() {0.11F, 0.11F, 0.11F, 0, 0}, New Single() {0, 0, 0, opacity, 0}, New Single() {0, 0, 0, 0, 1}}))
        End Sub

        ''' <summary>
        ''' A copy of bmp with each pixel replaced by map(pixel); Nothing when ts is canceled.
        ''' </summary>
        Private Shared Function MapPixels(ByVal bmp As Bitmap, ByVal map As Func(Of Color, Color), ByVal ts As ThreadState) As Bitmap
            Dim result As New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format32bppArgb)
            For x As Integer = 0 To bmp.Width - 1
                If ts IsNot Nothing AndAlso ts.IsCanceled Then
                    result.Dispose()
                    Return Nothing
                End If
                For y As Integer = 0 To bmp.Height - 1
                    result.SetPixel(x, y, map(bmp.GetPixel(x, y)))
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' Pixels darker than tolerance (percent brightness) become foreColor, the rest backColor.
        ''' </summary>
        Public Shared Function GetBitonalMapped(ByVal bmp As Bitmap, ByVal tolerance As Integer, ByVal backColor As Color, ByVal foreColor As Color, Optional ByVal ts As ThreadState = Nothing) As Bitmap
            Return MapPixels(bmp, Function(c) If((CInt(c.R) + c.G + c.B) / 7.65 < tolerance, foreColor, backColor), ts)
        End Function

        ''' <summary>
        ''' Pixels whose R, G and B each lie within tolerance percent of fromColor become toColor.
        ''' </summary>
        Public Shared Function GetColorMappedRGB(ByVal bmp As Bitmap, ByVal fromColor As Color, ByVal toColor As Color, ByVal tolerance As Byte, Optional ByVal ts As ThreadState = Nothing) As Bitmap
            Dim t As Double = tolerance * 2.55
            Return MapPixels(bmp, Function(c) If(Math.Abs(CInt(c.R) - fromColor.R) <= t AndAlso Math.Abs(CInt(c.G) - fromColor.G) <= t AndAlso
                                                 Math.Abs(CInt(c.B) - fromColor.B) <= t, toColor, c), ts)
        End Function

        ''' <summary>
        ''' Pixels whose hue, saturation and brightness each lie within tolerance percent of
        ''' fromColor's become toColor.
        ''' </summary>
        Public Shared Function GetColorMappedHSL(ByVal bmp As Bitmap, ByVal fromColor As Color, ByVal toColor As Color, ByVal tolerance As Byte, Optional ByVal ts As ThreadState = Nothing) As Bitmap
            Dim t As Double = tolerance / 100
            Return MapPixels(bmp, Function(c)
                                      Dim dh As Double = Math.Abs(c.GetHue - fromColor.GetHue)
                                      If Math.Min(dh, 360 - dh) / 360 <= t AndAlso Math.Abs(c.GetSaturation - fromColor.GetSaturation) <= t AndAlso
                                         Math.Abs(c.GetBrightness - fromColor.GetBrightness) <= t Then Return toColor
                                      Return c
                                  End Function, ts)
        End Function

    End Class

#End Region

#Region "ClipboardWinAPI"

    ''' <summary>
    ''' The open / set / close clipboard sequence, kept over the managed Clipboard: formats set
    ''' while open are collected in one DataObject that CloseClipboard puts on the clipboard.
    ''' </summary>
    Public Class ClipboardWinAPI

        Private Shared lData As DataObject

        ''' <summary>
        ''' Opens without emptying: the formats on the clipboard stay.
        ''' </summary>
        Public Shared Function OpenClipboard(ByVal hWnd As IntPtr) As Boolean
            lData = New DataObject
            Dim current As IDataObject = Clipboard.GetDataObject
            If current IsNot Nothing Then
                For Each f As String In current.GetFormats(False)
                    lData.SetData(f, current.GetData(f))
                Next
            End If
            Return True
        End Function

        Public Shared Function OpenAndEmptyClipboard(ByVal hWnd As IntPtr) As Boolean
            lData = New DataObject
            Return True
        End Function

        Public Shared Sub CloseClipboard()
            If lData Is Nothing Then Return
            Clipboard.SetDataObject(lData, True)
            lData = Nothing
        End Sub

        Public Shared Function SetClipboardData(ByVal formatName As String, ByVal data As MemoryStream) As Boolean
            If lData Is Nothing Then Return False
            lData.SetData(formatName, New MemoryStream(data.ToArray))
            Return True
        End Function

        Public Shared Sub SetClipboardDataBitmap(ByVal hdc As IntPtr, ByVal bmp As Bitmap)
            lData.SetImage(bmp)
        End Sub

        Public Shared Sub SetClipboardDataEnhMetafile(ByVal emf As Metafile)
            lData.SetData(DataFormats.EnhancedMetafile, emf)
        End Sub

        Public Shared Function GetClipboardDataEnhMetafile(ByVal hWnd As IntPtr) As Metafile
            Return TryCast(Clipboard.GetData(DataFormats.EnhancedMetafile), Metafile)
        End Function

        Public Shared Function GetClipboardData(ByVal hWnd As IntPtr, ByVal formatName As String, ByRef data As Byte()) As Boolean
            Dim ms As MemoryStream = TryCast(Clipboard.GetData(formatName), MemoryStream)
            If ms Is Nothing Then Return False
            data = ms.ToArray
            Return True
        End Function

        Public Shared Function IsClipboardFormatAvailable(ByVal formatName As String) As Boolean
            Return Clipboard.ContainsData(formatName)
        End Function

    End Class

#End Region

End Module
