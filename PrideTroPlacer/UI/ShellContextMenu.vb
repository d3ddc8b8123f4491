' Shows the Windows shell context menu for one file or folder path and carries out the command the
' user picks. ShowShellMenu parses the path's parent folder from the desktop IShellFolder, binds
' to that folder and enumerates its children one PIDL at a time. Each child goes to GetContextMenu
' until one whose file name matches the path is found; that call fills and tracks a popup menu and
' sends the chosen command to the handler or to ListHelper. GetContextMenu also stores the
' handler's IContextMenu2 and IContextMenu3 wrappers, which MenuInput uses to forward menu
' messages received while the popup is open. PIDLs are freed through the shell allocator cached by
' Allocator.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports PrideTro.Search
Imports System.Windows.Interop
Imports System.Windows.Input

Namespace UI
''' <summary>
''' Holds the shell interop declarations and the per-menu handler state; one instance is meant to
''' serve one menu at a time, since GetContextMenu overwrites the handler fields that MenuInput
''' reads.
''' </summary>
Public Class ShellContextMenu
    Private syncRoot As Object
    ''' <summary>
    ''' When True, Allocator stops fetching a new shell allocator and returns only what is already
    ''' cached.
    ''' </summary>
    Private objDisposed As Boolean

#Region "P/Invokes"

    ''' <summary>
    ''' The shell task allocator obtained here is the one whose Free releases the PIDLs returned by
    ''' ParseDisplayName and IEnumIDList.Next.
    ''' </summary>
    Declare Auto Function SHGetMalloc Lib "shell32" (ByRef ppMalloc As IMalloc) As Integer
    ''' <summary>
    ''' The desktop folder is the root of the shell namespace, so its ParseDisplayName accepts a
    ''' full file system path and yields an absolute PIDL.
    ''' </summary>
    Declare Auto Function SHGetDesktopFolder Lib "shell32" (ByRef ppshf As IShellFolder) As Integer
    ''' <summary>
    ''' Writes the file system path into a caller buffer of MAX_PATH characters and returns zero
    ''' when the PIDL has no such path.
    ''' </summary>
    Declare Auto Function SHGetPathFromIDList Lib "shell32" (ByVal pidl As IntPtr, ByVal pszPath As StringBuilder) As Integer
    Declare Auto Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Integer

    ''' <summary>
    ''' The returned menu handle starts empty and must be released with DestroyMenu once tracking
    ''' ends.
    ''' </summary>
    Declare Function CreatePopupMenu Lib "user32.dll" Alias "CreatePopupMenu" () As IntPtr
    Declare Function DestroyMenu Lib "user32.dll" (ByVal hMenu As IntPtr) As Boolean
    Declare Function TrackPopupMenu Lib "user32.dll" (ByVal hMenu As IntPtr, ByVal wFlags As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nReserved As Integer, ByVal hwnd As IntPtr, ByRef lprc As TPMPARAMS) As Integer

#End Region

#Region "Interfaces"

    ''' <summary>
    ''' For these ComImport IUnknown interfaces interop calls each method by its position in the
    ''' declaration, so members must stay in native vtable order; moving one calls the wrong native
    ''' method.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000002-0000-0000-C000-000000000046")> _
    Public Interface IMalloc
        <PreserveSig()> _
        Function Alloc(ByVal cb As Integer) As IntPtr
        <PreserveSig()> _
        Function Realloc(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr
        <PreserveSig()> _
        Sub Free(ByVal pv As IntPtr)
        <PreserveSig()> _
        Function GetSize(ByVal pv As IntPtr) As Integer
        <PreserveSig()> _
        Function DidAlloc(ByVal pv As IntPtr) As Integer
        <PreserveSig()> _
        Sub HeapMinimize()
    End Interface

    <ComImport(), Guid("000214e6-0000-0000-c000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IShellFolder
        ''' <summary>
        ''' Without PreserveSig a failing HRESULT from these methods is raised as an exception,
        ''' which is why ShowShellMenu wraps each call in Try.
        ''' </summary>
        Sub ParseDisplayName(ByVal hwndOwner As IntPtr, ByVal pbcReserved As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszDisplayName As String, ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer)
        ''' <summary>
        ''' The flags pick which kinds of child items the returned enumerator yields.
        ''' </summary>
        Sub EnumObjects(ByVal hwndOwner As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal grfFlags As ESHCONTF, ByRef ppenumIDList As IEnumIDList)
        Sub BindToObject(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, ByRef ppvOut As IShellFolder)
        Sub BindToStorage(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, ByVal ppvObj As IntPtr)
        <PreserveSig()> _
        Function CompareIDs(ByVal lParam As IntPtr, ByVal pidl1 As IntPtr, ByVal pidl2 As IntPtr) As Integer
        Sub CreateViewObject(ByVal hwndOwner As IntPtr, ByRef riid As Guid, ByVal ppvOut As IntPtr)
        ''' <summary>
        ''' The attribute flags passed in are the ones to query; on return only those shared by all
        ''' given items stay set.
        ''' </summary>
        Sub GetAttributesOf(ByVal cidl As Integer, ByVal apidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByRef rgfInOut As ESFGAO)
        ''' <summary>
        ''' Passing a single IntPtr ByRef together with cidl = 1 hands the method a one-element PIDL
        ''' array.
        ''' </summary>
        Sub GetUIObjectOf(ByVal hwndOwner As IntPtr, ByVal cidl As Integer, ByRef apidl As IntPtr, ByRef riid As Guid, ByRef prgfInOut As Integer, ByRef ppvOut As IntPtr)
        Sub GetDisplayNameOf(ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal uFlags As ESHGDN, ByRef lpName As STRRET_CSTR)
        Sub SetNameOf(ByVal hwndOwner As IntPtr, ByVal pidl As IntPtr, <MarshalAsAttribute(UnmanagedType.LPWStr)> ByVal lpszName As String, <MarshalAsAttribute(UnmanagedType.U4)> ByVal uFlags As ESHCONTF, ByRef ppidlOut As IntPtr)
    End Interface

    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214F2-0000-0000-C000-000000000046")> _
    Public Interface IEnumIDList
        ''' <summary>
        ''' PreserveSig keeps the HRESULT as the return value: 0 means one item was fetched, any
        ''' other value ends the loop in ShowShellMenu.
        ''' </summary>
        <PreserveSig()> _
        Function [Next](ByVal celt As Integer, ByRef rgelt As IntPtr, ByRef pceltFetched As Integer) As Integer
        Sub Skip(ByVal celt As Integer)
        Sub Reset()
        Sub Clone(ByRef ppenum As IEnumIDList)
    End Interface

    ''' <summary>
    ''' The 520-byte buffer matches MAX_PATH (260) two-byte characters, following the uType field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4, CharSet:=CharSet.Auto)> _
    Public Structure STRRET_CSTR
        Public uType As ESTRRET ' One of the STRRET_* values
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=520)> _
        Public [cStr]() As Byte
    End Structure

#End Region

    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214e4-0000-0000-c000-000000000046")> _
    Public Interface IContextMenu

        ''' <summary>
        ''' The handler adds its items to hmenu with ids between idCmdFirst and idCmdLast;
        ''' GetContextMenu later subtracts idCmdFirst to get the handler's own offset.
        ''' </summary>
        <PreserveSig()> Function QueryContextMenu(ByVal hmenu As IntPtr, ByVal iMenu As UInteger, ByVal idCmdFirst As UInteger, ByVal idCmdLast As UInteger, ByVal uFlags As CMF) As Integer
        <PreserveSig()> Function InvokeCommand( _
                                    ByRef info As CMINVOKECOMMANDINFO _
                                ) As Integer
        ''' <summary>
        ''' The buffer is filled in place; cch is its size in characters, which GetCommandStringA
        ''' and GetCommandStringW derive differently.
        ''' </summary>
        <PreserveSig()> Function GetCommandString( _
                                            ByVal idcmd As UInteger, _
                                            ByVal uflags As GCS, _
                                            ByVal reserved As UInteger, _
                                            <MarshalAs(UnmanagedType.LPArray)> ByVal commandstring As Byte(), _
                                            ByVal cch As Integer _
                                        ) As Integer
    End Interface

    ''// Shell version 4.70 (IE4)
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214f4-0000-0000-c000-000000000046")> _
    Public Interface IContextMenu2

        ''' <summary>
        ''' Each derived interface repeats its base's methods first because the declaration has no
        ''' base interface; the repeated slots keep the vtable positions of the later methods right.
        ''' </summary>
        <PreserveSig()> Function QueryContextMenu(ByVal hmenu As IntPtr, ByVal iMenu As UInt32, ByVal idCmdFirst As UInt32, ByVal idCmdLast As UInt32, ByVal uFlags As CMF) As Integer
        <PreserveSig()> Function InvokeCommand( _
                                    ByRef info As CMINVOKECOMMANDINFO _
                                ) As Integer

        <PreserveSig()> Function GetCommandString( _
                                            ByVal idcmd As UInteger, _
                                            ByVal uflags As GCS, _
                                            ByVal reserved As UInteger, _
                                            <MarshalAs(UnmanagedType.LPWStr)> ByVal commandstring As StringBuilder, _
                                            ByVal cch As Integer _
                                        ) As Integer
        ''' <summary>
        ''' Lets the handler process owner-draw and popup-init messages for the items it added.
        ''' </summary>
        <PreserveSig()> Function HandleMenuMsg( _
                                            ByVal uMsg As UInteger, _
                                            ByVal wParam As IntPtr, _
                                            ByVal lParam As IntPtr _
                                        ) As Integer

    End Interface

    ''' Shell Version 5.0(Win2k and above)
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("bcfce0a0-ec17-11d0-8d10-00a0c90f2719")> _
    Public Interface IContextMenu3
        <PreserveSig()> Function QueryContextMenu(ByVal hmenu As IntPtr, ByVal iMenu As UInt32, ByVal idCmdFirst As UInt32, ByVal idCmdLast As UInt32, ByVal uFlags As CMF) As Integer
        <PreserveSig()> Function InvokeCommand( _
                                    ByRef info As CMINVOKECOMMANDINFO _
                                ) As Integer
        <PreserveSig()> Function GetCommandString( _
                                            ByVal idcmd As UInteger, _
                                            ByVal uflags As GCS, _
                                            ByVal reserved As UInteger, _
                                            <MarshalAs(UnmanagedType.LPWStr)> ByVal commandstring As StringBuilder, _
                                            ByVal cch As Integer _
                                        ) As Integer
        <PreserveSig()> Function HandleMenuMsg( _
                                            ByVal uMsg As UInteger, _
                                            ByVal wParam As IntPtr, _
                                            ByVal lParam As IntPtr _
                                    ) As Integer
        ''' <summary>
        ''' Extends HandleMenuMsg with a result pointer; MenuInput passes IntPtr.Zero there, so no
        ''' result is read back.
        ''' </summary>
        <PreserveSig()> Function HandleMenuMsg2( _
                                            ByVal uMsg As UInteger, _
                                            ByVal wParam As IntPtr, _
                                            ByVal lParam As IntPtr, _
                                            ByVal plResult As IntPtr _
                                    ) As Integer
    End Interface

#Region "Interop enumerations"

    ''' <summary>
    ''' Values are bit flags and are combined with Or, as ShowShellMenu does with folders and
    ''' non-folders.
    ''' </summary>
    <Flags()> _
    Enum ESHCONTF As Integer
        SHCONTF_FOLDERS = 32
        SHCONTF_NONFOLDERS = 64
        SHCONTF_INCLUDEHIDDEN = 128
    End Enum

    <Flags()> Public Enum ESTRRET As Integer
        STRRET_WSTR = 0
        STRRET_OFFSET = 1
        STRRET_CSTR = 2
    End Enum

    <Flags()> _
    Enum ESHGDN As Integer
        SHGDN_NORMAL = 0
        SHGDN_INFOLDER = 1
        SHGDN_FORADDRESSBAR = 16384
        SHGDN_FORPARSING = 32768
    End Enum

    <Flags()> _
    Public Enum ESFGAO As Integer
        SFGAO_CANCOPY = 1
        SFGAO_CANMOVE = 2
        SFGAO_CANLINK = 4
        SFGAO_CANRENAME = 16
        SFGAO_CANDELETE = 32
        SFGAO_HASPROPSHEET = 64
        SFGAO_DROPTARGET = 256
        SFGAO_CAPABILITYMASK = 375
        SFGAO_LINK = 65536
        SFGAO_SHARE = 131072
        SFGAO_READONLY = 262144
        SFGAO_GHOSTED = 524288
        SFGAO_DISPLAYATTRMASK = 983040
        SFGAO_FILESYSANCESTOR = 268435456
        SFGAO_FOLDER = 536870912
        SFGAO_FILESYSTEM = 1073741824
        ''' <summary>
        ''' SFGAO_HASSUBFOLDER and SFGAO_CONTENTSMASK share one value, so a flag test cannot tell
        ''' them apart.
        ''' </summary>
        SFGAO_HASSUBFOLDER = -2147483648
        SFGAO_CONTENTSMASK = -2147483648
        SFGAO_VALIDATE = 16777216
        SFGAO_REMOVABLE = 33554432
        SFGAO_COMPRESSED = 67108864
    End Enum

#End Region

#Region "Interop structures"

    ''' <summary>
    ''' Field order and sizes must match the native structure; cbSize has to be set to
    ''' Marshal.SizeOf before InvokeCommand, as GetContextMenu does.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure CMINVOKECOMMANDINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public hwnd As IntPtr
        Public lpVerb As IntPtr
        Public lpParameters As IntPtr
        Public lpDirectory As IntPtr
        Public nShow As Integer
        Public dwHotKey As Integer
        Public hIcon As IntPtr
    End Structure

    ''' <summary>
    ''' MenuInput tests these against the high word of a WM_MENUSELECT wParam; GRAYED and DISABLED
    ''' share one value.
    ''' </summary>
    <Flags()> Enum MFT As UInteger
        GRAYED = 3
        DISABLED = 3
        CHECKED = 8
        SEPARATOR = 2048
        RADIOCHECK = 512
        BITMAP = 4
        OWNERDRAW = 256
        MENUBARBREAK = 32
        MENUBREAK = 64
        RIGHTORDER = 8192
        BYCOMMAND = 0
        BYPOSITION = 1024
        POPUP = 16
    End Enum

    <Flags()> Public Enum SW As Integer
        HIDE = 0
        SHOWNORMAL = 1
        NORMAL = 1
        SHOWMINIMIZED = 2
        SHOWMAXIMIZED = 3
        MAXIMIZE = 3
        SHOWNOACTIVATE = 4
        SHOW = 5
        MINIMIZE = 6
        SHOWMINNOACTIVE = 7
        SHOWNA = 8
        RESTORE = 9
        SHOWDEFAULT = 10
    End Enum

    Structure TPMPARAMS
        <MarshalAs(UnmanagedType.U4)> Public cbSize As Integer
        Public rcExclude As System.Drawing.Rectangle
    End Structure

    ''' <summary>
    ''' Explicit layout overlays the pointer with two 16-bit halves at offsets 0 and 2, so on a
    ''' little-endian machine offset 0 reads the low word.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Private Structure DWord
        <FieldOffset(0)> _
        Public LongValue As IntPtr
        <FieldOffset(0)> _
        Public LoWord As UShort
        <FieldOffset(2)> _
        Public HiWord As UShort
    End Structure
    ''' <summary>
    ''' One shared scratch value serves both LoWord and HiWord; each call writes it and then reads
    ''' it back.
    ''' </summary>
    Private Shared m_DWord As DWord

    ''' <summary>
    ''' For a value of &amp;H00120034 this returns &amp;H34, the bits below 16.
    ''' </summary>
    Public Shared Function LoWord(ByVal LongValue As IntPtr) As UInteger
        m_DWord.LongValue = LongValue
        Return m_DWord.LoWord
    End Function

    ''' <summary>
    ''' For a value of &amp;H00120034 this returns &amp;H12, bits 16 to 31.
    ''' </summary>
    Public Shared Function HiWord(ByVal LongValue As IntPtr) As UInteger
        m_DWord.LongValue = LongValue
        Return m_DWord.HiWord
    End Function

#End Region

#Region "Enums"

    ''' <summary>
    ''' MenuInput checks the selected menu id against this value before asking the shell handler for
    ''' help text.
    ''' </summary>
    Public Enum CMD_CUSTOM As Integer
        ExpandCollapse = 30001
    End Enum

    ''' <summary>
    ''' RESERVED covers the high 16 bits; the named flags sit in the low word.
    ''' </summary>
    <Flags()> Public Enum CMF As UInteger

        NORMAL = 0
        DEFAULTONLY = 1
        VERBSONLY = 2
        EXPLORE = 4
        NOVERBS = 8
        CANRENAME = 16
        NODEFAULT = 32
        INCLUDESTATIC = 64
        EXTENDEDVERBS = 256
        RESERVED = 4294901760L '0xffff0000
    End Enum

    ''' <summary>
    ''' Names ending in A ask for ANSI text and those ending in W for UTF-16; VERB returns the
    ''' canonical verb and HELPTEXT the status text.
    ''' </summary>
    <Flags()> Public Enum GCS As UInteger

        VERBA = 0
        HELPTEXTA = 1
        VALIDATEA = 2
        VERBW = 4
        HELPTEXTW = 5
        VALIDATEW = 6
    End Enum

    ''' <summary>
    ''' Window message numbers that MenuInput compares its Msg argument against to decide where to
    ''' forward it.
    ''' </summary>
    <Flags()> Public Enum WM As UInteger
        DRAWITEM = 43
        INITMENUPOPUP = 279
        MEASUREITEM = 44
        MENUCHAR = 288
        MENUSELECT = 287
    End Enum

#End Region

    Public Const S_OK As Integer = 0
    ''' <summary>
    ''' First id handed to QueryContextMenu; GetContextMenu and MenuInput subtract it from a menu id
    ''' to get the handler's command offset.
    ''' </summary>
    Public Const CMD_FIRST As UInteger = 1UI
    Public Const CMD_LAST As UInteger = 30000UI
    ''' <summary>
    ''' Size in characters of the buffer PathFromPidl passes to SHGetPathFromIDList.
    ''' </summary>
    Public Const MAX_PATH As Integer = 260

#Region "Messages"
    Private Const TPM_LEFTBUTTON As Integer = &H0
    Private Const TPM_RIGHTBUTTON As Integer = &H2 '  /*The user can select menu item using right mouse button.*/
    Private Const TPM_RETURNCMD As Integer = &H100 '  /*Return menu item identifier when user click menu,instead notifing the owner via WM_COMMAND*/
    Private Const TPM_LEFTALIGN As Integer = &H0
#End Region


    ''' <summary>
    ''' Cached by Allocator on first use and reused for every later Free.
    ''' </summary>
    Private alloc As IMalloc
    ' The main Shell COM interfaces (main pointers)
    Private cmIContextMenu1 As IContextMenu
    ''' <summary>
    ''' Set anew by each GetContextMenu call and left Nothing when the handler lacks the interface;
    ''' MenuInput skips forwarding when they are Nothing.
    ''' </summary>
    Private cmIContextMenu2 As IContextMenu2
    Private cmIContextMenu3 As IContextMenu3
    ' GUIDs of the interfaces exposed by  the objects
    Private IID_DesktopGUID As New Guid("00000000-0000-0000-C000-000000000046")
    ''' <summary>
    ''' Passed ByRef as riid; each value matches the Guid attribute of the interface with the same
    ''' name.
    ''' </summary>
    Private IID_IShellFolder As New Guid("000214E6-0000-0000-C000-000000000046")
    Private IID_IContextMenu As New Guid("000214e4-0000-0000-C000-000000000046")
    Private IID_IContextMenu2 As New Guid("000214f4-0000-0000-C000-000000000046")
    Private IID_IContextMenu3 As New Guid("BCFCE0A0-EC17-11d0-8D10-00A0C90F2719")

#Region "RequiredDeclarations"

    ''' <summary>
    ''' Keeps only the low 16 bits, so 4 stays 4 while &amp;H12345 becomes &amp;H2345.
    ''' </summary>
    Public Function MAKEINTRESOURCE(ByVal res As Int32) As Int32
        Return ((res) And &HFFFFI)
    End Function

    ''' <summary>
    ''' The HRESULT is not checked; ShowShellMenu tests the returned folder for Nothing instead.
    ''' </summary>
    Private ReadOnly Property GetDesktopFolder() As IShellFolder
        Get
            Dim shellfolder As IShellFolder = Nothing
            Dim hr As Integer
            hr = SHGetDesktopFolder(shellfolder)
            Return shellfolder
        End Get
    End Property
    ''' <summary>
    ''' Takes everything before the last backslash, so "C:\a\b.txt" gives "C:\a"; a string with no
    ''' backslash makes Substring throw, which ShowShellMenu avoids by calling this only when it
    ''' finds two different backslash positions.
    ''' </summary>
    Public Function GetParentFolder(Address As String) As String
        Dim res As String = Address.Substring(0, Address.LastIndexOf("\"))
        Return res
    End Function


    ' Purpose : Returns the current IMalloc of the shell.
    '           This interface is used to free the PIDL
    Private ReadOnly Property Allocator() As IMalloc
        Get
            ' After objDisposed is set no new allocator is fetched, so Nothing is returned if none
            ' was cached.
            If Not objDisposed Then
                If alloc Is Nothing Then
                    SHGetMalloc(alloc)
                End If
            End If
            Return alloc
        End Get
    End Property

#End Region

#Region "Context Menu"
    ''' <summary>Shows shell context menu for a file or a directory.</summary>
    ''' <param name="ReceivingWindow">Window that is receiving context menu window messages.</param>
    Public Sub ShowShellMenu(se As PlacerEngine, ReceivingWindow As PlacerMain, lv As ListView, ListItem As ListViewItem, Address As String)
        ' The address is checked through the "Windows" container before any shell call, so a
        ' missing path only shows a message box.
        Dim ct As Container = se.GetContainerType("Windows")
        If ct.GetAddressType(Address) = AddressType.NotFound Then
            MessageBox.Show("The address " + Address + " can't be found.")
            Return
        End If


        Dim hwnd As IntPtr
        ' The WPF window handle is zero until the window's source exists, so the window must
        ' already have been shown; it becomes the owner of the popup and of the invoked command.
        hwnd = New WindowInteropHelper(ReceivingWindow).Handle
        If ct.GetAddressType(Address) Then
            Dim deskTopFolder As IShellFolder = Nothing
            Try
                deskTopFolder = Me.GetDesktopFolder
            Catch ex As Exception
                Throw ex
            End Try
            ' A missing desktop folder ends the call silently.
            If deskTopFolder Is Nothing Then
                Return
            End If
            Dim pidlFolder As IntPtr = IntPtr.Zero
            Try
                ' We need to get the IDL of the folder that contains the item(s) so we can get a IShellFolder for that path.
                Dim cch As Integer = 0
                Dim pdwAttributes As Integer = 0
                Dim mfilePath As String = Address
                ' The address is cut to its parent, so "C:\a\b.txt" parses "C:\a". With one
                ' backslash, as in "C:\b.txt", the drive root "C:\" is parsed.
                If mfilePath.IndexOf("\") <> mfilePath.LastIndexOf("\") Then
                    mfilePath = GetParentFolder(mfilePath)
                Else
                    mfilePath = mfilePath.Substring(0, mfilePath.IndexOf("\") + 1)
                End If
                ' pidlFolder is owned by this method and is freed through Allocator on every later
                ' path, including the error returns below.
                deskTopFolder.ParseDisplayName(IntPtr.Zero, IntPtr.Zero, mfilePath, cch, pidlFolder, pdwAttributes)
            Catch ex As Exception
                Marshal.ReleaseComObject(deskTopFolder)
                Return
            End Try
            If pidlFolder <> IntPtr.Zero Then
                ' Get the IShellFolder for the folder that contains the item we're dealing with.
                ' We need the handle to bind to it...
                Dim item As IShellFolder = Nothing
                Try
                    ' Binding the absolute parent PIDL from the desktop yields the IShellFolder
                    ' whose child PIDLs the enumeration returns.
                    deskTopFolder.BindToObject(pidlFolder, IntPtr.Zero, IID_IShellFolder, item)
                Catch ex As Exception
                    Marshal.ReleaseComObject(deskTopFolder)
                    Allocator.Free(pidlFolder)
                    MessageBox.Show(Address)
                    Return
                End Try
                If Not item Is Nothing Then
                    Dim enumIdList As IEnumIDList = Nothing
                    Try
                        ' Hidden items are left out of the enumeration because
                        ' SHCONTF_INCLUDEHIDDEN is not passed, so a hidden target is never
                        ' reached.
                        item.EnumObjects(IntPtr.Zero, ESHCONTF.SHCONTF_FOLDERS Or ESHCONTF.SHCONTF_NONFOLDERS, enumIdList)
                    Catch ex As Exception
                        Marshal.ReleaseComObject(item)
                        Marshal.ReleaseComObject(deskTopFolder)
                        Allocator.Free(pidlFolder)
                        Return
                    End Try
                    If Not enumIdList Is Nothing Then
                        Dim celtFetched As Integer = 0
                        Dim rgelt As IntPtr = IntPtr.Zero
                        Dim hr As Integer = 0
                        Dim iListDone As Boolean = False
                        ' Each fetched child PIDL goes to GetContextMenu; the loop stops when that
                        ' call reports a name match or when the enumerator runs out.
                        While Not iListDone
                            hr = enumIdList.Next(1, rgelt, celtFetched)
                            If hr <> S_OK Then
                                ' Zeroing the pointer makes the Free below skip an item that was
                                ' never fetched.
                                rgelt = IntPtr.Zero

                                ' Force the exit of the loop...
                                iListDone = True
                            Else
                                If GetContextMenu(se, hwnd, lv, ListItem, Address, rgelt, item, ReceivingWindow, ct) Then
                                    iListDone = True
                                End If
                            End If

                            If rgelt <> IntPtr.Zero Then
                                ' GetContextMenu does not keep the child PIDL, so it is freed
                                ' after every iteration, matched or not.
                                Allocator.Free(rgelt)
                            End If
                        End While
                        Marshal.ReleaseComObject(enumIdList)
                    End If
                    Marshal.ReleaseComObject(item)
                End If
                Allocator.Free(pidlFolder)
            End If
            Marshal.ReleaseComObject(deskTopFolder)
        End If
    End Sub


    Private Function PathFromPidl(pidl As IntPtr) As String
        ' Capacity and maximum are both MAX_PATH, the size SHGetPathFromIDList writes into.
        Dim Path As New StringBuilder(MAX_PATH, MAX_PATH)

        Dim Result As Integer = SHGetPathFromIDList(pidl, Path)

        ' A zero result means the PIDL has no file system path, and an empty string is returned.
        If Result = 0 Then
            Return String.Empty
        Else
            Return Path.ToString()
        End If

    End Function

    ''' <summary>
    ''' Returns False when the PIDL's file name differs from File, and True once it matched, whether
    ''' or not the user chose a command; ShowShellMenu stops enumerating on True.
    ''' </summary>
    Public Function GetContextMenu(se As PlacerEngine, hReceivingWindow As IntPtr, lv As ListView, ListItem As ListViewItem, File As String, pidl As IntPtr, item As IShellFolder, Parent As PlacerMain, ContainerType As Container) As Boolean
        Dim iContextMenu As IContextMenu = Nothing
        Dim fontOrg As IntPtr
        ' The cursor position relative to Parent is converted to screen coordinates, the space
        ' TrackPopupMenu expects.
        Dim MousePosition As Point = Parent.PointToScreen(Mouse.GetPosition(Parent))

        Try
            Dim cPath As String = Me.PathFromPidl(pidl)
            ' Only file names are compared, case-insensitively, so "C:\a\B.TXT" matches "b.txt";
            ' an empty path from PathFromPidl matches only a File whose file name part is also
            ' empty.
            If Path.GetFileName(cPath).ToUpper = Path.GetFileName(File).ToUpper Then

                Dim pchEaten As Integer = 0
                Dim iContextMenuPtr As IntPtr = IntPtr.Zero
                Dim iContextMenuPtr2 As IntPtr = IntPtr.Zero
                Dim iContextMenuPtr3 As IntPtr = IntPtr.Zero
                ' pchEaten serves here as the in-out attribute flags; the returned raw pointer
                ' carries its own reference, released below.
                item.GetUIObjectOf(IntPtr.Zero, 1, pidl, IID_IContextMenu, pchEaten, iContextMenuPtr)
                iContextMenu = Marshal.GetTypedObjectForIUnknown(iContextMenuPtr, GetType(IContextMenu))
                ' Retrieve context menu handler interfaces
                Marshal.QueryInterface(iContextMenuPtr, IID_IContextMenu2, iContextMenuPtr2)
                Marshal.QueryInterface(iContextMenuPtr, IID_IContextMenu3, iContextMenuPtr3)
                ' The previous menu's handler interfaces are not kept for this one.
                cmIContextMenu2 = Nothing : cmIContextMenu3 = Nothing
                ' A zero pointer makes GetTypedObjectForIUnknown throw; the empty Catch keeps that
                ' from ending the menu, and a field not yet assigned stays Nothing.
                Try
                    cmIContextMenu2 = Marshal.GetTypedObjectForIUnknown(iContextMenuPtr2, GetType(IContextMenu2))
                    cmIContextMenu3 = Marshal.GetTypedObjectForIUnknown(iContextMenuPtr3, GetType(IContextMenu3))
                Catch exMsg As Exception
                End Try
                ' The typed objects hold their own references, so the raw pointers are released.
                Marshal.Release(iContextMenuPtr)
                If iContextMenuPtr2 <> IntPtr.Zero Then Marshal.Release(iContextMenuPtr2)
                If iContextMenuPtr3 <> IntPtr.Zero Then Marshal.Release(iContextMenuPtr3)

                If iContextMenu IsNot Nothing Then
                    Dim hPopupMenu As IntPtr = ShellContextMenu.CreatePopupMenu()
                    ''// Possible additional values: CMF_DVFILE | CMF_ITEMMENU | CMF_EXTENDEDVERBS | CMF_RECOMMENDEDONLY | CMF_OPTIMIZEFORINVOKE | CMF_INCLUDESTATIC
                    Dim extraFlags As CMF = CMF.EXTENDEDVERBS
                    ' Ids are numbered from CMD_FIRST (1) to &H7FFF, leaving 0 free so that a 0
                    ' from TrackPopupMenu means nothing was chosen; CANRENAME lets the handler add
                    ' a Rename item and EXTENDEDVERBS adds the verbs normally shown only with
                    ' Shift held.
                    iContextMenu.QueryContextMenu(hPopupMenu, 0, CMD_FIRST, &H7FFF, CMF.EXPLORE Or CMF.CANRENAME Or extraFlags)

                    '// Note: TPM_RETURNCMD is set so that the function returns the resulting menu id or 0 if user selects nothing
                    Dim iCommand As Integer = ShellContextMenu.TrackPopupMenu(hPopupMenu, TPM_RETURNCMD Or TPM_RIGHTBUTTON Or TPM_LEFTALIGN, CInt(Math.Round(MousePosition.X)), CInt(Math.Round(MousePosition.Y)), 0, hReceivingWindow, Nothing)

                    If iCommand <> 0 Then
                        ' The handler's rename and delete entries, told by their verbs, go to the
                        ' list's own rename and delete handling. Any other nonzero id is passed to
                        ' InvokeCommand.
                        Dim strVerb As String = GetCommandString(iContextMenu, CUInt(iCommand - CMD_FIRST), True)
                        If strVerb = "rename" Then
                            Call ListHelper.RenameSelected(Parent, lv)
                        Else
                            If strVerb = "delete" Then
                                Call ListHelper.DeleteSelected(Parent, lv, ContainerType)
                            Else
                                Dim Invoke As CMINVOKECOMMANDINFO = New CMINVOKECOMMANDINFO()
                                ' The handler checks cbSize to know which structure version it was
                                ' given.
                                Invoke.cbSize = Marshal.SizeOf(Invoke)
                                Invoke.hwnd = hReceivingWindow
                                ' TrackPopupMenu returns the id the menu was filled with, and
                                ' QueryContextMenu numbered those ids from CMD_FIRST (1), so
                                ' subtracting it gives the handler's own command offset. A
                                ' returned 5 is sent as offset 4. MAKEINTRESOURCE passes it as a
                                ' number in lpVerb, not as a verb string.
                                Invoke.lpVerb = CType(MAKEINTRESOURCE(iCommand - CMD_FIRST), IntPtr)
                                Invoke.lpParameters = IntPtr.Zero
                                Invoke.lpDirectory = IntPtr.Zero
                                ' Show state for any window the command opens.
                                Invoke.nShow = SW.SHOWNORMAL
                                iContextMenu.InvokeCommand(Invoke)
                            End If

                        End If
                    End If

                    DestroyMenu(hPopupMenu)
                    ' Clearing the variable keeps the Catch below from releasing the wrapper a
                    ' second time.
                    Marshal.ReleaseComObject(iContextMenu) : iContextMenu = Nothing

                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            If fontOrg <> IntPtr.Zero Then
                DeleteObject(fontOrg)
            End If

            ' On any error the handler wrapper is released before the exception is rethrown to
            ' ShowShellMenu.
            If iContextMenu IsNot Nothing Then
                Marshal.ReleaseComObject(iContextMenu)
            End If
            Throw ex
        End Try
    End Function

#End Region

#Region "Commands"

    ''// WIDE character version
    Public Function GetCommandString(iContextMenu As IContextMenu, idcmd As UInteger, executeString As Boolean) As String
        ' A handler that answers only the ANSI request returns nothing for the wide one, so its
        ' empty result leads to the ANSI call below.
        Dim value As String = GetCommandStringW(iContextMenu, idcmd, executeString)

        ''// Fall back to ANSI
        If String.IsNullOrEmpty(value) Then
            value = GetCommandStringA(iContextMenu, idcmd, executeString)
        End If

        Return value
    End Function

    Public Function GetCommandStringA(iContextMenu As IContextMenu, idcmd As UInteger, executeString As Boolean) As String
        Dim value As String = String.Empty

        ' 256 bytes; for the ANSI request cch counts characters, which here equal bytes, so the
        ' full length is passed.
        Dim helpstring(255) As Byte
        Dim verb As GCS
        If executeString Then
            verb = GCS.VERBA
        Else
            verb = GCS.HELPTEXTA
        End If
        iContextMenu.GetCommandString(idcmd, verb, 0, helpstring, helpstring.Length)

        Dim i As Integer = 0
        ' Stops at the first zero byte; with no zero in all 256 bytes i ends at 256 and the value
        ' stays empty.
        While i < helpstring.Length AndAlso helpstring(i) <> 0
            i += 1
        End While

        If i < helpstring.Length Then
            value = Encoding.[Default].GetString(helpstring, 0, i)
        End If
        Return value
    End Function

    Public Function GetCommandStringW(iContextMenu As IContextMenu, idcmd As UInteger, executeString As Boolean) As String
        Dim value As String = String.Empty

        ' Same 256 bytes, but cch counts two-byte characters, so 128 is passed.
        Dim helpstring(255) As Byte
        Dim verb As GCS
        If executeString Then
            verb = GCS.VERBW
        Else
            verb = GCS.HELPTEXTW
        End If
        iContextMenu.GetCommandString(idcmd, verb, 0, helpstring, helpstring.Length \ 2)

        Dim i As Integer = 0
        ' Steps two bytes at a time and stops at a zero pair on an even offset: "open" fills bytes
        ' 0 to 7, the pair at 8 and 9 is zero, i ends at 8 and four characters are decoded. With
        ' no zero pair i reaches 256 and the value stays empty.
        While i < helpstring.Length - 1 AndAlso (helpstring(i) <> 0 OrElse helpstring(i + 1) <> 0)
            i += 2
        End While

        If i < helpstring.Length - 1 Then
            value = Encoding.Unicode.GetString(helpstring, 0, i)
        End If
        Return value
    End Function

#End Region

    ''' <summary>
    ''' Meant to receive the owner window's messages while the popup from GetContextMenu is open;
    ''' handler-built submenus are filled and drawn only when their messages reach the handler
    ''' through this method.
    ''' </summary>
    Public Sub MenuInput(Msg As Integer, WParam As IntPtr, lParam As IntPtr)
        ' Update the menu item text when the user selects a new menu item. 
        ' Available flags may vary from shell extension to shell extension.
        If cmIContextMenu1 IsNot Nothing And (Msg = WM.MENUSELECT AndAlso ((HiWord(WParam) And MFT.SEPARATOR) = 0) AndAlso ((HiWord(WParam) And MFT.POPUP) = 0)) Then
            Dim menutext As String = String.Empty
            ' Do something custom
            If LoWord(WParam) = CMD_CUSTOM.ExpandCollapse Then
                menutext = "Expands or collapses the current selected item"
            Else
                ' Update menu item text for default shell menu items
                menutext = Me.GetCommandString(cmIContextMenu1, LoWord(WParam) - CMD_FIRST, False)
            End If
        End If

        ' Draw, measure and popup-init messages go to IContextMenu2; an S_OK reply means the
        ' handler consumed the message.
        If Not cmIContextMenu2 Is Nothing AndAlso (WM.DRAWITEM = Msg OrElse WM.MEASUREITEM = Msg OrElse WM.INITMENUPOPUP = Msg) Then
            If cmIContextMenu2.HandleMenuMsg(Msg, WParam, lParam) = S_OK Then
                Return
            End If
        End If

        ' WM_MENUCHAR needs IContextMenu3, whose HandleMenuMsg2 can produce a result; none is read
        ' back here because IntPtr.Zero is passed.
        If Not cmIContextMenu3 Is Nothing AndAlso WM.MENUCHAR = Msg Then
            If cmIContextMenu3.HandleMenuMsg2(Msg, WParam, lParam, IntPtr.Zero) = S_OK Then
                Return
            End If
        End If
    End Sub


End Class
End Namespace
