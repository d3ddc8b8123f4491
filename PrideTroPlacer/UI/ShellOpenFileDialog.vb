' Shows the Win32 open-file dialog from its constructor and uses a hook procedure so the user can
' pick files or folders, collecting the chosen full paths in Address. The constructor fills an
' OpenFileName record with buffers, a null-separated filter string from SetFilter, the hook
' pointer and flags, then calls GetOpenFileName, which does not return until the dialog closes.
' While the dialog runs, HookProc relabels controls at start-up, rebuilds the path list on every
' selection change, and sets boolSel on confirmation or when a folder is detected. When the dialog
' is destroyed without boolSel set, HookProc empties the list, so Address is only meaningful after
' the constructor returns. The window handle and hook delegate are Shared fields, so every
' instance overwrites the same ones.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Interop

Namespace UI
    ''' <summary>
    ''' Pairs the text shown in the dialog's type box with its wildcard pattern; both values are
    ''' fixed at construction and only read by SetFilter.
    ''' </summary>
    Public Class FilterEntry

        Public ReadOnly Property Display() As String
            Get
                Return strDisplay
            End Get
        End Property
        Private strDisplay As String

        Public ReadOnly Property Extension() As String
            Get
                Return strExtension
            End Get
        End Property
        Private strExtension As String

        Public Sub New(display As String, ByVal [extension] As String)
            strDisplay = display
            strExtension = [extension]
        End Sub
    End Class

    Public Class ShellOpenFileDialog
#Region "enum"

        ''' <summary>
        ''' Dialog control IDs passed as wParam with CDM_HIDECONTROL and CDM_SETCONTROLTEXT to
        ''' choose which control is hidden or relabelled.
        ''' </summary>
        Friend Class CommonDlgId
            Public Const IDFILENAMEVALUE As Integer = &H480
            ' Name Of File Text 
            Public Const IDREADONLY As Integer = &H410
            ' ReadOnly Check Box

            Public Const IDFILETYPE As Integer = &H470
            ' FileType 
            Public Const IDFILETYPELABEL As Integer = &H441
            Public Const IDFILENAMELABEL As Integer = &H442
        End Class

        Friend Class CommonDlgMessage
            ''' <summary>
            ''' Constants may refer to ones declared later, so this evaluates to &amp;H400 + 100 =
            ''' &amp;H464, giving CDM_GETSPEC &amp;H464, CDM_GETFILEPATH &amp;H465,
            ''' CDM_SETCONTROLTEXT &amp;H468 and CDM_HIDECONTROL &amp;H469.
            ''' </summary>
            Private Const CDM_FIRST As UInteger = (WM_USER + 100)

            Private Const WM_USER As UInteger = &H400
            Public Const WM_SYSCOMMAND As UInteger = &H112

            Public Const SC_CLOSE As UInteger = &HF060

            Public Const CDM_GETFILEPATH As UInteger = (CommonDlgMessage.CDM_FIRST + &H1)
            Public Const CDM_GETSPEC As UInteger = (CommonDlgMessage.CDM_FIRST + &H0)
            Public Const CDM_SETCONTROLTEXT As UInteger = CDM_FIRST + &H4
            Public Const CDM_HIDECONTROL As UInteger = CDM_FIRST + 5
        End Class

        Private Enum OpenFileNameEvents
            WM_USER = &H400
            WM_NOTIFY = &H4E
            WM_DESTROY = &H2

            ''' <summary>
            ''' The negative codes are compared with NMHDR.Code inside WM_NOTIFY, while CDN_INITDONE
            ''' is compared directly with the hook's msg argument.
            ''' </summary>
            CDN_FIRST = -601
            CDN_SELCHANGE = -602
            CDN_FOLDERCHANGE = -603
            CDN_INITDONE = &H110
            CDN_FILEOK = -606
        End Enum

#Region " FIELDS "

        <Flags()>
        Private Enum OpenFileNameFlags
            OFN_ALLOWMULTISELECT = &H200
            OFN_CREATEPROMPT = &H2000
            OFN_DONTADDTORECENT = &H2000000
            OFN_ENABLEHOOK = &H20
            OFN_ENABLEINCLUDENOTIFY = &H400000
            OFN_ENABLESIZING = &H800000
            OFN_ENABLETEMPLATE = &H40
            OFN_ENABLETEMPLATEHANDLE = &H80
            OFN_EXPLORER = &H80000
            OFN_EXTENSIONDIFFERENT = &H400
            OFN_FILEMUSTEXIST = &H1000
            OFN_FORCESHOWHIDDEN = &H10000000
            OFN_HIDEREADONLY = &H4
            OFN_LONGNAMES = &H200000
            OFN_NOCHANGEDIR = &H8
            OFN_NODEREFERENCELINKS = &H100000
            OFN_NOLONGNAMES = &H40000
            OFN_NONETWORKBUTTON = &H20000
            OFN_NOREADONLYRETURN = &H8000
            OFN_NOTESTFILECREATE = &H10000
            OFN_NOVALIDATE = &H100
            OFN_OVERWRITEPROMPT = &H2
            OFN_PATHMUSTEXIST = &H800
            OFN_READONLY = &H1
            OFN_SHAREAWARE = &H4000
            OFN_SHAREFALLTHROUGH = 2
            OFN_SHARENOWARN = 1
            OFN_SHAREWARN = 0
            OFN_SHOWHELP = &H10
            ''' <summary>
            ''' Not a flag: it serves as the 260-character size for the file buffer and the path
            ''' queries.
            ''' </summary>
            OFS_MAXPATHNAME = 260

            OFN_EX_NOPLACESBAR = &H10000001
        End Enum
#End Region

#Region " Structures  "

        ''' <summary>
        ''' Declared as a class so it marshals as a pointer to the native record; field order must
        ''' match the native layout, and structSize tells the dialog how large the record is.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
        Private Class OpenFileName
            Friend structSize As Integer
            Friend owner As IntPtr
            Friend instance As IntPtr
            Friend filter As String
            Friend customFilter As String
            Friend maxCustFilter As Integer
            Friend filterIndex As Integer
            Friend [file] As String
            Friend maxFile As Integer
            Friend fileTitle As String
            Friend maxFileTitle As Integer
            Friend initialDir As String
            Friend title As String
            Friend flags As Integer
            Friend fileOffset As Short
            Friend fileExtension As Short
            Friend defExt As String
            Friend custData As IntPtr
            Friend hook As IntPtr
            Friend templateName As String
            Friend pvReserved As Integer
            Friend dwReserved As Integer
            Friend FlagsEx As Integer
        End Class

#End Region

#Region " Unmanaged Methods "

        Private NotInheritable Class NativeMethods
            Private Sub New()
            End Sub
            ''' <summary>
            ''' In and Out let the dialog's writes to the buffers and flags come back into the
            ''' managed object.
            ''' </summary>
            <DllImport("comdlg32.dll", CharSet:=CharSet.Auto)>
            Public Shared Function GetOpenFileName(<[In](), Out()> ByVal ofn As OpenFileName) As Boolean
            End Function

            <DllImport("comdlg32.dll", CharSet:=CharSet.Auto)>
            Public Shared Function GetSaveFileName(<[In](), Out()> ByVal ofn As OpenFileName) As Boolean
            End Function

            <DllImport("User32.dll", CharSet:=CharSet.Auto)>
            Public Shared Function PostMessage(hWnd As IntPtr, msg As UInteger, wParam As Integer, lParam As Integer) As UInteger
            End Function

            <DllImport("User32.dll", CharSet:=CharSet.Auto)>
            Public Shared Function SendMessage(hWnd As IntPtr, msg As UInteger, wParam As UInteger, buffer As StringBuilder) As UInteger
            End Function

            <DllImport("User32.dll", CharSet:=CharSet.Auto)>
            Public Shared Function GetParent(hWnd As IntPtr) As IntPtr
            End Function

        End Class

#End Region

#End Region

        ' Construct & Destruct
#Region "Methods"

        ''' <summary>
        ''' Each entry adds display, null, pattern, null; two entries give "All documents and
        ''' folders\0*.*\0Saved searches only\0*.rf\0", and the terminator added when the string is
        ''' marshaled supplies the final null the list format needs.
        ''' </summary>
        Private Function SetFilter() As String
            Dim builder As New StringBuilder()

            For Each item As FilterEntry In Me.filter
                builder.AppendFormat("{0}" & ChrW(0) & "{1}" & ChrW(0), item.Display, item.Extension)
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Created at field initialisation, before the constructor body fills it in.
        ''' </summary>
        Private ofn As New OpenFileName()
        Private filter As New List(Of FilterEntry)()

        ''' <summary>
        ''' Holds the names taken from the file-name box, which HookProc splits into separate paths.
        ''' </summary>
        Private strContent As String = ""
        Private lstrAddress As New List(Of String)()

        ''' <summary>
        ''' Returns the live list that HookProc rewrites; it is empty after a cancel that saw no
        ''' confirmation or folder detection.
        ''' </summary>
        Public ReadOnly Property Address() As List(Of String)
            Get
                Return lstrAddress
            End Get
        End Property

        ''' <summary>
        ''' Declare variable for the pointer to the handle of the common
        ''' dialog box for use with CDM_HIDECONTROL and other custom messages.
        ''' </summary>
        Private Shared pWindow As IntPtr

        ''' <summary>
        ''' KeepAliveDelegate is used to avoid CallbackOnCollectedDelegate in CallBack
        ''' </summary>
        Private Shared KeepAliveDelegate As HookProcDelegate

        ''' <summary>
        ''' Blocks until the dialog closes; Folder is only read, as the starting directory.
        ''' </summary>
        Public Sub New(ByVal owner As Window, ByRef Folder As String)
            ' Get handle to main window

            Dim hWnd As IntPtr = New WindowInteropHelper(owner).Handle
            ' Set public handle to main window
            pWindow = hWnd


            filter.Add(New FilterEntry("All documents and folders", "*.*"))
            filter.Add(New FilterEntry("Saved searches only", "*.rf"))

            ' Must be set before the call, because the dialog checks the record size.
            ofn.structSize = Marshal.SizeOf(ofn)

            ' The buffer holds OFS_MAXPATHNAME (260) characters. maxFile must equal this buffer
            ' length.
            ofn.[file] = New String(New Char(OpenFileNameFlags.OFS_MAXPATHNAME - 1) {})
            ofn.title = "Open"
            ofn.maxFile = ofn.[file].Length

            ' A 100-character buffer for the bare file title, with maxFileTitle matching its
            ' length.
            ofn.fileTitle = New String(New Char(99) {})
            ofn.maxFileTitle = ofn.fileTitle.Length

            ofn.initialDir = Folder
            ofn.filter = SetFilter()

            ' Keep Delegate in a static variable to avoid CallbackOnCollectedDelegate
            KeepAliveDelegate = New HookProcDelegate(AddressOf HookProc)
            ' The function pointer stays valid only while the delegate is referenced; the Shared
            ' field keeps the most recent one alive.
            ofn.hook = Marshal.GetFunctionPointerForDelegate(KeepAliveDelegate)

            ' OFN_ENABLEHOOK makes the dialog call HookProc, and OFN_EXPLORER is needed for the CDN_
            ' notifications it handles.
            ofn.flags = OpenFileNameFlags.OFN_FORCESHOWHIDDEN Or OpenFileNameFlags.OFN_ENABLESIZING Or _
                OpenFileNameFlags.OFN_NODEREFERENCELINKS Or OpenFileNameFlags.OFN_EXPLORER Or _
                OpenFileNameFlags.OFN_ALLOWMULTISELECT Or OpenFileNameFlags.OFN_NOVALIDATE Or _
                OpenFileNameFlags.OFN_ENABLEHOOK

            ' Giving an owner makes the dialog modal to that window.
            ofn.owner = pWindow

            ' The Boolean result is ignored; callers learn the outcome only through Address.
            NativeMethods.GetOpenFileName(ofn)
        End Sub

        Private boolOpen As Boolean
        Private boolSel As Boolean = False
        ''' <summary>
        ''' Runs on the dialog's thread for each message sent to the hook's child dialog; returning
        ''' zero leaves default processing in place.
        ''' </summary>
        Private Function HookProc(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
            ' With OFN_EXPLORER the hook gets a child window, so CDM messages go to its parent,
            ' the dialog itself.
            Dim Parent As IntPtr = NativeMethods.GetParent(hWnd)

            If msg = OpenFileNameEvents.CDN_INITDONE Then
                NativeMethods.SendMessage(Parent, CommonDlgMessage.CDM_HIDECONTROL, CommonDlgId.IDREADONLY, Nothing)
                NativeMethods.SendMessage(Parent, CommonDlgMessage.CDM_SETCONTROLTEXT, CommonDlgId.IDFILENAMELABEL, New StringBuilder("File or Folders:"))
                ' IDFILETYPELABEL
                NativeMethods.SendMessage(Parent, CommonDlgMessage.CDM_SETCONTROLTEXT, CommonDlgId.IDFILETYPELABEL, New StringBuilder("Type:"))
            End If

            ' On a cancel, boolSel is still False unless a folder was detected, so the list built
            ' during selection changes is discarded.
            If msg = OpenFileNameEvents.WM_DESTROY Then
                If Not boolSel Then
                    Me.lstrAddress.Clear()
                End If
            End If

            If msg = OpenFileNameEvents.WM_NOTIFY Then
                Dim ptr As IntPtr = lParam

                Dim NotifyHeader As NMHDR

                ' [System.AccessViolationException] = {"试图读取或写入受保护的内存。这通常指示其他内存已损坏。"}
                ' 只是偶尔
                NotifyHeader = DirectCast(Marshal.PtrToStructure(ptr, GetType(NMHDR)), NMHDR)

                ' Marks a confirmed choice so WM_DESTROY keeps the list; returning zero lets the
                ' dialog close.
                If NotifyHeader.Code = OpenFileNameEvents.CDN_FILEOK Then
                    boolSel = True
                    Return IntPtr.Zero
                Else
                    If NotifyHeader.Code = OpenFileNameEvents.CDN_SELCHANGE Then
                        Dim builder As New StringBuilder(OpenFileNameFlags.OFS_MAXPATHNAME)
                        ' CDM_GETSPEC returns the text of the file-name box, such as quoted names
                        ' when several files are selected.
                        Dim len As UInteger = NativeMethods.SendMessage(Parent, CommonDlgMessage.CDM_GETSPEC, OpenFileNameFlags.OFS_MAXPATHNAME, builder)
                        ' Selected file changed (returns just file, not folder)
                        Dim strSpec As String = builder.ToString()

                        ' The same builder is reused, so its contents are replaced by the full
                        ' path.
                        len = NativeMethods.SendMessage(Parent, CommonDlgMessage.CDM_GETFILEPATH, OpenFileNameFlags.OFS_MAXPATHNAME, builder)
                        ' Selected file changed (returns entire pathname)
                        Dim str As String = builder.ToString()
                        Dim strFile As String

                        ' If No Pick.
                        If str <> "" Then
                            ' For "C:\Docs\a.txt", strFile becomes "a.txt" and strPath becomes
                            ' "C:\Docs".
                            strFile = str.Substring(str.LastIndexOf("\") + 1)
                            Dim strPath As String = ""

                            If (str.LastIndexOf("\") > -1) Then
                                strPath = str.Substring(0, str.LastIndexOf("\"))
                            End If

                            ' When the last folder in strPath repeats strFile, as with
                            ' "C:\Docs\Sub\Sub", strPath drops to "C:\Docs" and the selection
                            ' counts as chosen even without CDN_FILEOK.
                            If strPath.Substring(strPath.LastIndexOf("\") + 1) = strFile Then
                                strPath = strPath.Substring(0, strPath.LastIndexOf("\"))
                                boolSel = True
                            End If

                            ' If the box text lacks the selected name, the name is written into
                            ' the box and used alone; otherwise the box text is kept for
                            ' splitting.
                            If strSpec.IndexOf(strFile) = -1 Then
                                builder = New StringBuilder(strFile)
                                len = NativeMethods.SendMessage(Parent, CommonDlgMessage.CDM_SETCONTROLTEXT, CommonDlgId.IDFILENAMEVALUE, builder)

                                Me.strContent = strFile
                            Else
                                Me.strContent = strSpec
                            End If


                            Dim ArrString() As String
                            ' For "a.txt" "b.txt" in quotes, replacing the separator gives one
                            ' string split at ";", the quotes are stripped, and each name becomes
                            ' strPath & "\" & name.
                            ArrString = Me.strContent.Replace(""" """, ";").Split(";"c)
                            lstrAddress.Clear()
                            For i As Integer = 0 To ArrString.Length - 1
                                ArrString(i) = ArrString(i).Replace("""", "")
                                lstrAddress.Add(strPath & "\" & ArrString(i))
                            Next
                        End If
                    End If
                End If
            End If

            Return IntPtr.Zero
        End Function

        ''' <summary>
        ''' The signature matches the hook procedure the dialog calls through ofn.hook.
        ''' </summary>
        Private Delegate Function HookProcDelegate(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As IntPtr
#End Region

        ''' <summary>
        ''' Sequential layout matching the native notification header: sender window, sender ID,
        ''' then the notification code read by HookProc.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure NMHDR
            Public HwndFrom As IntPtr
            Public IdFrom As IntPtr
            Public Code As Integer
        End Structure

    End Class

End Namespace
