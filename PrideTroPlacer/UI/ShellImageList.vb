Imports System.Runtime.InteropServices

Namespace UI

    ''' <summary>
    ''' The shell's system image list, which holds the icons Explorer shows for files and folders.
    ''' ImageListSize's values are the shell's list numbers (large 0, small 1, extra large 2).
    ''' </summary>
    Public Class ShellImageList

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
        Private Structure SHFILEINFO
            Public hIcon As IntPtr
            Public iIcon As Integer
            Public dwAttributes As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
        End Structure

        Private Const SHGFI_SYSICONINDEX As Integer = &H4000
        Private Const SHGFI_OVERLAYINDEX As Integer = &H40
        Private Shared IID_IImageList As New Guid("46EB5926-582E-4017-9FDF-E8998DAA0950")

        Private Declare Auto Function SHGetFileInfo Lib "shell32.dll" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
        Private Declare Function SHGetImageList Lib "shell32.dll" (ByVal iImageList As Integer, ByRef riid As Guid, ByRef ppv As IntPtr) As Integer
        Private Declare Function ImageList_GetIcon Lib "comctl32.dll" (ByVal himl As IntPtr, ByVal i As Integer, ByVal flags As Integer) As IntPtr
        Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

        ''' <summary>
        ''' Size is the size the program starts with. The shell keeps one list per size, so GetIcon
        ''' asks for the size of each call and nothing is kept here.
        ''' </summary>
        Public Sub New(ByVal Size As ImageListSize)
        End Sub

        ''' <summary>
        ''' The icon of the file or folder at Path at that size; with ShowOverlays the shell's
        ''' overlay (a shortcut arrow, for one) is drawn on it.
        ''' </summary>
        Public Function GetIcon(ByVal Path As String, ByVal Size As ImageListSize, ByVal ShowOverlays As Boolean) As System.Drawing.Icon
            Dim shfi As New SHFILEINFO
            Dim intFlags As Integer = SHGFI_SYSICONINDEX
            If ShowOverlays Then intFlags = intFlags Or SHGFI_OVERLAYINDEX
            SHGetFileInfo(Path, 0, shfi, Marshal.SizeOf(shfi), intFlags)
            Dim himl As IntPtr
            SHGetImageList(CInt(Size), IID_IImageList, himl)
            Dim intDraw As Integer = ImageListDrawItemConstants.ILD_TRANSPARENT
            ' The overlay index sits in the top byte of the icon index.
            If ShowOverlays Then intDraw = intDraw Or ((shfi.iIcon >> 24) << 8)
            Dim hIcon As IntPtr = ImageList_GetIcon(himl, shfi.iIcon And &HFFFFFF, intDraw)
            Dim icn As System.Drawing.Icon = CType(System.Drawing.Icon.FromHandle(hIcon).Clone, System.Drawing.Icon)
            DestroyIcon(hIcon)
            Return icn
        End Function

    End Class

End Namespace
