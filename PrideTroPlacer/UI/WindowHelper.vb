Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media

Namespace UI

    ''' <summary>
    ''' Window chores shared by PlacerMain, PlacerSettings and About.
    ''' </summary>
    Public Module WindowHelper

        <StructLayout(LayoutKind.Sequential)>
        Private Structure MARGINS
            Public Left, Right, Top, Bottom As Integer
        End Structure

        Private Declare Function DwmIsCompositionEnabled Lib "dwmapi.dll" (ByRef pfEnabled As Boolean) As Integer
        Private Declare Function DwmExtendFrameIntoClientArea Lib "dwmapi.dll" (ByVal hWnd As IntPtr, ByRef pMarInset As MARGINS) As Integer

        ''' <summary>
        ''' The line break ShowMulti inserts: CR LF, as TxtGridResized looks for the CR.
        ''' </summary>
        Public ReadOnly WindowsBreak As String = ChrW(13) & ChrW(10)

        Public Function VisibilityCollapsed(ByVal IsVisible As Boolean) As Visibility
            If IsVisible Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Function

        ''' <summary>
        ''' True while the window has been shown and loaded and has not been closed; a window that
        ''' OpenWindow has only just shown is not open yet.
        ''' </summary>
        Public Function IsWindowOpen(ByVal win As Window) As Boolean
            If win Is Nothing Then Return False
            Return win.IsLoaded AndAlso Application.Current.Windows.Cast(Of Window).Contains(win)
        End Function

        ''' <summary>
        ''' Makes and shows the window of that name ("Settings" or "About"), owned by Parent, unless
        ''' the one in win is still open; returns the window either way.
        ''' </summary>
        Public Function OpenWindow(ByRef win As Window, ByVal Name As String, ByVal Parent As PlacerMain, ByVal IsModal As Boolean) As Window
            If Not IsWindowOpen(win) Then
                Select Case Name
                    Case "Settings"
                        win = New PlacerSettings(Parent)
                    Case "About"
                        win = New About(Parent)
                End Select
                win.Owner = Parent
                If IsModal Then
                    win.ShowDialog()
                Else
                    win.Show()
                End If
            End If
            Return win
        End Function

        ''' <summary>
        ''' Opens a file, a folder or a web address with the program the shell has for it.
        ''' </summary>
        Public Sub OpenPage(ByVal Address As String)
            Try
                Process.Start(New ProcessStartInfo(Address) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show(ex.Message, Address)
            End Try
        End Sub

        ''' <summary>
        ''' True where desktop composition (Aero glass) is on.
        ''' </summary>
        Public Function IsAero() As Boolean
            Dim boolEnabled As Boolean = False
            Try
                DwmIsCompositionEnabled(boolEnabled)
            Catch
            End Try
            Return boolEnabled
        End Function

        ''' <summary>
        ''' Where composition is on and SheetOfGlass is set, hides the window's own background and
        ''' extends the glass frame over the whole window. Without it the window keeps its painted
        ''' background, as a transparent window with no glass behind it is drawn black.
        ''' </summary>
        Public Sub RemoveBackground(ByVal win As Window, ByVal SheetOfGlass As Boolean)
            If Not IsAero() Then Exit Sub
            Dim hwnd As IntPtr = New WindowInteropHelper(win).Handle
            If SheetOfGlass Then
                win.Background = Brushes.Transparent
                HwndSource.FromHwnd(hwnd).CompositionTarget.BackgroundColor = Colors.Transparent
                Dim m As New MARGINS With {.Left = -1, .Right = -1, .Top = -1, .Bottom = -1}
                DwmExtendFrameIntoClientArea(hwnd, m)
            End If
        End Sub

        ''' <summary>
        ''' A double click on the window's chrome maximizes it, or restores it when maximized.
        ''' </summary>
        Public Sub DblClick(ByVal win As Window)
            If win.WindowState = WindowState.Maximized Then
                win.WindowState = WindowState.Normal
            Else
                win.WindowState = WindowState.Maximized
            End If
        End Sub

        ''' <summary>
        ''' Drags the window from any point of its body, as it has no usable title bar there.
        ''' </summary>
        Public Sub NonRectangularWindowDragMove(ByVal win As Window)
            If Input.Mouse.LeftButton = Input.MouseButtonState.Pressed And win.WindowState = WindowState.Normal Then
                Try
                    win.DragMove()
                Catch ex As InvalidOperationException
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The first visual child of type T with that name, searched depth first, or Nothing.
        ''' </summary>
        Public Function FindVisualChildByName(Of T As FrameworkElement)(ByVal Parent As DependencyObject, ByVal Name As String) As T
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(Parent) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(Parent, i)
                If TypeOf child Is T AndAlso CType(child, T).Name = Name Then Return child
                Dim found As T = FindVisualChildByName(Of T)(child, Name)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

    End Module

End Namespace
