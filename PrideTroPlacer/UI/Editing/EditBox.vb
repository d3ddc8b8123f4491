Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace UI.Editing

    ''' <summary>
    ''' The inline editor of a row's name. It shows its text in a TextBlock named
    ''' PART_TextBlockPart; a click on that part of the selected row, or BeginEdit, swaps in a text
    ''' box. Enter or leaving the box ends the edit, Escape or CancelEdit cancels it. EditStarted
    ''' and EditEnded bubble up from the EditBox, whose DataContext is the row's item. The keys typed
    ''' into the box stay in the EditBox, so the row's own key handlers don't act on them.
    ''' </summary>
    Public Class EditBox
        Inherits ContentControl

        Public Shared ReadOnly TextProperty As DependencyProperty =
            DependencyProperty.Register("Text", GetType(String), GetType(EditBox), New PropertyMetadata("", AddressOf TextChanged))
        Public Shared ReadOnly EditStartedEvent As RoutedEvent =
            EventManager.RegisterRoutedEvent("EditStarted", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EditBox))
        Public Shared ReadOnly EditEndedEvent As RoutedEvent =
            EventManager.RegisterRoutedEvent("EditEnded", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(EditBox))

        Private tbView As New TextBlock With {.Name = "PART_TextBlockPart", .VerticalAlignment = VerticalAlignment.Center}
        Private txtEdit As New TextBox With {.Visibility = Visibility.Collapsed}
        Private boolEditing As Boolean = False
        Private boolWasSelected As Boolean = False
        Private objValue As Object
        Private boolCancelled As Boolean
        Private keyEnding As Key = Key.None

        Public Sub New()
            Dim g As New Grid
            g.Children.Add(tbView)
            g.Children.Add(txtEdit)
            Content = g
            AddHandler tbView.PreviewMouseLeftButtonDown, AddressOf ViewMouseDown
            AddHandler tbView.MouseLeftButtonUp, AddressOf ViewMouseUp
            AddHandler txtEdit.KeyDown, AddressOf EditKeyDown
            AddHandler txtEdit.KeyUp, AddressOf EditKeyUp
            AddHandler txtEdit.LostKeyboardFocus, Sub(sender As Object, e As KeyboardFocusChangedEventArgs) EndEdit()
        End Sub

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(ByVal value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The text before the edit.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return objValue
            End Get
        End Property

        Public ReadOnly Property IsCancelled As Boolean
            Get
                Return boolCancelled
            End Get
        End Property

        Public Custom Event EditStarted As RoutedEventHandler
            AddHandler(ByVal value As RoutedEventHandler)
                Me.AddHandler(EditStartedEvent, value)
            End AddHandler
            RemoveHandler(ByVal value As RoutedEventHandler)
                Me.RemoveHandler(EditStartedEvent, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
                Me.RaiseEvent(e)
            End RaiseEvent
        End Event

        Public Custom Event EditEnded As RoutedEventHandler
            AddHandler(ByVal value As RoutedEventHandler)
                Me.AddHandler(EditEndedEvent, value)
            End AddHandler
            RemoveHandler(ByVal value As RoutedEventHandler)
                Me.RemoveHandler(EditEndedEvent, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
                Me.RaiseEvent(e)
            End RaiseEvent
        End Event

        Private Shared Sub TextChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim eb As EditBox = d
            eb.tbView.Text = e.NewValue
            eb.txtEdit.Text = e.NewValue
        End Sub

        Public Sub BeginEdit()
            If boolEditing Then Exit Sub
            boolEditing = True
            boolCancelled = False
            keyEnding = Key.None
            objValue = Text
            tbView.Visibility = Visibility.Collapsed
            txtEdit.Visibility = Visibility.Visible
            RaiseEvent EditStarted(Me, New RoutedEventArgs(EditStartedEvent, Me))
            ' A handler may have cancelled the edit already.
            If boolEditing Then
                txtEdit.Focus()
                txtEdit.SelectAll()
            End If
        End Sub

        Public Sub CancelEdit()
            If Not boolEditing Then Exit Sub
            boolCancelled = True
            EndEdit()
        End Sub

        Private Sub EndEdit()
            If Not boolEditing Then Exit Sub
            boolEditing = False
            If Not boolCancelled Then Text = txtEdit.Text
            txtEdit.Visibility = Visibility.Collapsed
            tbView.Visibility = Visibility.Visible
            RaiseEvent EditEnded(Me, New RoutedEventArgs(EditEndedEvent, Me))
        End Sub

        Private Sub ViewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
            Dim item As ListViewItem = ItemsControl.ContainerFromElement(Nothing, Me)
            boolWasSelected = item IsNot Nothing AndAlso item.IsSelected And e.ClickCount = 1
        End Sub

        ''' <summary>
        ''' A click on the name of a row that was already selected starts the edit.
        ''' </summary>
        Private Sub ViewMouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
            If boolWasSelected Then BeginEdit()
            boolWasSelected = False
        End Sub

        ''' <summary>
        ''' Enter and Escape end the edit when they are let go, so that their KeyUp stays here too.
        ''' </summary>
        Private Sub EditKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.Key = Key.Enter Or e.Key = Key.Escape Then
                keyEnding = e.Key
                e.Handled = True
            End If
        End Sub

        Private Sub EditKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.Key = Key.Enter And keyEnding = Key.Enter Then
                EndEdit()
            ElseIf e.Key = Key.Escape And keyEnding = Key.Escape Then
                CancelEdit()
            End If
            e.Handled = True
        End Sub

    End Class

End Namespace
