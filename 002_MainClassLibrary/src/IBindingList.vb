Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Specifies an interface for working with lists to which Binding objects can be attached.
''' </summary>
''' <remarks></remarks>
Public Interface IBindingList
    Inherits System.ComponentModel.IBindingList

    ''' <summary>
    ''' Named ListChanged1 so it does not shadow the ListChanged event inherited from
    ''' System.ComponentModel.IBindingList. Both events are part of this contract.
    ''' </summary>
    Event ListChanging As ListChangedEventHandler
    Event ListChanged1 As ListChangedEventHandler

    ''' <summary>
    ''' Used to prevent endless loops when the underlying bound control
    ''' changes the underlying object's property when that control
    ''' is modified. May need to set this flag when setting multiple
    ''' properties whose GUI elements vary based on the values
    ''' of others.
    ''' </summary>
    Property IgnoreChanges As Boolean

    ''' <summary>
    ''' Gets the most recent ListChangedEventArgs.
    ''' </summary>
    ReadOnly Property LastListChangedArgs As ListChangedEventArgs

    ''' <summary>
    ''' Returns the name of the list, if any, or "" otherwise.
    ''' </summary>
    ReadOnly Property Name As String

    ''' <summary>
    ''' Returns the name of the property, if any, 
    ''' used to sort the list, or "" otherwise.
    ''' </summary>
    ReadOnly Property SortedPropertyName As String

    ''' <summary>
    ''' Declared with the plain EventHandler signature, so handlers get no ListChangedEventArgs.
    ''' </summary>
    Event ListSorted As EventHandler

    ''' <summary>
    ''' Raised immediately before a list is sorted. 
    ''' If the list is sorted in repsonse to some user action, 
    ''' the sorted property name should be provided to 
    ''' the EventArgs object. 
    ''' </summary>
    Event ListSorting As EventHandler

    ''' <summary>
    ''' Moves the objects in the specified range to another index.
    ''' </summary>
    ''' <param name="item">an object in the range</param>
    ''' <param name="newIndex">the new index (not necessarily the first index)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Move(ByVal item As Object, ByVal newIndex As Integer) As Boolean

    ''' <summary>
    ''' Removes the object in the specified range.
    ''' </summary>
    Function RemoveRange(ByVal selectedObjects As IEnumerable) As Integer

    ''' <summary>
    ''' Sorts the list using the current sort direction and property (if any).
    ''' </summary>
    Overloads Sub Sort()

    ''' <summary>
    ''' Sorts the list using the current sort direction.
    ''' </summary>
    Overloads Sub Sort(ByVal propertyName As String)

    ''' <summary>
    ''' Sorts the list according to the sort order and property name provided.
    ''' </summary>
    Overloads Sub Sort(ByVal propertyName As String, _
                       ByVal sortOrder As System.ComponentModel.ListSortDirection)

End Interface

Public Class WndClasses
    ''' <summary>
    ''' Blocks until a message matching the filter arrives. hWnd = IntPtr.Zero takes messages
    ''' for any window of the calling thread. False means WM_QUIT was retrieved.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetMessage", CharSet:=CharSet.Auto)> _
    Public Shared Function GetMessage _
     (ByRef m As Windows.Forms.Message, ByVal hWnd As IntPtr, _
     <MarshalAs(UnmanagedType.U4)> ByVal wMsgFilterMin As WM_MessageEnum, _
     <MarshalAs(UnmanagedType.U4)> ByVal wMsgFilterMax As WM_MessageEnum) As Boolean
    End Function

    ''' <summary>
    ''' The PM_QS_* members place QueueStatusEnum bits in the high word. QS_INPUT (&amp;H407)
    ''' &lt;&lt; 16 gives &amp;H4070000, and PM_QS_POSTMESSAGE is (&amp;H8 Or &amp;H80 Or
    ''' &amp;H10) &lt;&lt; 16 = &amp;H980000. Combine one of them with PM_REMOVE or PM_NOREMOVE.
    ''' </summary>
    <Flags> Enum PeakMsg_RemoveMsgEnum As UInt32
        ''' <summary>
        ''' Because this is zero, And-ing a value with it is always 0. No-remove means PM_REMOVE
        ''' is absent.
        ''' </summary>
        PM_NOREMOVE = &H0  ' Messages are not removed from the queue after processing by PeekMessage.
        PM_NOYIELD = &H2  '    Prevents the system from releasing any thread that is waiting for the caller to go idle (see WaitForInputIdle). 
        PM_QS_INPUT = (QueueStatusEnum.QS_INPUT << 16)  ' Processes mouse and keyboard messages. 
        PM_QS_PAINT = (QueueStatusEnum.QS_PAINT << 16)  ' Processes paint messages. 
        PM_QS_POSTMESSAGE = ((QueueStatusEnum.QS_POSTMESSAGE Or _
         QueueStatusEnum.QS_HOTKEY Or QueueStatusEnum.QS_TIMER) << 16) ' Processes all posted messages, including timers and hotkeys. 
        PM_QS_SENDMESSAGE = (QueueStatusEnum.QS_SENDMESSAGE << 16) ' Processes all sent messages. 
        PM_REMOVE = &H1  ' Messages are removed from the queue after processing by PeekMessage.
    End Enum
    ' Summary:
    '     Specifies milestone information to be returned to the caller of the GetQueueStatus,
    '     GetInputState, and MsgWaitForMultipleObjects functions.
    <Flags> Enum QueueStatusEnum As UInt32
        ' Summary:
        '     An input, WM_KEYUP, WM_SYSKEYUP, WM_MOUSEMOVE, WM_LBUTTONUP, WM_RBUTTONUP, WM_MBUTTONUP,
        '     or WM_XBUTTONUP message is in the queue.
        QS_KEY = &H1
        '
        ' Summary:
        '     A WM_MOUSEMOVE message is in the queue.
        QS_MOUSEMOVE = &H2
        '
        ' Summary:
        '     A WM_LBUTTONUP, WM_RBUTTONUP, WM_MBUTTONUP, WM_MBUTTONDOWN, WM_XBUTTONDOWN,
        '     or WM_XBUTTONUP message is in the queue.
        QS_MOUSEBUTTON = &H4
        '
        ' Summary:
        '     A mouse-move or mouse-button message is in the queue.
        QS_MOUSE = &H6
        '
        ' Summary:
        '     A WM_POSTMESSAGE, WM_SENDMESSAGE, or WM_HOTKEY message is in the queue.
        QS_POSTMESSAGE = &H8
        '
        ' Summary:
        '     A WM_TIMER message is in the queue.
        QS_TIMER = &H10
        '
        ' Summary:
        '     A WM_HOTKEY message is in the queue.
        QS_HOTKEY = &H80
        '
        ' Summary:
        '     A WM_PAINT message is in the queue.
        QS_PAINT = &H20
        '
        ' Summary:
        '     A WM_SENDMESSAGE message is in the queue.
        QS_SENDMESSAGE = &H40
        '
        ' Summary:
        '     A raw input message is in the queue. The received raw input message must be
        '     intercepted using the WM_INPUT message.
        QS_RAWINPUT = &H400
        '
        ' Summary:
        '     Any message is in the queue.
        QS_ALLINPUT = &H4FF
        '
        ' Summary:
        '     An input, timer, paint, hotkey or posted message is in the queue.
        QS_ALLEVENTS = &H4BF
        '
        ' Summary:
        '     An input message or notification message is in the queue. These notification
        '     messages are WM_POSTMESSAGE, WM_SENDMESSAGE, WM_HOTKEY, and WM_TIMER.
        QS_ALLPOSTMESSAGE = &H100
        '
        ' Summary:
        '     An input message is in the queue.
        QS_INPUT = &H407
    End Enum

    ''' <summary>
    ''' The high word of the result lists message types currently in the queue. The low word
    ''' lists types added since the last GetQueueStatus, GetMessage or PeekMessage call. Split
    ''' the result with HighWord and LowWord, remembering that HighWord does not shift.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetQueueStatus", CharSet:=CharSet.Auto)> _
    Public Shared Function GetQueueStatus(<MarshalAs(UnmanagedType.U4)> ByVal flags As QueueStatusEnum) As UInt32
    End Function

    ''' <summary>
    ''' Returns at once: True if a matching message was available, False if not.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="PeekMessage", CharSet:=CharSet.Auto)> _
    Public Shared Function PeekMessage _
           (ByRef m As Windows.Forms.Message, ByVal hWnd As IntPtr, _
           <MarshalAs(UnmanagedType.U4)> ByVal wMsgFilterMin As WM_MessageEnum, _
           <MarshalAs(UnmanagedType.U4)> ByVal wMsgFilterMax As WM_MessageEnum, _
           <MarshalAs(UnmanagedType.U4)> ByVal wRemoveMsg As PeakMsg_RemoveMsgEnum) As Boolean
    End Function

    ''' <summary>
    ''' Synchronous: it returns only after the target window procedure has handled the message.
    ''' Msg is UInteger, so enum values need a conversion.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)> _
    Public Shared Function SendMessage _
     (ByVal hWnd As IntPtr, ByVal Msg As UInteger, _
      ByVal wParam As IntPtr, ByVal lParam As IntPtr) _
     As IntPtr
    End Function


    Private Shared Function GetFileContents(ByVal fileInfo As System.IO.FileInfo) As System.IO.MemoryStream

        Dim ms As New IO.MemoryStream
        Using fs As New IO.BinaryReader(IO.File.OpenRead(fileInfo.FullName))
            Dim byteArray(fileInfo.Length - 1) As Byte
            fs.Read(byteArray, 0, fileInfo.Length)
            If byteArray.Length = 0 Then ReDim byteArray(0)
            ms.Write(byteArray, 0, byteArray.Length)
        End Using
        Return ms

    End Function

    ''' <summary>
    ''' Builds FileGroupDescriptor data: a 4-byte count of 1 followed by one marshaled
    ''' FILEDESCRIPTOR. The returned stream is left positioned at its end, so a reader must seek
    ''' to 0 first.
    ''' </summary>
    Public Shared Function GetFileGroupDescriptor(ByVal fileInfo As System.IO.FileInfo) As System.IO.MemoryStream


        Dim ms As New IO.MemoryStream, marshaledData() As Byte
        ' BitConverter.GetBytes(1) on an Integer yields 4 little-endian bytes, the same size
        ' as the UInt32 count field.
        ms.Write(BitConverter.GetBytes(1), 0, Runtime.InteropServices.Marshal.SizeOf(GetType(UInt32)))
        Dim fd As New FILEDESCRIPTOR
        fd.cFileName = fileInfo.Name
        ' FILETIME counts 100-ns intervals since 1601 UTC and is split into two 32-bit halves.
        ' For ticks = &H01D456789ABCDEF0 the high half is &H01D45678. The
        ' left-then-arithmetic-right shift keeps the low 32 bits sign-extended, so CInt never
        ' overflows and the stored bits are &H9ABCDEF0.
        Dim ticks = fileInfo.LastWriteTime.ToFileTimeUtc
        fd.ftLastWriteTime.dwHighDateTime = CInt(ticks >> 32)
        fd.ftLastWriteTime.dwLowDateTime = CInt((ticks << 32) >> 32)
        ' Example: 5 GB = &H140000000 bytes gives nFileSizeHigh = 1 and nFileSizeLow =
        ' &H40000000.
        fd.nFileSizeHigh = fileInfo.Length >> 32
        fd.nFileSizeLow = fileInfo.Length And UInt32.MaxValue
        ' dwFlags tells a receiver which members it may rely on, and here the write time,
        ' the file size and FD_PROGRESSUI are marked.
        fd.dwFlags = WndClasses.dwFlagsEnum.FD_WRITESTIME Or WndClasses.dwFlagsEnum.FD_FILESIZE Or WndClasses.dwFlagsEnum.FD_PROGRESSUI
        ' CharSet.Auto marshals cFileName as Unicode on Windows NT systems, so the size and
        ' layout match FILEDESCRIPTORW. That is the layout expected under
        ' CFSTR_FILEDESCRIPTORW.
        Dim len = Runtime.InteropServices.Marshal.SizeOf(Of FILEDESCRIPTOR)(fd)
        Dim ptr = Runtime.InteropServices.Marshal.AllocHGlobal(len)
        ReDim marshaledData(len - 1)
        Try
            Runtime.InteropServices.Marshal.StructureToPtr(Of FILEDESCRIPTOR)(fd, ptr, True)
            ' The copy happens before the Finally block, and the unmanaged block is freed even
            ' if marshaling throws.
            Runtime.InteropServices.Marshal.Copy(ptr, marshaledData, 0, len)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(ptr)
        End Try
        ms.Write(marshaledData, 0, marshaledData.Length)
        Return ms

    End Function

    ''' <summary>
    ''' Returns the low-order word of the number.
    ''' </summary>
    ''' <param name="number">The number.</param>
    ''' <returns>Rreturns the low-order word of the number</returns>
    ''' <remarks>The low word is the equivalent of the &amp;HFFFFs place in hexadecimal.</remarks>
    Public Shared Function LowWord(ByVal number As Integer) As Integer
        ' Keeps bits 0 to 15 without sign extension, so the result is 0 to 65535. &H12345678
        ' gives &H5678.
        Return number And &HFFFFI
    End Function

    ''' <summary>
    ''' Returns the value formed from the given value 
    ''' after replacing the low word of the given number with the specified value.
    ''' </summary>
    ''' <param name="number">The given number.</param>
    ''' <param name="newValue">The new low word value.</param>
    ''' <returns>Returns the newly formed number.</returns>
    ''' <remarks>The low word is the equivalent of the &amp;HFFFFs place in hexadecimal.</remarks>
    Public Shared Function LowWord(ByVal number As Integer, ByVal newValue As Integer) As Integer
        ' Only the low 16 bits of newValue are used: LowWord(&H12345678, &HABCD) gives
        ' &H1234ABCD.
        Return (number And &HFFFF0000I) + (newValue And &HFFFF)
    End Function


    ''' <summary>
    ''' Returns the high-order word of the number.
    ''' </summary>
    ''' <param name="number">The number.</param>
    ''' <returns>Returns the high-order word of the number</returns>
    ''' <remarks>The low word is the equivalent of the &amp;HFFFFs place in hexadecimal.</remarks>
    Public Shared Function HighWord(ByVal number As Integer) As Integer
        ' The high word is returned in place, not shifted down: &H12345678 gives &H12340000.
        Return number And &HFFFF0000I
    End Function

    ''' <summary>
    ''' Returns the value formed from the given value 
    ''' after replacing the high word of the given number with the specified value.
    ''' </summary>
    ''' <param name="number">The given number.</param>
    ''' <param name="newValue">The new low word value.</param>
    ''' <returns>Returns the newly formed number.</returns>
    ''' <remarks>The high word is the equivalent of the &amp;HFFFF0000s place in hexadecimal.</remarks>
    Public Shared Function HighWord(ByVal number As Integer, ByVal newValue As Integer) As Integer
        ' Unlike the getter, newValue is taken unshifted and moved into bits 16 to 31, and its
        ' bits above 15 are shifted out. HighWord(&H12345678, &HABCD) gives &HABCD5678.
        Return (number And &HFFFFI) + (newValue << 16)
    End Function

    ''' <summary>
    ''' Failure codes have the high bit set, so they are negative as Integer. S_OK and S_FALSE
    ''' are both success codes.
    ''' </summary>
    Public Enum HRESULT As Integer
        S_OK = 0
        S_FALSE = 1
        E_ABORT = &H80004004
        E_ACCESSDENIED = &H80070005
        E_FAIL = &H80004005
        E_HANDLE = &H80070006
        E_INVALIDARG = &H80070057
        E_NOINTERFACE = &H80004002
        E_NOTIMPL = &H80004001
        E_OUTOFMEMORY = &H8007000E
        E_POINTER = &H80004003
        E_UNEXPECTED = &H8000FFFF
    End Enum

    ' From WinGdi.h 
    Public Structure EmfPolyline16
        ''' <summary>
        ''' points is a managed array, so this structure cannot be marshaled as one block of
        ''' memory. ToString walks points.Length, not pointCount, so the number of listed points
        ''' can differ from the printed count. points must be assigned before ToString is
        ''' called.
        ''' </summary>
        Public bounds As RECT
        Public pointCount As UInt32
        Public points() As POINTS
        Public Overrides Function ToString() As String
            Dim ret = "Point count = " & pointCount.ToString & vbLf
            For i = 0 To points.Length - 1
                ret &= points(i).x.ToString & "," & points(i).y.ToString & vbLf
            Next
            Return ret
        End Function
    End Structure

    Public Structure DRAWITEMSTRUCT
        Public CtlType As UInt32
        Public CtlID As UInt32
        Public itemID As UInt32
        Public itemAction As UInt32
        Public itemState As UInt32
        Private hwndItem As IntPtr
        Private hDC As IntPtr
        Public rcItem As RECTL
        Public itemData As UInt64
    End Structure

    Public Structure RECTL
        Public left As Int32
        Public top As Int32
        Public right As Int32
        Public bottom As Int32
    End Structure

    Public Structure Emr
        Public Size As UInt32
        Public Type As UInt32
    End Structure

    Public Structure RECT
        Public left As Int32
        Public top As Int32
        Public right As Int32
        Public bottom As Int32
    End Structure

    Public Structure POINTS
        Public x As Int16
        Public y As Int16
    End Structure

    Public Structure POINT
        Public x As Int32
        Public y As Int32
    End Structure

    Public Structure MEASUREITEMSTRUCT
        Public CtlType As UInt32
        Public CtlID As UInt32
        Public itemID As UInt32
        Public itemWidth As UInt32
        Public itemHeight As UInt32
        Public itemData As UInt64
    End Structure

    ' From Win32.ImageList.vb
    Public Enum SHIL_FLAGS
        SHIL_LARGE = &H0         '32x32
        SHIL_SMALL = &H1         '16x16
        SHIL_EXTRALARGE = &H2
        SHIL_SYSSMALL = &H3      '16x16
        SHIL_JUMBO = &H4
        SHIL_LAST = &H7
    End Enum

    Public Structure IMAGEINFO
        Private hbmImage As IntPtr
        Private hbmMask As IntPtr
        Public Unused1 As Integer
        Public Unused2 As Integer
        Public rcImage As RECTL
    End Structure

    Public Structure IMAGELISTDRAWPARAMS
        Public cbSize As Integer
        Private himl As IntPtr
        Public i As Integer
        Private hdcDst As IntPtr
        Public x As Integer
        Public y As Integer
        Public cx As Integer
        Public cy As Integer
        Public xBitmap As Integer        ' x offest from the upperleft of bitmap
        Public yBitmap As Integer        ' y offset from the upperleft of bitmap
        Public rgbBk As Integer
        Public rgbFg As Integer
        Public fStyle As Integer
        Public dwRop As Integer
        Public fState As Integer
        Public Frame As Integer
        Public crEffect As Integer
    End Structure

    <Flags> Public Enum EIEI_FLAGS As Integer
        ' These values match the ones in ShlObj.h EXACTLY.  Do not change
        ' The disabled state takes three flags in ExtractIconEx to create
        ' the disabled icon.  Unfortunately, the icons do not look like
        ' disabled icons in the listview (they are too dark).  Therefore,
        ' at present, IEIFLAG_ASYNC is used to force ExtractIconEx
        ' to use the IExtractIcon method to grab it's icon (instead of
        ' parsing the file manually) so that when items are disabled, they
        ' can grab the correct icon.
        IEIFLAG_ASPECT = &H4      ' Pass an ASPECT flag (ASPECT_THUMBNAIL, ASPECT_ICON or ASPECT_DEFAULT)
        IEIFLAG_ASYNC = &H1
        IEIFLAG_CACHE = &H2 'never cache icons.
        IEIFLAG_GLEAM = &H10   ' Apply a glean to the icon
        IEIFLAG_NOBORDER = &H100     ' Don't apply default thumb border
        IEIFLAG_NOSTAMP = &H80
        IEIFLAG_OFFLINE = &H8 'for this method I don't anticipate this flag to be used in this program
        IEIFLAG_ORIGSIZE = &H40
        IEIFLAG_QUALITY = &H200
        IEIFLAG_SCREEN = &H20
    End Enum

    <Flags> Public Enum GIL_FLAGS As UInteger
        GIL_ASYNC = &H20
        GIL_DEFAULTICON = &H40
        GIL_FORSHELL = &H2
        GIL_FORSHORTCUT = &H80
        GIL_OPENICON = &H1
        GIL_CHECKSHIELD = &H200
    End Enum

    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Public Structure SIZE
        Public cx As Integer
        Public cy As Integer
    End Structure

    ' 2a. Flags for IShellFolder.GetAttributesOf
    ' Enums are easier than lots of constants.
    ' Summary:
    '     Specifies attributes of Shell objects.
    <Flags> Public Enum ESFGAO
        ' Summary:
        '     The specified items can be copied.
        SFGAO_CANCOPY = &H1
        '
        ' Summary:
        '     The specified items can be moved.
        SFGAO_CANMOVE = &H2
        '
        ' Summary:
        '     Shortcuts can be created for the specified items. This flag has the same value
        '     as DROPEFFECT_LINK. The normal use of this flag is to add a Create Shortcut
        '     item to the shortcut menu that is displayed during drag-and-drop operations.
        '     However, SFGAO_CANLINK also adds a Create Shortcut item to the Microsoft Windows
        '     Explorer's File menu and to normal shortcut menus. If this item is selected,
        '     your application's IContextMenu.InvokeCommand is invoked with the lpVerb member
        '     of the CMINVOKECOMMANDINFO structure set to "link". Your application is responsible
        '     for creating the link.
        SFGAO_CANLINK = &H4
        '
        ' Summary:
        '     The specified items can be renamed. Note that this value is essentially a suggestion;
        '     not all namespace clients allow items to be renamed. However, those that do must
        '     have this attribute set.
        SFGAO_CANRENAME = &H10
        '
        ' Summary:
        '     The specified items can be deleted.
        SFGAO_CANDELETE = &H20
        '
        ' Summary:
        '     The item has property sheets.
        SFGAO_HASPROPSHEET = &H40
        '
        ' Summary:
        '     The specified items are drop targets.
        SFGAO_DROPTARGET = &H100
        '
        ' Summary:
        '     This flag is a mask for the capability flags. Exception: If SFGAO_VALIDATE
        '     is set, SFGAO_CAPABILITYMASK is unknown.
        SFGAO_CAPABILITYMASK = &H177
        '
        ' Summary:
        '     The specified items are shown as ghosted, dimmed, or grayed.
        SFGAO_GHOSTED = &H80000
        '
        ' Summary:
        '     The specified items are shortcuts.
        SFGAO_LINK = &H10000
        '
        ' Summary:
        '     The specified objects are shared.
        SFGAO_SHARE = &H20000
        '
        ' Summary:
        '     The specified items are read-only.
        SFGAO_READONLY = &H40000
        ''' <summary>
        ''' The item is on removable media.
        ''' </summary>
        SFGAO_REMOVABLE = &H2000000
        '
        ' Summary:
        '     The specified items are compressed. Windows 2000/XP: The Explorer draws encrypted=
        '     or compressed objects In a different color.
        SFGAO_COMPRESSED = &H4000000
        '
        ' Summary:
        '     This flag is a mask for the display attributes.
        SFGAO_DISPLAYATTRMASK = &HF0000
        '
        ' Summary:
        '     The specified items are part of the file system (IShellFolder.GetDisplayNameOf
        '     returns file system paths). Always check this flag before calling IShellFolder.GetDisplayNameOf
        '     or Shell_GetImageLists to avoid unnecessary calls.
        SFGAO_FILESYSTEM = &H40000000
        '
        ' Summary:
        '     A file system or file system path is an ancestor to the specified items (IShellFolder.GetDisplayNameOf
        '     returns file system paths).
        SFGAO_FILESYSANCESTOR = &H10000000
        '
        ' Summary:
        '     The specified items are folders. Some items can be displayed as both a file
        '     and a folder, depending on the context. Always check this flag if used to determine
        '     whether an item is a folder.
        SFGAO_FOLDER = &H20000000
        '
        ' Summary:
        '     The specified folders have subfolders. This flag is only advisory. It can be
        '     returned quickly, even if the specified folders have a large number of subfolders.
        '     Do not specify the SFGAO_HASSUBFOLDER flag unless the calling application is
        '     prepared for an IEnumIDList to be used to retrieve the subfolders.
        SFGAO_HASSUBFOLDER = &H80000000
        '
        ' Summary:
        '     This value is a combination of all content-related attribute values. When these
        '     values are returned, the attributes of the specified file objects must be validated
        '     to ensure that their status has not changed since the values were retrieved.
        '     This validation is costly in terms of processor and access time.
        SFGAO_CONTENTSMASK = &H80000000
        '
        ' Summary:
        '     If set this value, indicates that the caller is requesting a stream-based,
        '     content-indexing handler from IShellFolder.GetUIObjectOf does not index the
        '     object itself, instead indexing the contents. The attributes of the objects
        '     specified by pidls must be validated to ensure that their status has not changed
        '     since the handler was retrieved.
        SFGAO_VALIDATE = &H1000000
    End Enum

    ' Summary:
    '     Contains values that specify additional options to IShellFolder.EnumObjects.
    <Flags>
    Public Enum ESHCONTF
        ' ' Summary:
        '     Include objects in the enumeration process that are hidden. Hidden objects
        '     are typically files with the hidden attribute, or file names starting with a
        '     period. Objects can also be hidden if both the user and the administrator have
        '     chosen not to show operating system files in the Folder Options in Control Panel.
        SHCONTF_INCLUDEHIDDEN = &H80
        '
        ' Summary:
        '     Include folders in the enumeration process.
        SHCONTF_FOLDERS = &H20
        '
        ' Summary:
        '     Include items that are not folders in the enumeration process.
        SHCONTF_NONFOLDERS = &H40
    End Enum

    ''' <summary>
    ''' SHGDN_NORMAL is 0. Combining SHGDN_INFOLDER with SHGDN_FORPARSING asks for a name
    ''' relative to the parent folder.
    ''' </summary>
    <Flags>
    Public Enum ESHGDN
        ' ' Summary:
        '     Returns the friendly name for parsing, for example, C:\My Documents\MyFile.doc.
        SHGDN_FORPARSING = &H8000
        '
        ' Summary:
        '     Returns the friendly name for the namespace; for example, My Documents\MyFile.doc.
        '     Do not use the return value of this name for the display name of the item because
        '     the parsing mechanism cannot find it.
        SHGDN_FORADDRESSBAR = &H4000
        SHGDN_INFOLDER = &H1
        SHGDN_NORMAL = &H0
    End Enum

    <Flags> Public Enum ESTRRET
        STRRET_WSTR = &H0
        STRRET_OFFSET = &H1
        STRRET_CSTR = &H2
    End Enum

    Public Structure STRRET
        Public uType As ESTRRET
        <MarshalAs(UnmanagedType.LPTStr)> Public [cstr] As String
    End Structure

    ''' <summary>
    ''' hIcon is owned by the caller when SHGFI_ICON is requested and must be released with
    ''' DestroyIcon. The 260 and 80 character buffers are fixed by the native layout.
    ''' </summary>
    Public Structure SHFILEINFO
        Public hIcon As IntPtr, iIcon As Integer, dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    ' Enums are easier than lots of constants.
    <Flags> Public Enum SHGFI_FLAGS As UInt32
        SHGFI_ADDOVERLAYS = &H20    ' apply the appropriate overlays
        SHGFI_ATTR_SPECIFIED = &H20000 ' get only specified attributes
        SHGFI_ATTRIBUTES = &H800     ' Get Attributes
        SHGFI_DISPLAYNAME = &H200   'Get display name
        SHGFI_EXETYPE = &H2000   ' return exe type
        SHGFI_ICON = &H100  ' get icon
        SHGFI_ICONLOCATION = &H1000     ' Get icon location
        ''' <summary>
        ''' Zero, like PM_NOREMOVE: a large icon is requested simply by leaving out
        ''' SHGFI_SMALLICON.
        ''' </summary>
        SHGFI_LARGEICON = &H0    ' get large icon
        SHGFI_LINKOVERLAY = &H8000 ' put a link overlay on icon
        SHGFI_OPENICON = &H2        ' Get open icon
        SHGFI_OVERLAYINDEX = &H40 ' Get the index of the overlay
        SHGFI_PIDL = &H8 ' pszPath is a pidl
        SHGFI_SELECTED = &H10000 ' show icon in selected state
        SHGFI_SHELLICONSIZE = &H4     ' Get shell size icon
        SHGFI_SMALLICON = &H1    ' Get small icon
        SHGFI_SYSICONINDEX = &H4000   ' return the system image index
        SHGFI_TYPENAME = &H400  ' Get string name
        SHGFI_USEFILEATTRIBUTES = &H10        ' use passed dwFileAttribute
    End Enum

    ' See Winuser.h for an explanation of the following structures and enums.
    <Flags> Public Enum dwFlagsEnum As Integer
        FD_CLSID = &H1
        FD_SIZEPOINT = &H2
        FD_ATTRIBUTES = &H4
        FD_CREATETIME = &H8
        FD_ACCESSTIME = &H10
        FD_WRITESTIME = &H20
        FD_FILESIZE = &H40
        FD_PROGRESSUI = &H4000
        FD_LINKUI = &H8000
        FD_UNICODE = &H80000000
    End Enum

    ''' <summary>
    ''' Field order and types mirror the native FILEDESCRIPTOR. Drawing.Size and Drawing.Point
    ''' each marshal as two Int32 values, like SIZEL and POINTL. Do not reorder or retype
    ''' fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure FILEDESCRIPTOR
        Public dwFlags As dwFlagsEnum
        Public clsid As Guid
        Public sizel As Drawing.Size
        Public pointl As Drawing.Point
        Public dwFileAttributes As UInt32
        Public ftCreationTime As System.Runtime.InteropServices.ComTypes.FILETIME
        Public ftLastAccessTime As System.Runtime.InteropServices.ComTypes.FILETIME
        Public ftLastWriteTime As System.Runtime.InteropServices.ComTypes.FILETIME
        Public nFileSizeHigh As UInt32
        Public nFileSizeLow As UInt32
        ''' <summary>
        ''' 260 characters is the fixed native buffer, so a longer name is cut off by the
        ''' marshaler.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
    End Structure


#Region "CLPB FORMATS"

    ''' <summary>
    ''' Clipboard format names passed as the format string when setting drag-and-drop data.
    ''' </summary>
    Public Const CFSTR_PREFERREDDROPEFFECT As String = "Preferred DropEffect"
    Public Const CFSTR_PERFORMEDDROPEFFECT As String = "Performed DropEffect"
    Public Const CFSTR_FILEDESCRIPTOR As String = "FileGroupDescriptor"
    ''' <summary>
    ''' Pairs with the Unicode FILEDESCRIPTOR layout built by GetFileGroupDescriptor.
    ''' </summary>
    Public Const CFSTR_FILEDESCRIPTORW As String = "FileGroupDescriptorW"
    Public Const CFSTR_FILECONTENTS As String = "FileContents"

#End Region

    Private Shared ReadOnly INVALID_HANDLE_VALUE As IntPtr = New IntPtr(-1)

End Class

''' <summary>
''' None = 0 is what an unassigned field of this type holds.
''' </summary>
Public Enum AnswerOptionEnum
    None = 0
    Yes = 1
    No = 2
    YesToAll = 3
    NoToAll = 4
    Cancel = 5
End Enum

''' <summary>
''' Specifies an interface for typically small objects that provide 
''' a BaseColor property for use in determining sets of colors.
''' </summary>
''' <remarks>
''' <para>The BaseColor property cannot provide 100% of the specified color.</para>
''' <para>The integer values range from 0 to 255. The two extreme values 0 and 255 are omitted from the palette.</para>
''' <para>For hue = -1, values range from black to white.</para>
''' </remarks>
Public Interface IBaseColorProvider
    ''' <summary>
    ''' Specifies the basic color from which all other colors can be inferred. 
    ''' </summary>
    ''' <remarks>
    ''' If the BaseColor is changed, the value of the ColorType property 
    ''' is assumed to also has been altered.
    ''' </remarks>
    Property BaseColor As System.Drawing.Color
    ''' <summary>
    ''' Gets the hue of the BaseColor in the range of [-1, 11].
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Hue As Integer
    ''' <summary>
    ''' Gets the luminescence of the BaseColor in the range of [0, 28].
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' If hue = -1, luminescence ranges from black (0) to white (88).
    ''' </remarks>
    ReadOnly Property Luminescence As Integer
    ''' <summary>
    ''' Gets the saturation of the BaseColor in the range of [1, 7].
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Saturation As Integer

    ''' <summary>
    ''' True when there is no single base color (for example several differing colors); BaseColor
    ''' is then not meaningful.
    ''' </summary>
    ReadOnly Property BaseColorIsNull As Boolean

    ''' <summary>
    ''' Raised when BaseColor changes; Hue, Luminescence and Saturation are derived from it.
    ''' </summary>
    Event BaseColorChanged As EventHandler
End Interface

Public Interface IAcceptWheelMsg
    ReadOnly Property TakeFocus() As Boolean
End Interface
