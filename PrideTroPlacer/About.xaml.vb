' Shows an About and help window on top of the main window, switching between an about page, a
' help start page and three help subpages by collapsing and showing panels. The about page's
' version text comes from the parent's engine, which may not exist yet when the window loads. So a
' timer started in Loaded polls until the engine appears and then marshals GetProductInfo onto the
' UI thread. The show-help checkbox is read from settings on load and written back on closing.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for About.xaml
''' </summary>
Partial Public Class About
    ''' <summary>
    ''' Parent window whose engine is read for the title and version text, so it must not be Nothing
    ''' once the timer ticks.
    ''' </summary>
    Dim wParent As PlacerMain
    Private Delegate Sub GetProductInfoDelegate()
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so controls are only touched
    ''' through the Dispatcher.
    ''' </summary>
    Dim tInit As Timers.Timer

#Region " Constructors "

    Public Sub New(ByVal Parent As PlacerMain)

        MyBase.New()
        InitializeComponent()
        wParent = Parent

    End Sub


#End Region

#Region " Button Launching "

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        Me.Close()

    End Sub

#End Region

    Private Sub About_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' IsChecked is a nullable Boolean, so an indeterminate checkbox is saved as False.
        My.Settings.ShowHelp = chbShowHelp.IsChecked.GetValueOrDefault(False)
        ' The init timer ticks until the engine is there; a closed window stops it.
        If tInit IsNot Nothing Then tInit.Stop()
    End Sub

    Private Sub About_KeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles Me.KeyDown

        ' Escape and Enter both close the window, and Backspace returns to the help start page.
        If e.Key = Input.Key.Escape Or e.Key = Input.Key.Enter Then
            Close()
        ElseIf e.Key = Input.Key.Back Then
            ShowHelp(False)
        End If

    End Sub

    ''' <summary>
    ''' Runs on the init timer's Elapsed event and hands GetProductInfo to the window's dispatcher at Background priority.
    ''' </summary>
    Private Sub StartInitTimer()

        ' The first tick comes after 10 ms, and later ticks come every second until the engine
        ' exists.
        tInit.Interval = 1000
        ' While the engine is Nothing, nothing is queued and the next tick tries again.
        If wParent.se IsNot Nothing Then Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New GetProductInfoDelegate(AddressOf GetProductInfo))

    End Sub

    Private Sub GetProductInfo()

        Dim parts() As String = wParent.se.Version.Split(CChar("."))
        Title = "About " & wParent.se.ProductName

        ' MonthName with False gives the full month name, so month 3 becomes the current culture's
        ' name for March.
        txtVer.Text = MonthName(wParent.se.VersionDate.Month, False) & " " & wParent.se.VersionDate.Year.ToString & " Version " &
                                 parts(0) & "." & parts(1)
        ' Stopping and disabling the timer ends polling once the text has been filled in.
        tInit.Stop()
        tInit.Enabled = False

    End Sub

    Private Sub About_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        txtProductName.Text = "Placer Search & Replacer"
        txtCr.Text = My.Application.Info.Copyright
        txtAddress.Text = My.Settings.Address

        ' The timer is created only in Loaded, so the Closing handler checks it for Nothing.
        tInit = New Timers.Timer
        AddHandler tInit.Elapsed, AddressOf StartInitTimer
        tInit.Interval = 10
        tInit.Enabled = True
        tInit.Start()
        ' This restores the value that the Closing handler saves.
        chbShowHelp.IsChecked = My.Settings.ShowHelp

    End Sub

    Private Sub About_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown

        Me.DragMove()

    End Sub

#Region " Pnl Launches "

    ''' <summary>
    ''' Returns False and changes nothing when the help start page is already showing, and True when
    ''' it switched to it. Passing IsAdvanced goes straight on to the options subpage.
    ''' </summary>
    Public Function ShowHelp(ByVal IsAdvanced As Boolean) As Boolean

        If pnlHelp.Visibility = Visibility.Visible Then Return False

        HideAll()

        lblTitle.Text = "Learn Placer Basics"
        pnlHelp.Visibility = Visibility.Visible
        ' HideAll leaves the button bars alone, so each page sets both bars itself.
        pnlAbout.Visibility = Windows.Visibility.Collapsed
        pnlHelpButtons.Visibility = Visibility.Visible
        pnlAboutButtons.Visibility = Windows.Visibility.Collapsed

        If IsAdvanced Then WhatOptions()

        Return True

    End Function

    ''' <summary>
    ''' Returns False when the about page is already visible, and True after switching. The help
    ''' buttons stay collapsed.
    ''' </summary>
    Public Function ShowAbout() As Boolean

        If pnlAbout.Visibility = Visibility.Visible Then Return False

        lblTitle.Text = "About Placer"

        pnlHelpButtons.Visibility = Windows.Visibility.Collapsed
        pnlAboutButtons.Visibility = Windows.Visibility.Collapsed

        HideAll()

        pnlAbout.Visibility = Visibility.Visible
        pnlAboutButtons.Visibility = Visibility.Visible

        Return True

    End Function

    ''' <summary>
    ''' Collapses every content panel and the Back button but not the title or the button bars, so
    ''' callers set those.
    ''' </summary>
    Private Sub HideAll()
        pnlAbout.Visibility = Visibility.Collapsed
        btnBack.Visibility = Windows.Visibility.Collapsed
        pnlHelp.Visibility = Visibility.Collapsed
        pnlHowSearch.Visibility = Visibility.Collapsed
        pnlHowReplace.Visibility = Visibility.Collapsed
        pnlWhatOptions.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Each subpage shows Back, which calls ShowHelp(False); HideAll has already collapsed pnlHelp,
    ''' so the guard there lets it through.
    ''' </summary>
    Private Sub SearchHowTo()

        HideAll()
        pnlHowSearch.Visibility = Windows.Visibility.Visible
        lblTitle.Text = "How do I search?"
        btnBack.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub ReplaceHowTo()

        HideAll()
        pnlHowReplace.Visibility = Windows.Visibility.Visible
        lblTitle.Text = "How do I replace?"
        btnBack.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub WhatOptions()

        HideAll()
        pnlWhatOptions.Visibility = Windows.Visibility.Visible
        lblTitle.Text = "What are my options?"
        btnBack.Visibility = Windows.Visibility.Visible

    End Sub

#End Region

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearch.Click

        SearchHowTo()

    End Sub

    Private Sub btnReplace_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReplace.Click

        ReplaceHowTo()

    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBack.Click

        ShowHelp(False)

    End Sub

    Private Sub btnOptions_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOptions.Click

        WhatOptions()

    End Sub

    Private Sub hlHelp_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles hlHelp.MouseUp

        UI.WindowHelper.OpenPage(My.Settings.SupportAddress)

    End Sub

    Private Sub hlRegExWikipedia_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles hlRegExWikipedia.MouseUp

        UI.WindowHelper.OpenPage("http://wikipedia.org/wiki/regular expression")

    End Sub

    Private Sub btnAddress_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddress.Click

        UI.WindowHelper.OpenPage(My.Settings.Address)

    End Sub

    Private Sub btnAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAbout.Click

        ShowAbout()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHelp.Click

        ShowHelp(False)

    End Sub

    ''' <summary>
    ''' Toggles the checkbox only when the routed event's source is exactly Button, because
    ''' subclasses don't match the type comparison. Not on a Nothing value leaves it Nothing.
    ''' </summary>
    Private Sub ShowHelpCheck(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If e.Source.GetType Is GetType(Button) Then chbShowHelp.IsChecked = Not chbShowHelp.IsChecked

    End Sub

End Class
