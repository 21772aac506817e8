' Loads font files into GDI and a PrivateFontCollection, and installs them for the whole system
' through a file dialog. AddFont and InstallFont both read the whole file into a CoTaskMem buffer
' and pass it to AddFontMemResourceEx and then to PrivateFontCollection.AddMemoryFont. The buffer
' is freed when loading fails, or in InstallFont after the collection is disposed. InstallFont
' then checks that the data is a usable font by building a Font from the first family. It copies
' the file into the Fonts folder, registers it with AddFontResource, broadcasts WM_FONTCHANGE and
' records it in the fonts profile section. InstallFontUI wraps InstallFont with a file picker and
' message boxes.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Text

Public Class FontInstaller
    <DllImport("gdi32.dll")> _
    Private Shared Function AddFontMemResourceEx(ByVal pbFont As IntPtr, ByVal cbFont As UInteger, ByVal pdv As IntPtr, ByRef pcFonts As UIntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> _
    Private Shared Function AddFontResource(ByVal lpszFilename As String) As Int32
    End Function

    <DllImport("gdi32.dll")> _
    Private Shared Function RemoveFontResource(ByVal lpszFilename As String) As Int32
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function WriteProfileString(ByVal lpszSection As String, ByVal lpszKeyName As String, ByVal lpszString As String) As Int32
    End Function

    ''' <summary>
    ''' Returns True when the font is loaded into pfc, and leaves ex untouched in that case. Any
    ''' exception gives False and is stored in ex, including failing to open fontPath or a file
    ''' longer than Int32.MaxValue bytes. The caller owns pfc and keeps it alive while the font is
    ''' in use.
    ''' </summary>
    Public Shared Function AddFont(ByVal fontPath As String, ByVal pfc As PrivateFontCollection, ByRef ex As Exception) As Boolean
        Try
            Using fs As New FileStream(fontPath, FileMode.Open, FileAccess.Read)
                Dim memFont As IntPtr
                Dim memFonts As UIntPtr
                Dim fontLength As Integer = Convert.ToInt32(fs.Length)
                Dim uintFontLength As UInteger = Convert.ToUInt32(fs.Length)
                memFont = Marshal.AllocCoTaskMem(fontLength)
                Try
                    ' VB array bounds are inclusive, so this array holds fs.Length + 1 bytes; only
                    ' the first fontLength bytes are read and copied.
                    Dim fontdata(CInt(fs.Length)) As Byte
                    fs.Read(fontdata, 0, fontLength)
                    Marshal.Copy(fontdata, 0, memFont, fontLength)
                    memFonts = CType(0UL, UIntPtr)
                    AddFontMemResourceEx(memFont, uintFontLength, IntPtr.Zero, memFonts)
                    ' On success the buffer stays allocated, since the collection keeps reading from it.
                    pfc.AddMemoryFont(memFont, fontLength)
                Catch
                    ' The buffer is freed here only because loading failed; rethrowing lets the
                    ' outer handler report the error through ex.
                    Marshal.FreeCoTaskMem(memFont)
                    Throw
                End Try
                fs.Dispose()
            End Using
        Catch exp As Exception
            ex = exp
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Exceptions from opening the chosen file are not caught here and reach the caller; other
    ''' failures are shown using the message InstallFont returns.
    ''' </summary>
    Public Shared Sub InstallFontUI()
        Dim f As New OpenFileDialog
        f.Title = "Select font file:"
        If f.ShowDialog = DialogResult.OK Then
            Dim errorMessage As String = ""
            If InstallFont(f.FileName, errorMessage) Then
                MessageBox.Show("The font '" & Path.GetFileName(f.FileName) & "' should be installed now.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("The font '" & Path.GetFileName(f.FileName) & "' could not be installed." & vbLf & "Error message:" & vbLf & errorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Errors while opening fontPath propagate as exceptions. Data that cannot be loaded as a font,
    ''' and later failures, return False and set errorMessage.
    ''' </summary>
    Public Shared Function InstallFont(ByVal fontPath As String, ByRef errorMessage As String) As Boolean
        ' Copy the temp font file to the Windows Font folder.
        Dim installedFontPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), Path.GetFileName(fontPath))
        ' Create the memory font.
        Dim res As Boolean
        Dim fontName As String = ""
        Dim pfc As New PrivateFontCollection
        Dim memFont As IntPtr
        Using fs As New FileStream(fontPath, FileMode.Open, FileAccess.Read)
            Dim memFonts As UIntPtr
            ' The length conversions and the allocation run outside the inner Try, so a file too
            ' long for Integer throws instead of returning False.
            Dim fontLength As Integer = Convert.ToInt32(fs.Length)
            Dim uintFontLength As UInteger = Convert.ToUInt32(fs.Length)
            memFont = Marshal.AllocCoTaskMem(fontLength)
            Try
                Dim fontdata(CInt(fs.Length)) As Byte
                fs.Read(fontdata, 0, fontLength)
                Marshal.Copy(fontdata, 0, memFont, fontLength)
                memFonts = CType(0UL, UIntPtr)
                AddFontMemResourceEx(memFont, uintFontLength, IntPtr.Zero, memFonts)
                pfc.AddMemoryFont(memFont, fontLength)
            Catch
                pfc.Dispose()
                Marshal.FreeCoTaskMem(memFont)
                errorMessage = "Font installation failed: not valid font file."
                Return False
            End Try
            fs.Dispose()
        End Using

        ' get the font name from the font collection
        Dim fontStyles() As FontStyle = {FontStyle.Regular, FontStyle.Bold, FontStyle.Italic}
        ' Tries Regular, then Bold, then Italic, and stops at the first style the family accepts;
        ' for example, a bold-only family throws for Regular and yields its name on Bold. If every
        ' style throws, or the collection holds no family, res stays False.
        For Each style As FontStyle In fontStyles
            Try
                Using memFontInstance As New Font(pfc.Families(0), 20, style)
                    fontName = memFontInstance.Name
                End Using
                res = True
            Catch exx As Exception
                Continue For
            End Try
            Exit For
        Next
        ' The buffer is freed only now, since the collection reads from it until it is disposed.
        pfc.Dispose()
        Marshal.FreeCoTaskMem(memFont)

        If res Then
            Try
                Dim fp2 As New Security.Permissions.FileIOPermission(Security.Permissions.FileIOPermissionAccess.NoAccess, CType(15, Security.AccessControl.AccessControlActions), installedFontPath)
                fp2.Assert()
                ' A file of the same name that is already present is unloaded from GDI before the
                ' copy overwrites it.
                If File.Exists(installedFontPath) Then
                    RemoveFontResource(installedFontPath)
                End If
                File.Copy(fontPath, installedFontPath, True)

                ' Add the font.
                AddFontResource(installedFontPath)
                ' Sending WM_FONTCHANGE (0x1D) to HWND_BROADCAST (0xFFFF) lets top-level windows
                ' refresh their font lists.
                Const WM_FONTCHANGE As UInt32 = &H1D
                'tell other windows that a font has been added.
                WndClasses.SendMessage(New IntPtr(&HFFFF), WM_FONTCHANGE, IntPtr.Zero, IntPtr.Zero)
                ' Modify the registry.
                WriteProfileString("fonts", fontName & " (TrueType)", Path.GetFileName(installedFontPath))
                Security.Permissions.FileIOPermission.RevertAssert()
            Catch exx As Exception
                errorMessage = "Font installation failed: " & exx.Message
                Return False
            End Try
        Else
            errorMessage = "Font installation failed: not valid font file."
            Return False
        End If
        Return True
    End Function

End Class
