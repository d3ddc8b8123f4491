' A WPF Grid that, on initialization, moves its own children into a centre cell and surrounds them
' with eight transparent handle grids along the edges and corners, which the user drags to resize
' the hosting window. Initialized builds three row grids (top, middle, bottom) of three columns
' each and keeps the handles in ga. Loaded looks up the owning Window, which the mouse handlers
' use, so dragging works only after Loaded. Pressing the left button on a handle captures the
' mouse and sets the resizing flag, moving then changes the window's size or position, and
' releasing clears the flag and capture.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.ComponentModel

Namespace UI.Decorators
Public Class Resize
    Inherits Grid

#Region "Properties"
    ''' <summary>
    ''' Set by ResizeStart and cleared by ResizeEnd; ResizeWorker ignores mouse moves unless it is
    ''' True.
    ''' </summary>
    Private boolResizing As Boolean

    ''' <summary>
    ''' Edge sizes; before Initialized runs, ga(0) is Nothing, so the setter only stores the value,
    ''' which Initialized then uses for the row heights and column widths.
    ''' </summary>
    Private th As Thickness
    <Browsable(True)> _
    <Category("Layout")> _
    Public Property BorderThickness() As Thickness
        Get
            Return th
        End Get
        Set(ByVal Value As Thickness)
            th = Value
            If ga(0) IsNot Nothing Then
                ga(0).Width = th.Left
                ga(0).Height = th.Top
                ga(1).Height = th.Top
                ga(2).Width = th.Right
                ga(2).Height = th.Top
                ga(3).Width = th.Left
                ga(4).Width = th.Right
                ga(5).Width = th.Left
                ga(5).Height = th.Bottom
                ga(6).Height = th.Bottom
                ga(7).Width = th.Right
                ga(7).Height = th.Bottom
            End If
        End Set
    End Property

    Private w As Window
    ''' <summary>
    ''' Eight handles, indices 0 to 7: top-left, top, top-right, left, right, bottom-left, bottom,
    ''' bottom-right.
    ''' </summary>
    Private ga(7) As Grid

    Public ReadOnly Property Resizing() As Boolean
        Get
            Return boolResizing
        End Get
    End Property
#End Region

#Region "Initialization"
    Private Sub Resize_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized

        'do weird stuff with grid on for the window edges and corners
        Dim gt As New Grid
        ' Each column index comes from the row grid's child count, so these calls must stay in
        ' left-to-right order.
        AddColumn(gt, 0, "rgTl", New GridLength(th.Left), Cursors.SizeNWSE) 'topleft
        ' Nothing leaves the column at its default width, so the middle column takes the remaining
        ' space.
        AddColumn(gt, 1, "rgT", Nothing, Cursors.SizeNS) 'top
        AddColumn(gt, 2, "rgTr", New GridLength(th.Right), Cursors.SizeNESW) 'topright

        Dim gm As New Grid
        AddColumn(gm, 3, "rgL", New GridLength(th.Left), Cursors.SizeWE) 'left
        ' Index -1 marks the content cell, which takes this grid's original children instead of
        ' becoming a handle.
        AddColumn(gm, -1, "gContent", Nothing, Nothing) 'content
        AddColumn(gm, 4, "rgR", New GridLength(th.Right), Cursors.SizeWE) 'right

        Dim gb As New Grid
        AddColumn(gb, 5, "rgBl", New GridLength(th.Left), Cursors.SizeNESW) 'bottomleft
        AddColumn(gb, 6, "rgB", Nothing, Cursors.SizeNS) 'bottom
        AddColumn(gb, 7, "rgBr", New GridLength(th.Right), Cursors.SizeNWSE) 'bottomright

        ' The rows are added only after the content cell has been filled, since AddContentToGrid
        ' moves every current child of this grid and would otherwise also move the row grids.
        AddRow(gt, New GridLength(th.Top))
        AddRow(gm, Nothing)
        AddRow(gb, New GridLength(th.Bottom))
    End Sub
    Private Sub Resize_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' w stays Nothing until Loaded runs.
        w = Window.GetWindow(Parent)
    End Sub
#End Region

#Region "Supporting Subs (Add Window Resizing Logic)"
    Private Sub AddColumn(ByRef g As Grid, ByVal GridIndex As Integer, ByVal Name As String, ByVal Width As GridLength, ByVal MouseCursor As Cursor)
        Dim c As New ColumnDefinition
        If Width <> Nothing Then
            c.Width = Width
        End If
        g.ColumnDefinitions.Add(c)

        If GridIndex = -1 Then
            Dim gt As New Grid
            AddContentToGrid(gt)
            Grid.SetColumn(gt, g.Children.Count)
            g.Children.Add(gt)
        Else
            ga(GridIndex) = New Grid
            ga(GridIndex).Name = Name
            ga(GridIndex).Background = Brushes.Transparent
            If MouseCursor IsNot Nothing Then
                ga(GridIndex).Cursor = MouseCursor
            End If
            Grid.SetColumn(ga(GridIndex), g.Children.Count)
            g.Children.Add(ga(GridIndex))
            AddResizeHandle(ga(GridIndex))
        End If

    End Sub
    ''' <summary>
    ''' Children are copied to an array first, because removing them while indexing Children would
    ''' shift the indices; with no children the array is empty and nothing moves.
    ''' </summary>
    Private Sub AddContentToGrid(ByRef g As Grid)
        Dim ui(Children.Count - 1) As UIElement

        For i = 0 To Children.Count - 1
            ui(i) = Children(i)
        Next
        For i = 0 To ui.Length - 1
            Children.Remove(ui(i))
        Next
        For i = 0 To ui.Length - 1
            g.Children.Add(ui(i))
        Next
    End Sub
    Private Sub AddRow(ByVal gc As Grid, ByVal Height As GridLength)
        Dim r As New RowDefinition
        If Height <> Nothing Then
            r.Height = Height
        End If
        RowDefinitions.Add(r)
        ' The row index also comes from the child count, giving 0, 1 and 2 in call order.
        Grid.SetRow(gc, Children.Count)
        Children.Add(gc)
    End Sub
    Private Sub AddResizeHandle(ByVal gridResizeHandle As Grid)
        AddHandler gridResizeHandle.MouseLeftButtonDown, AddressOf ResizeStart
        AddHandler gridResizeHandle.MouseLeftButtonUp, AddressOf ResizeEnd
        AddHandler gridResizeHandle.MouseMove, AddressOf ResizeWorker
    End Sub
    Private Sub ResizeStart(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim g As Grid = sender
        boolResizing = True
        g.CaptureMouse()
    End Sub
    Private Sub ResizeEnd(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim g As Grid = sender
        boolResizing = False
        g.ReleaseMouseCapture()
    End Sub
    Private Sub ResizeWorker(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If boolResizing = True Then
            Dim gn As String = CType(sender, Grid).Name
            ' Positions are relative to this grid; for the right and bottom handles the pointer
            ' offset becomes the new size directly.
            Dim nx As Double = e.GetPosition(Me).X
            Dim ny As Double = e.GetPosition(Me).Y

            Dim l, t, c, r As Double

            ' A zero coordinate skips that axis entirely.
            If nx <> 0 Then
                If gn = "rgTr" Or gn = "rgR" Or gn = "rgBr" Then
                    If nx < w.MinWidth Then
                        w.Width = w.MinWidth
                    Else
                        w.Width = nx
                    End If
                End If
                ' Left handles move the left edge while keeping the right edge fixed. With Left
                ' 100, Width 400, MinWidth 200: nx = -30 gives c = 70, r = 430, so the window
                ' grows and moves left. With nx = 250, r = 150 falls below 200, so r becomes 200
                ' and c = 300, keeping the right edge at 500.
                If gn = "rgTl" Or gn = "rgL" Or gn = "rgBl" Then
                    l = w.Left
                    t = w.Width
                    If t < w.MinWidth Then
                        t = w.MinWidth
                    End If
                    c = l + nx
                    r = t + (l - c)
                    If r < w.MinWidth Then
                        r = w.MinWidth
                        c = l + (t - r)
                    End If
                    If r <> t Then
                        w.Width = r
                        w.Left = c
                    End If
                End If
            End If
            If ny <> 0 Then
                If gn = "rgBl" Or gn = "rgB" Or gn = "rgBr" Then
                    If ny < w.MinHeight Then
                        w.Height = w.MinHeight
                    Else
                        w.Height = ny
                    End If
                End If
                ' Same scheme vertically with the variables reused: c is the old Top, l the old
                ' Height, t the new Top and r the new Height.
                If gn = "rgTl" Or gn = "rgT" Or gn = "rgTr" Then
                    c = w.Top
                    l = w.Height
                    If l < w.MinHeight Then
                        l = w.MinHeight
                    End If
                    t = c + ny
                    r = l + (c - t)
                    If r < w.MinHeight Then
                        r = w.MinHeight
                        t = c + (l - r)
                    End If
                    If r <> l Then
                        w.Height = r
                        w.Top = t
                    End If
                End If
            End If
        End If
    End Sub
#End Region
End Class
End Namespace
