' Runs the main window of a find-and-replace tool: the user lists places (documents or folders)
' and types search and replace text, and a PlacerEngine runs the search while this window shows a
' summary for each place and paged results. PlacerMain_Loaded starts InitWinInterop and
' CreateSearch on their own threads and posts Init. CreateSearch builds the engine, wires its
' ResultSent, Changed and Cleared events, and creates two timers. Engine events are re-posted to
' the dispatcher, so GetResultWorker updates the lists on the UI thread. tResult releases
' throttled summaries and refreshes the page count during a search. tPage loads the queued page of
' the place named by strSelectedPlace.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Xml = System.Xml
Imports Drawing = System.Drawing
Imports Wnd = System.Windows
Imports PrideTro.Placer.UI
Imports PrideTro.Placer.UI.WindowHelper
Imports PrideTro.Search

Partial Public Class PlacerMain
    Inherits Window
    ''' <summary>
    ''' Created by CreateSearch on its own thread, so it may still be Nothing when Init, NewSearch,
    ''' ChangeTitle, ShowNoResults or GetRecent run. Those members test for Nothing; most others
    ''' assume the engine exists.
    ''' </summary>
    Public se As Search.PlacerEngine
    ''' <summary>
    ''' Holds the engine's "Windows" container from CreateSearch and is read by ResizeLists.
    ''' ShowItem, ChangeAddress and the key-up handlers declare locals with this name that hold the
    ''' selected place's container instead.
    ''' </summary>
    Private xContainerType As Search.Container
    Dim adrHelper As New Search.Address
    Public ilShell As ShellImageList
    ''' <summary>
    ''' Stays (0,0) until LocationChanged fires. PlacerMain_Initialized restores a saved position
    ''' only when both coordinates are above zero, so a saved (0,0) leaves the window where the
    ''' system places it.
    ''' </summary>
    Dim pWMain As Wnd.Point
    Public boolOptionsCentered As Boolean = False
    Public Shared cmShell As ShellContextMenu
    ''' <summary>
    ''' Set by a mouse-down on a list item and cleared when a drag ends, a drop arrives or the mouse
    ''' re-enters the window. BeginDrag starts a drag only while it is set, and PlacerMain_Drop
    ''' swallows one drop while it is set, so dragging the window's own items onto itself opens
    ''' nothing.
    ''' </summary>
    Dim boolDropOut As Boolean = False
    Dim pntBeginDrag As Wnd.Point
    ''' <summary>
    ''' Result of the last InputChanged: true when there is at least one place and the search box is
    ''' not empty. ShowFind and ShowReplace reapply it when switching tabs, and CheckInput returns
    ''' it.
    ''' </summary>
    Dim boolActionsEnabled As Boolean
    Dim ilszIconSize As ImageListSize
    ''' <summary>
    ''' Started by Search and stopped by SearchFinished. Its ticks free one throttled summary and
    ''' refresh the page slider. Search starts it at 300 ms, and each tick lengthens it by 10 ms up
    ''' to 1000 ms.
    ''' </summary>
    Dim tResult As Timers.Timer
    ''' <summary>
    ''' Keys are the positions of Exp nodes among all children of Expressions in RegEx.xml, and
    ''' values are "text;cursorIndex". Separator nodes take positions too, so the keys can skip
    ''' numbers.
    ''' </summary>
    Dim htRegs As Hashtable
    ''' <summary>
    ''' Polls every 300 ms while a page is queued in intQueueResultPage, and stops itself once
    ''' nothing is queued.
    ''' </summary>
    Dim tPage As Timers.Timer
    ''' <summary>
    ''' Address of the place whose results fill lvResults. It is the key passed to GetPlaceByAddress
    ''' when paging, showing items, editing and deleting.
    ''' </summary>
    Dim strSelectedPlace As String
    ''' <summary>
    ''' -1 means no page is waiting. Any other value is the page tPage_Tick will load next, and a
    ''' newer request simply overwrites it.
    ''' </summary>
    Dim intQueueResultPage As Integer = -1
    ''' <summary>
    ''' False from the moment tPage_Tick posts GetResultPage until that call ends, so tPage_Tick has
    ''' at most one page load waiting on the dispatcher.
    ''' </summary>
    Dim boolResultPageDone As Boolean = True
    ''' <summary>
    ''' When True, PlacerMain_Closing skips the save prompt, and SearchFinished closes the window
    ''' after restoring the controls.
    ''' </summary>
    Dim boolClosed As Boolean = False
    Dim oldPageSliderValue As Integer
    ''' <summary>
    ''' Counts the rows with Found = 0 shown on the current page. GetResultWorker adds it to
    ''' ResultsPerPage so such rows do not use up page slots: with 20 per page and 3 such rows, up
    ''' to 23 rows appear.
    ''' </summary>
    Dim intNonResults As Integer = 0
    ''' <summary>
    ''' Addresses whose place summary was refreshed recently. GetResultWorker adds one after each
    ''' refresh and skips further summary updates for it until tResult_Tick releases it.
    ''' </summary>
    Dim lstrPaused As New List(Of String)
    ''' <summary>
    ''' Set only during ClearUi, so TxtRepChanged does not mark the search unsaved when ClearUi
    ''' empties the boxes.
    ''' </summary>
    Dim boolClearingUi As Boolean = False
    Dim wOptions As Window
    Dim wAbout As Window
    ''' <summary>
    ''' The whole command line, kept by GetArgs when it holds arguments. Element 0 is the program
    ''' path, so OpenDropped opens element 1.
    ''' </summary>
    Dim arStrDropped() As String
    ''' <summary>
    ''' The edit box being renamed in either list, or Nothing. Escape closes the window and a
    ''' mouse-down records a drag start only while it is Nothing.
    ''' </summary>
    Dim editCurrent As PrideTro.Placer.UI.Editing.EditBox = Nothing
    ''' <summary>
    ''' Parent folder of the last document opened or saved. It seeds the open dialog and the save
    ''' dialogs of an untitled search.
    ''' </summary>
    Dim strLastFolderAddress As String = ""
    ''' <summary>
    ''' Index 0 serves the search box and index 1 the replace box. The first Delete or Backspace
    ''' that leaves the box empty sets the flag, and the next one collapses that box's row.
    ''' </summary>
    Dim boolSingleLine(2) As Boolean

    Public Sub New()
        InitializeComponent()
        AddHandler wMain.LocationChanged, AddressOf wMain_LocationChanged
    End Sub

    Private Sub tResult_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Removes one path per tick, which lets the oldest throttled place update its summary
        ' again.
        ' lstrPaused is changed on the UI thread only, where GetResultWorker reads and adds to it.
        Dispatcher.BeginInvoke(New Action(Sub() If lstrPaused.Count <> 0 Then lstrPaused.RemoveAt(0)))
        ' The interval grows so throttled summaries are released more slowly as the search goes
        ' on: from the 300 ms set by Search it reaches 1000 ms after 70 ticks. SearchFinished
        ' resets it to 100 ms.
        If tResult.Interval < 1000 Then tResult.Interval += 10
        ' The result count grows during a search, so each tick recomputes the page slider through
        ' the dispatcher.
        GetPages()
    End Sub

    ''' <summary>
    ''' Elapsed of a System.Timers.Timer is raised on a thread-pool thread, so this method only
    ''' reads the queue flags and posts the page load to the dispatcher.
    ''' </summary>
    Private Sub tPage_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If intQueueResultPage = -1 Then
            tPage.Stop : tPage.Enabled = False
        ElseIf boolResultPageDone = True Then
            ' Cleared before posting, so the following ticks wait until GetResultPage finishes and
            ' sets it back.
            boolResultPageDone = False
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, _
                                   New GetResultPageDelegate(AddressOf GetResultPage), _
                                   intQueueResultPage)
        End If
    End Sub

    Private Sub GetResultPage(ByVal PageNumber As Integer)
        ' The engine returns one page of the selected place, and lvResults is emptied whether or
        ' not a page comes back.
        Dim lst As List(Of Search.Result) = se.GetResultPage(PageNumber, strSelectedPlace)
        lvResults.Items.Clear()
        If lst IsNot Nothing Then
            For Each res As Search.Result In lst
                ShowItem(res)
            Next
            ' A page asked for while this one was loading stays queued.
            If intQueueResultPage = PageNumber Then intQueueResultPage = -1
            boolResultPageDone = True
        Else
            ' When no page is returned the queue entry stays, so the next tPage tick posts the
            ' same page number again.
            boolResultPageDone = True
        End If
    End Sub

    ''' <summary>
    ''' Acts only when some place is a folder: True removes the subfolder column and False puts it
    ''' back, which is what SearchFinished asks for.
    ''' </summary>
    Private Sub ShowResultColumns(ByVal Show As Boolean)
        If HasFolders() Then
            If Show Then
                HideColumn(gvcSubfolders)
            Else
                ShowColumn(gvcSubfolders)
            End If
        End If
    End Sub

    Private Sub GetPages()
        ' Called from the tResult thread as well as the UI thread, so the worker is posted to the
        ' dispatcher at Background priority.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, _
                              New GetPagesDelegate(AddressOf GetPagesWorker))
    End Sub

    Delegate Sub GetResultDelegate(ByVal res As Search.Result)

    Private Sub GetPagesWorker()
        If se.Places.Count > 0 Then
            Dim Pages As Integer
            ' The page count and result visibility follow the place named by strSelectedPlace, not
            ' the whole search.
            Dim Place As Search.Place = se.Places.GetPlaceByAddress(strSelectedPlace)
            ShowResults(Place.ResultCount > 0, True)
            Dim resultsPerPage As Integer = My.Settings.ResultsPerPage
            ' Pages holds the last zero-based page index. ResultCount 45 with 20 per page gives
            ' Floor(44 / 20) = 2, so three pages; 20 results give 0, and 0 results give Floor(0 /
            ' 20) = 0.
            Pages = CInt(Math.Floor(Math.Max(Place.ResultCount - 1, 0) / resultsPerPage))
            slPages.Maximum = Pages
            slPages.Visibility = VisibilityCollapsed(Pages <> 0)
            PagesText()
        End If
    End Sub

    Private Sub PagesText()
        ' The slider is zero-based and the label one-based: Value 0 with Maximum 2 reads "Page 1
        ' of 3".
        lblPages.Text = "Page " & (CInt(slPages.Value) + 1).ToString & " of " & (slPages.Maximum + 1).ToString
    End Sub

    Public Sub GetResult(ByVal sender As Object, ByVal res As Search.Result)
        ' Handler for se.ResultSent. Posting at Background priority makes GetResultWorker run on
        ' the UI thread, and equal-priority posts run in the order they were queued.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, _
                               New GetResultDelegate(AddressOf GetResultWorker), res)
    End Sub

    Public Sub SearchChanged(ByVal sender As Object, ByVal res As Search.Result)
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, _
                               New GetResultDelegate(AddressOf ChangedWorker), res)
    End Sub

    Public Sub SearchCleared(ByVal sender As Object, ByVal res As Search.Result)
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, _
                               New GetResultDelegate(AddressOf ClearedWorker), res)
    End Sub

    Public Sub GetResultWorker(ByVal res As Search.Result)
        ' These three types carry only a message, which is shown in a box. No list is touched and
        ' SearchFinished is not called for them.
        If res.Type = Result.ResultType.NoContent Or res.Type = Result.ResultType.NoPlaces Or res.Type = Result.ResultType.NoCriteria Then
            MessageBox.Show(res.Message)
        Else
            Dim intIndex As Integer
            Dim p As New UI.PlaceListItem
            ' Looks through lvPlaces for the item whose address equals the result's OriginalPath.
            ' CheckLocation runs on each pass, copying a Total result's message into its place.
            For intIndex = 0 To lvPlaces.Items.Count - 1
                CheckLocation(res)
                p = lvPlaces.Items(intIndex)
                If p.Address = res.OriginalPath Then
                    ' A Started result leaves the loop at its place with p set, so only the
                    ' summary below changes.
                    If res.Type = Result.ResultType.Started Then Exit For
                    ' Keeps a single selected place: with none selected the first is selected, and
                    ' with several selected only the primary SelectedIndex is kept.
                    If lvPlaces.SelectedItems.Count = 0 Then
                        lvPlaces.SelectedIndex = 0
                    ElseIf lvPlaces.SelectedItems.Count > 1 Then
                        Dim i As Integer = lvPlaces.SelectedIndex
                        lvPlaces.SelectedItems.Clear()
                        lvPlaces.SelectedIndex = i
                    End If
                    ' Rows are added only while the page has room and only for the selected place.
                    ' PlaceNotFound, NoPermission and Completed results do not become rows here,
                    ' and later results reach the list through paging.
                    If lvResults.Items.Count < (My.Settings.ResultsPerPage + intNonResults) Then
                        Dim SelectedItem As UI.PlaceListItem = lvPlaces.SelectedItems(0)
                        If res.OriginalPath = SelectedItem.Address Then
                            ShowResults(res.Found > 0, True)
                            If res.Type <> Result.ResultType.PlaceNotFound And res.Type <> Result.ResultType.NoPermission And _
                               res.Type <> Result.ResultType.Completed Then
                                ShowItem(res)
                                If res.Found = 0 Then intNonResults += 1
                            End If
                        End If
                    Else
                        ' Once the page is full, the allowance for empty rows is dropped.
                        intNonResults = 0
                    End If
                    If res.Found > 0 Or res.Errors > 0 Then
                        ' Id is treated as zero-based: a result with Id 4 gives the place an
                        ' ItemCount of 5.
                        p.ItemCount = res.Id + 1
                    End If
                    Exit For
                End If
            Next intIndex
            ' A For loop that runs out leaves intIndex equal to Count. So an address with no list
            ' item, or an empty list, writes its summary to a throwaway item, and an exception
            ' from the container lookup is caught below.
            If intIndex = lvPlaces.Items.Count Then p = New UI.PlaceListItem
            ' A path in lstrPaused gets no summary update until tResult_Tick releases it. Started,
            ' PlaceNotFound and NoPermission results update it regardless.
            If lstrPaused.IndexOf(res.OriginalPath) = -1 Or res.Type = Result.ResultType.Started Or res.Type = Result.ResultType.PlaceNotFound Or res.Type = Result.ResultType.NoPermission Then
                Try
                    If res.Type = Result.ResultType.Started Then
                        p.Summary = se.ActionText(se.Action) & " 0 items...."
                    ElseIf res.Type = Result.ResultType.PlaceNotFound Or res.Type = Result.ResultType.NoPermission Then
                        p.Summary = res.Message
                    ElseIf res.Found > 0 Then
                        ' For example, Id 4 with Found > 0 gives the action text followed by " 5
                        ' items......". Results with Found 0 leave the summary text as it was.
                        p.Summary = se.ActionText(se.Action) & " " & (res.Id + 1).ToString & " items......"
                    End If
                    ' ContainerFromItem gives Nothing for an item whose container has not been
                    ' generated. The outer Catch then ends the update before the path is added to
                    ' lstrPaused.
                    Dim item As ListViewItem = lvPlaces.ItemContainerGenerator.ContainerFromItem(p)
                    Dim sp As StackPanel = GetSummaryContainer(item)
                    ' The text block is set directly as well as the item's Summary. A failure at
                    ' this step is ignored, so the path is still added to lstrPaused.
                    Dim txt As TextBlock = sp.FindName("txtPlaceSummary")
                    Try
                        txt.Text = p.Summary
                    Catch ex As Exception
                    End Try
                    lstrPaused.Add(res.OriginalPath)
                Catch ex As Exception
                End Try
            End If
            ' Completed and Stopped finish the search, whichever place they belong to.
            If res.Type = Result.ResultType.Completed Or res.Type = Result.ResultType.Stopped Then
                SearchFinished(res)
            End If
        End If
    End Sub

    Public Sub ChangedWorker(ByVal res As Search.Result)
        ' Raised through se.Changed; showing New lets the user start a blank search.
        btnNew.Visibility = Windows.Visibility.Visible
    End Sub
    Public Sub ClearedWorker(ByVal res As Search.Result)
    End Sub

    Public Shared Function GetSummaryContainer(ByVal obj As DependencyObject) As StackPanel
        ' Depth-first search for the StackPanel named "pnlPlaceSummary". If none is found, it
        ' returns the last StackPanel met, or Nothing when the tree has none.
        Dim sp As StackPanel = Nothing
        For i = 0 To Media.VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim dpo As DependencyObject = Media.VisualTreeHelper.GetChild(obj, i)
            If TypeOf dpo Is StackPanel Then
                sp = dpo
                If sp.Name = "pnlPlaceSummary" Then Return sp
            End If
            Dim childSP As StackPanel = GetSummaryContainer(dpo)
            If Not childSP Is Nothing Then
                sp = childSP
                If sp.Name = "pnlPlaceSummary" Then Return sp
            End If
        Next
        Return sp
    End Function

    ''' <summary>
    ''' Copies the summary of a place's run (its Total result) into the summary of the place
    ''' they belong to.
    ''' </summary>
    Private Sub CheckLocation(ByVal Res As Search.Result)
        ' Only Total results are copied, and only into the first place with a matching address.
        If Res.Type = Result.ResultType.Total Then
            Dim intIndex As Integer
            Dim p As UI.PlaceListItem
            For intIndex = 0 To lvPlaces.Items.Count - 1
                p = lvPlaces.Items(intIndex)
                If p.Address = Res.OriginalPath Then
                    p.Summary = Res.Message
                    Exit For
                End If
            Next intIndex
        End If
    End Sub

    Private Sub SearchFinished(ByVal Res As Search.Result)
        ' Stopping tResult ends summary throttling. The interval reset is overwritten when Search
        ' sets 300 ms for the next run.
        tResult.Enabled = False
        tResult.Stop()
        tResult.Interval = 100
        ' A stopped search leaves the page slider as it was; a completed one recomputes it.
        If Res.Type = Result.ResultType.Completed Then
            GetPages()
        End If
        btnResults.IsEnabled = True
        miViewAllResults.IsEnabled = True
        lvPlaces.IsEnabled = True
        miSaveResultAs.IsEnabled = True
        ShowResultColumns(False)
        ' The window is closed only after the controls are reset for the finished search.
        If boolClosed Then Me.Close()
        ChangeButtonImage(False, btnSearch)
        ChangeButtonImage(False, btnReplace)
        ShowActions(True)
        btnUndo.IsEnabled = se.HasBackups
    End Sub

    Private Function GetRecent(ByVal btn As Button) As Integer
        ' Rebuilds the button's context menu from se.Recent, saves the list to the RecentSearches
        ' setting and returns its length. While se is still Nothing, nothing happens and the
        ' default 0 is returned.
        Dim m As ContextMenu = btn.ContextMenu
        If se IsNot Nothing Then
            If se.Recent.Count = 0 Then
                ' An empty list greys out the button but leaves the menu's old items in place.
                btn.IsEnabled = False
                btn.Opacity = 0.5
            Else
                Dim i As Integer
                m.Items.Clear()
                For i = 0 To se.Recent.Count - 1
                    Dim mi As New MenuItem
                    ' The leading underscore makes the number an access key. OpenRecent parses the
                    ' same number back out of the header, so the header must keep the form "_<n>
                    ' <name>".
                    mi.Header = "_" & (i + 1).ToString & " " & adrHelper.GetName(se.Recent.Item(i).ToString, True)
                    mi.AddHandler(MenuItem.ClickEvent, New RoutedEventHandler(AddressOf OpenRecent))
                    m.Items.Add(mi)
                Next
                m.IsEnabled = Not se.Recent.Count = 0
                btn.IsEnabled = True
                btn.Opacity = 1
            End If
            My.Settings("RecentSearches") = se.Recent.ToString
            My.Settings.Save()
            Return se.Recent.Count
        End If
    End Function

    Private Sub OpenRecent(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mi As MenuItem = sender
        Dim strIndex As String = mi.Header.ToString
        ' Reads from after the underscore up to and including the first space. "_3 name" gives
        ' Substring(1, 2) = "3 ", so index 2 is opened; "_12 name" gives "12 ".
        strIndex = strIndex.Substring(1, strIndex.IndexOf(" "))
        Dim addresses(0) As String
        addresses(0) = se.Recent(CInt(strIndex) - 1).Address
        ' When OpenDocuments returns the enum's zero value, the entry is removed from the recent
        ' list and the open dialog is offered instead.
        If OpenDocuments(addresses, se.GetContainerType("Windows")) = 0 Then
            se.Recent.Remove(addresses(0))
            ShowOpenDialog()
        End If
        tbSearch.Focus()
        e.Handled = True
    End Sub

    Private Function GetArgs() As Boolean
        ' GetCommandLineArgs puts the program path first, so a length above 1 means arguments were
        ' passed.
        Dim strArguments() As String = Environment.GetCommandLineArgs
        If strArguments.Length > 1 Then
            For Each strArgument As String In strArguments
                Select Case strArgument.Split("=".ToCharArray)(0).ToLower
                    ' "/u=<value>" starts msiexec.exe from the system folder with /x and the
                    ' value, quotes stripped. It then returns True, so PlacerMain_Loaded closes
                    ' the window at once.
                    Case "/u"
                        Dim value As String = strArgument.Split("=".ToCharArray)(1)
                        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
                        Dim si As New ProcessStartInfo(folder & "\msiexec.exe", "/x """ & value.Replace("""", "") & """")
                        Process.Start(si)
                        Return True
                End Select
            Next
            ' Any other command line is kept whole for OpenDropped, which opens its second
            ' element.
            arStrDropped = strArguments
        End If
        Return False
    End Function

    Private Sub RegexMenuItemClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim m As MenuItem = e.Source
        ' -1 belongs to the "Stop using regular expressions" item built by FillRegExMenu. It sets
        ' the engine back to normal searching and hides the special button.
        If m.CommandParameter = -1 Then
            se.Technique = SearchTechnique.Normal
            btnSpecial.Visibility = VisibilityCollapsed(False)
        Else
            ' Other items carry their position in RegEx.xml, and htRegs gives "text;offset". The
            ' text is inserted at the caret, then the caret moves forward by the offset: caret 5
            ' with offset 2 ends at 7.
            Dim strCode() As String = htRegs(m.CommandParameter).ToString.Split(";".ToCharArray(0, 1))
            Dim lngCursorPosition As Long = tbSearch.SelectionStart
            tbSearch.Text = tbSearch.Text.Insert(tbSearch.SelectionStart, strCode(0))
            lngCursorPosition += CInt(strCode(1))
            tbSearch.SelectionStart = lngCursorPosition
            tbSearch.Focus()
        End If
    End Sub

    Private Sub FillRegExMenu()
        Dim xd As New Xml.XmlDocument
        ' A Nothing resolver stops XmlDocument from fetching external resources such as DTDs while
        ' RegEx.xml loads.
        xd.XmlResolver = Nothing
        xd.Load((New Search.Address).BaseAddress & "\RegEx.xml")
        Dim mnuItm As MenuItem = New MenuItem
        mnuItm.Header = "Stop using regular expressions"
        mnuItm.CommandParameter = -1
        cmRegEx.Items.Add(mnuItm)
        Dim s1 As New Separator
        cmRegEx.Items.Add(s1)
        ' Every child of Expressions takes a position i. Exp nodes become items keyed by i and any
        ' other node becomes a separator, so the menu follows the file's order.
        Dim ni As Xml.XmlNodeList = xd.SelectNodes("Expressions/*")
        htRegs = New Hashtable
        For i As Integer = 0 To ni.Count - 1
            If ni(i).Name = "Exp" Then
                ' Spaces are stripped from the inserted text but kept in the menu label.
                htRegs.Add(i, ni(i).Item("Text").InnerText.Replace(" ", "") & ";" & ni(i).Item("CursorIndex").InnerText)
                Dim strText As String = ni(i).Item("Text").InnerText & " "
                ' The pattern prefixes the description only when the pattern plus one space fits
                ' in 8 characters. A 3-character pattern gives 4 and is shown; an 8-character one
                ' gives 9 and is dropped.
                If strText.Length > 8 Then strText = ""
                mnuItm = New MenuItem
                mnuItm.Header = strText & ni(i).Item("Description").InnerText
                mnuItm.CommandParameter = i
                cmRegEx.Items.Add(mnuItm)
            Else
                s1 = New Separator
                cmRegEx.Items.Add(s1)
            End If
        Next
    End Sub

    Private Sub ShowPanel(ByVal ShowReplace As Boolean)
        If ShowReplace Then
            pnlReplace.Visibility = Windows.Visibility.Visible
            pnlReplaceTitle.Visibility = Windows.Visibility.Visible
            btnReplace.Visibility = Windows.Visibility.Visible
            ' In replace mode, Undo follows the engine's IsUndoEnabled. Find mode uses Hidden
            ' rather than Collapsed, so the button's space stays in the layout.
            btnUndo.Visibility = WindowHelper.VisibilityCollapsed(se.IsUndoEnabled)
        Else
            pnlReplace.Visibility = Windows.Visibility.Collapsed
            pnlReplaceTitle.Visibility = Windows.Visibility.Collapsed
            btnReplace.Visibility = Windows.Visibility.Collapsed
            btnUndo.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub ShowFind()
        ' Callers set tcSearch.SelectedIndex first, because ShowActions enables Replace only when
        ' tab 1 is selected.
        ShowPanel(False)
        ShowActions(boolActionsEnabled)
        tbSearch.Focus()
    End Sub

    Private Sub ShowReplace()
        ShowPanel(True)
        ShowActions(boolActionsEnabled)
        tbReplace.Focus()
    End Sub

    Private Sub PlacerMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' While the options window is open, activating this window moves focus to it and then back
        ' here.
        If IsWindowOpen(wOptions) Then
            wOptions.Focus()
            Me.Focus()
        End If
    End Sub

    Private Sub StopEditing()
        If editCurrent IsNot Nothing Then
            editCurrent.CancelEdit()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the caller may go on, and clears the engine and UI if the engine ends up
    ''' idle. For an unsaved search, Cancel gives False, Yes stops and returns Save's result without
    ''' clearing, and No stops and continues below. For a saved but busy search, OK stops and
    ''' returns True without clearing.
    ''' </summary>
    Private Function NewSearch() As Boolean
        If se Is Nothing Then Return True
        Dim r As Windows.MessageBoxResult
        Dim strMessage As String = ""
        If se.IsBusy Then strMessage = "Stop this search? "
        ' An open rename is cancelled before any prompt.
        StopEditing()
        If Not se.IsSaved Then
            strMessage = "Save this search?"
            r = MessageBox.Show(strMessage, se.ProductName, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            Select Case r
                Case Windows.MessageBoxResult.Cancel
                    Return False
                Case Windows.MessageBoxResult.Yes
                    se.StopSearching()
                    Return Save(False)
                Case Windows.MessageBoxResult.No
                    se.StopSearching()
            End Select
        ElseIf se.IsBusy Then
            r = MessageBox.Show(strMessage, se.ProductName, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            Select Case r
                Case Windows.MessageBoxResult.Cancel
                    Return False
                Case Windows.MessageBoxResult.OK
                    se.StopSearching()
                    Return True
            End Select
        End If
        ' If the engine still reports busy after StopSearching, False is returned and nothing is
        ' cleared.
        If Not se.IsBusy Then
            se.Clear()
            ClearUi()
            Return True
        End If
        Return False
    End Function

    Private Sub PlacerMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not boolClosed Then
            ' NewSearch may prompt; a False from it (Cancel, or a save dialog that was dismissed)
            ' cancels the close.
            If NewSearch() Then
                CloseChildren()
                SaveSettings()
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub SaveSettings()
        ' Width and height are rounded to whole numbers by CInt before being stored.
        My.Settings.MainPos = New System.Drawing.Point(CInt(pWMain.X), CInt(pWMain.Y))
        My.Settings.MainSize = New System.Drawing.Size(CInt(Me.Width), CInt(Me.Height))
        My.Settings.FirstTime = False
        My.Settings.IconSize = ilszIconSize
        My.Settings.Save()
    End Sub

    Private Sub CloseChildren()
        If IsWindowOpen(wOptions) Then wOptions.Close()
        If IsWindowOpen(wAbout) Then wAbout.Close()
    End Sub

    Private Sub PlacerMain_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles MyBase.DragEnter
        e.Effects = DragDropEffects.All
    End Sub

    Private Sub PlacerMain_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles MyBase.Drop
        ' Drops are ignored while a search runs.
        If Not se.IsBusy Then
            If Not boolDropOut Then
                ' GetData gives Nothing when the data holds no file list, and OpenDocuments then
                ' returns NotFound.
                Dim dropFiles() As String = e.Data.GetData(DataFormats.FileDrop, False)
                OpenDocuments(dropFiles, se.GetContainerType("Windows"))
                tbSearch.Focus()
            Else
                boolDropOut = False
            End If
        End If
    End Sub

    Private Sub UpdatePlacesGrid()
        ' Adds list items for engine places that are not yet listed, matched by address. Nothing
        ' is removed here; ClearUi is what empties the list.
        If se.Places.Count = 0 Then
            ShowPlaces(False)
            Exit Sub
        End If
        ShowPlaces(True)
        ' AddPlace selects each place it adds, so after the loop the last one added is selected
        ' and strSelectedPlace names it.
        For intIndex As Integer = 0 To se.Places.Count - 1
            If Not ExistsInGrid(se.Places(intIndex).Address) Then
                AddPlace(intIndex, se.Places(intIndex).Address, se.Places(intIndex).Recurse, _
                         se.Places(intIndex).ResultAddress, se.Places(intIndex).ResultMessage, _
                         se.Places(intIndex).ResultCount, se.GetContainerType("Windows"))
            End If
        Next
    End Sub

    Private Function ExistsInGrid(ByVal Address As String) As Boolean
        For Each x As UI.PlaceListItem In lvPlaces.Items
            If Not x.Address Is Nothing Then
                If x.Address = Address Then Return True
            End If
        Next
        Return False
    End Function

    Private Sub AddPlace(ByVal Index As Integer, ByVal Path As String, ByVal Recurse As Boolean, _
                        ByVal ResultDocument As String, ByVal ResultMessage As String, ByVal ItemCount As Long, _
                        ByVal ContainerType As Search.Container)
        Dim AddrType As Search.AddressType = ContainerType.GetAddressType(Path)
        ' Paths the container reports as NotFound are skipped without a message.
        If AddrType <> AddressType.NotFound Then
            Dim icn As Drawing.Icon
            Dim img As System.Windows.Controls.Image
            Dim li As UI.PlaceListItem
            ' The new item becomes the only selection, and strSelectedPlace follows it.
            lvPlaces.SelectedItems.Clear()
            li = New UI.PlaceListItem
            icn = UI.ListHelper.GetIcon(ilShell, Path, ilszIconSize, True)
            img = UI.ListHelper.GetImageFromIcon(icn)
            li.IconSource = img.Source
            ' Folders get the subfolder check box and bring the subfolder column into the grid;
            ' documents keep the check box hidden.
            If AddrType = AddressType.Folder Then
                li.Name = adrHelper.GetName(adrHelper.RightTrimSlash(Path), True)
                li.SubfolderOptionVisibility = Windows.Visibility.Visible
                ShowColumn(gvcSubfolders)
            Else
                li.Name = adrHelper.GetName(adrHelper.RightTrimSlash(Path), False)
                li.SubfolderOptionVisibility = Windows.Visibility.Hidden
            End If
            li.IsFolder = (AddrType = AddressType.Folder)
            li.Summary = ResultMessage
            li.Address = Path
            li.ItemCount = ItemCount
            lvPlaces.Items.Add(li)
            lvPlaces.SelectedItems.Add(li)
            strSelectedPlace = Path
            ShowPlaces(True)
            ' Nothing as the argument re-evaluates the buttons without marking the search unsaved.
            InputChanged(Nothing)
        End If
    End Sub

    Private Sub ShowItem(ByVal Res As Search.Result)
        ' Joins CurrentPath and Position with a backslash, passing CurrentPath through
        ' RightTrimSlash first and the joined path after.
        Dim FullName As String = adrHelper.RightTrimSlash(adrHelper.RightTrimSlash(Res.CurrentPath) & "\" & Res.Position)
        Dim ico As Drawing.Icon = UI.ListHelper.GetIcon(ilShell, FullName, ilszIconSize, True)
        Dim li As New UI.ListItem
        ' The selected place's container decides the address type, so results are judged by the
        ' place they came from.
        Dim xContainerType As Search.Container = se.Places.GetPlaceByAddress(strSelectedPlace).ContainerType
        ' Error results and paths the container reports as NotFound get a light red background.
        If Res.Type = Result.ResultType.ErrorResult Or _
           xContainerType.GetAddressType(FullName) = AddressType.NotFound Then
            li.BackgroundColor = "#FFFFF0F0"
        End If
        Dim resType As Search.AddressType = xContainerType.GetAddressType(FullName)
        If resType = AddressType.Document Then
            li.Name = adrHelper.GetName(FullName, False)
        Else
            li.Name = adrHelper.GetName(FullName, True)
        End If
        ' The shell icon handle is converted to a WPF bitmap for the list item.
        Dim BmpSrc As Wnd.Media.Imaging.BitmapSource = _
            Interop.Imaging.CreateBitmapSourceFromHIcon(ico.Handle, Int32Rect.Empty, Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        li.IconSource = BmpSrc
        li.Summary = Res.Message
        li.Address = FullName
        lvResults.Items.Add(li)
    End Sub

    Private Sub ClearUi()
        ' While this flag is set, TxtRepChanged ignores the box changes below, so clearing does
        ' not flag the search as unsaved.
        boolClearingUi = True
        ' 36 is the single-line height. FillInputBoxes raises a row to 120 when the loaded text
        ' has a line break.
        rowSearchBox.Height = New GridLength(36)
        rowReplaceBox.Height = New GridLength(36)
        Me.tcSearch.SelectedIndex = 0
        HideColumn(gvcSubfolders)
        HideColumn(gvcSummary)
        lvPlaces.Items.Clear()
        tbSearch.Text = ""
        tbReplace.Text = ""
        btnSpecial.Visibility = VisibilityCollapsed(False)
        btnNew.Visibility = Windows.Visibility.Collapsed
        miSaveResultAs.IsEnabled = False
        btnResults.IsEnabled = False
        miViewAllResults.IsEnabled = False
        btnUndo.IsEnabled = False
        btnUndo.Visibility = Windows.Visibility.Collapsed
        ChangeTitle()
        ShowResults(False, False)
        ShowNoResults(False)
        ShowPanel(False)
        ShowPlaces(False)
        boolClearingUi = False
    End Sub

    Private Sub ChangeTitle()
        ' An engine title of "Logs" gives "Logs - Placer"; an empty title or a missing engine
        ' gives "Untitled Search - Placer".
        Dim strTitle As String = "Untitled Search"
        If Not se Is Nothing Then
            If se.Title <> "" Then strTitle = se.Title
        End If
        Title = strTitle & " - Placer"
    End Sub

    Public Sub ShowResults(ByVal Show As Boolean, ByVal CompactOpen As Boolean)
        If Show Then
            ' The rows are split 45/55 only when the splitter is collapsed, so repeated calls
            ' during a search keep any size the user dragged.
            If gs.Visibility = Windows.Visibility.Collapsed Then
                rowPlaces.Height = New GridLength(0.45, GridUnitType.Star)
                rowResults.Height = New GridLength(0.55, GridUnitType.Star)
                gs.Visibility = Windows.Visibility.Visible
                lvPlaces.Margin = New Thickness(0, 0, 0, 10)
                ShowCompact(CompactOpen)
                ShowNoResults(False)
            End If
        Else
            ' Hiding collapses the results row and gives the places list all the height.
            rowResults.Height = New GridLength(0)
            rowPlaces.Height = New GridLength(1, GridUnitType.Star)
            rowResults.MinHeight = 0
            gs.Visibility = Windows.Visibility.Collapsed
            lvPlaces.Margin = New Thickness(0)
            pnlPlaces.Margin = New Thickness(0)
            ShowCompact(CompactOpen)
            ShowNoResults(True)
        End If
    End Sub

    Private Sub ShowNoResults(ByVal Show As Boolean)
        ' The notice needs places and a Completed search. With Show True on an unfinished search
        ' neither branch runs, and the panel keeps its current state.
        Dim ShowFlag As Boolean = False
        If Not se Is Nothing Then
            ShowFlag = Show And se.Places.Count > 0
        End If
        If ShowFlag Then
            If se.Completed Then
                pnlNoResults.Visibility = Windows.Visibility.Visible
                rowNoResults.Height = New GridLength(22)
                lvPlaces.BorderThickness = New Thickness(1, 1, 1, 0)
                lvPlaces.Padding = New Thickness(2, 2, 0, 0)
            End If
        Else
            pnlNoResults.Visibility = Windows.Visibility.Collapsed
            rowNoResults.Height = New GridLength(0)
            lvPlaces.BorderThickness = New Thickness(1)
            lvPlaces.Padding = New Thickness(2)
        End If
    End Sub

    Private Sub ShowCompact(ByVal Show As Boolean)
        ' btnOpen gets VisibilityCollapsed(Show) and btnOpen2 gets the opposite flag, so the two
        ' buttons swap.
        btnOpen.Visibility = VisibilityCollapsed(Show)
        btnOpen2.Visibility = VisibilityCollapsed(Not Show)
    End Sub

    Public Sub ShowPlaces(ByVal IsVisible As Boolean)
        pnlPlaces.Visibility = VisibilityCollapsed(IsVisible)
    End Sub

    ''' <summary>
    ''' Hooked into the window by Init. Every message is passed to the shared cmShell; handled stays
    ''' False and Zero is returned, so WPF processes the message as usual.
    ''' </summary>
    Private Shared Function WndProc(ByVal hwnd As System.IntPtr, ByVal msg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As System.IntPtr, ByRef handled As Boolean) As System.IntPtr
        cmShell.MenuInput(msg, wParam, lParam)
        Return IntPtr.Zero
    End Function

    Private Function OpenDocuments(ByVal Addresses() As String, ByVal ContainerType As Container) As Search.OpenState
        ' Nothing or an empty array returns NotFound.
        If Not Addresses Is Nothing Then
            If Addresses.Length = 1 Then
                Dim state As Search.OpenState
                Dim at As Search.AddressType = ContainerType.GetAddressType(Addresses(0))
                ' A document that TestSearchDocument accepts is opened as a saved search and
                ' replaces the current one, so NewSearch must approve it. Other documents and
                ' folders are added as places.
                If at = AddressType.Document Then
                    If se.TestSearchDocument(Addresses(0)) Then
                        ' If NewSearch refuses, state keeps the enum's zero value, and that is
                        ' what is returned.
                        If NewSearch() Then
                            state = se.Open(Addresses(0), ContainerType)
                        End If
                    Else
                        state = se.Open(Addresses(0), ContainerType)
                        ' An enum used as a Boolean is True for any non-zero state.
                        If state Then UpdatePlacesGrid()
                    End If
                Else
                    state = se.Open(Addresses(0), ContainerType)
                    If state Then UpdatePlacesGrid()
                End If
                FillInputBoxes(state)
                If state = OpenState.OpenedAsSearch Then
                    ChangeTitle()
                    If se.ReplaceWithText = "" Then
                        Me.tcSearch.SelectedIndex = 0
                        ShowFind()
                    Else
                        Me.tcSearch.SelectedIndex = 1
                        ShowReplace()
                    End If
                    FillRecentMenus()
                    btnUndo.IsEnabled = se.HasBackups
                    se.IsSaved = True
                End If
                ' The folder is remembered even when opening fails.
                strLastFolderAddress = adrHelper.GetParentFolder(Addresses(0))
                Return state
            ElseIf Addresses.Length > 1 Then
                ' Several addresses, as from a drop, are all added as recursive places of the
                ' "Windows" container, whatever ContainerType was passed. AddPlace later skips any
                ' that do not exist.
                For Each strAddress As String In Addresses
                    se.Places.Add(New Search.Place(strAddress, True, se.GetContainerType("Windows")))
                Next strAddress
                UpdatePlacesGrid()
                Return OpenState.OpenedAsPlace
            End If
        End If
        Return OpenState.NotFound
    End Function

    Private Sub FillInputBoxes(ByVal stateOpened As Search.OpenState)
        If stateOpened = OpenState.OpenedAsSearch Then
            ClearUi()
            ' Only the first content entry is loaded into the search box. A carriage return in it,
            ' or in the replace text, opens that box at 120 pixels.
            If se.Content(0).IndexOf(ChrW(13)) <> -1 Then
                rowSearchBox.Height = New GridLength(120)
            End If
            If se.ReplaceWithText.IndexOf(ChrW(13)) <> -1 Then
                rowReplaceBox.Height = New GridLength(120)
            End If
            tbSearch.Text = se.Content(0)
            tbReplace.Text = se.ReplaceWithText
            ShowUndo(se.IsUndoEnabled)
            ' Setting tbReplace after ClearUi has finished runs TxtRepChanged, which marks the
            ' search unsaved; this restores the saved flag.
            se.IsSaved = True
            UpdatePlacesGrid()
        ElseIf stateOpened = OpenState.OpenedAsPlace Then
            UpdatePlacesGrid()
        End If
    End Sub

    Public Sub ShowUndo(ByVal IsUndoEnabled As Boolean)
        ' Undo visibility is changed only on the replace tab.
        If Me.tcSearch.SelectedIndex = 1 Then btnUndo.Visibility = WindowHelper.VisibilityCollapsed(IsUndoEnabled)
    End Sub

    Private Function HasFolders() As Boolean
        Dim HasFolder As Boolean = False
        For Each Place As Search.Place In se.Places.Items
            If Place.AddressType = AddressType.Folder Then HasFolder = True
        Next
        Return HasFolder
    End Function

    Private Function SafeToStart() As Boolean
        ' An open options window blocks a search and gets focus instead; an empty search box also
        ' blocks it.
        If IsWindowOpen(wOptions) Then
            wOptions.Focus()
            Return False
        Else
            If tbSearch.Text = "" Then Return False
            Return True
        End If
    End Function

    Private Sub Search(ByVal Replace As Boolean)
        ' The same button starts and stops: a busy engine is only asked to stop.
        If se.IsBusy Then
            se.StopSearching()
        Else
            If CheckInput() Then
                If SafeToStart() Then
                    If Replace Then
                        ' The active button shows its stop image, and the other button is disabled
                        ' until SearchFinished.
                        ChangeButtonImage(True, btnReplace)
                        btnSearch.IsEnabled = False
                    Else
                        ChangeButtonImage(True, btnSearch)
                        btnReplace.IsEnabled = False
                    End If
                    slPages.Value = 0
                    ' Clears what the previous run left: result rows, the throttle list and the
                    ' result commands.
                    lvResults.Items.Clear()
                    lstrPaused.Clear()
                    btnResults.IsEnabled = False
                    miViewAllResults.IsEnabled = False
                    miSaveResultAs.IsEnabled = False
                    ShowColumn(gvcSummary)
                    ' A summary column with no positive width (0, or the automatic NaN) takes half
                    ' the place column: a 300 px place column becomes 150 and 150.
                    If Not gvcSummary.Width > 0 Then
                        gvcSummary.Width = gvcPlace.Width / 2
                        gvcPlace.Width = gvcSummary.Width
                    End If
                    tResult.Enabled = True
                    tResult.Interval = 300
                    tResult.Start()
                    ' The UI text is copied into the engine just before the start.
                    se.Content = GetContent()
                    se.ReplaceWithText = tbReplace.Text
                    If Replace Then
                        se.StartSearching(SearchAction.Change)
                    Else
                        se.StartSearching(SearchAction.Find)
                    End If
                    ' After starting, the selected place, or the first place when none is
                    ' selected, becomes strSelectedPlace, so live results show for it.
                    If lvPlaces.Items.Count > 0 Then
                        If lvPlaces.SelectedItems.Count = 0 Then
                            Dim p As UI.PlaceListItem = lvPlaces.Items.Item(0)
                            strSelectedPlace = p.Address
                            lvPlaces.SelectedIndex = 0
                        Else
                            Dim p As UI.PlaceListItem = lvPlaces.SelectedItems.Item(0)
                            strSelectedPlace = p.Address
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ChangeButtonImage(ByVal IsOn As Boolean, ByVal btn As Button)
        If IsOn = True Then
            ' Any button not named "btnSearch" is treated as the replace button.
            If btn.Name = "btnSearch" Then
                imgSearchBac.Visibility = Windows.Visibility.Hidden
                imgStopSearchBac.Visibility = Windows.Visibility.Visible
                lblFind.Text = "Stop"
            Else
                imgReplaceBac.Visibility = Windows.Visibility.Hidden
                imgStopReplaceBac.Visibility = Windows.Visibility.Visible
                lblReplace.Text = "Stop"
            End If
        Else
            If btn.Name = "btnSearch" Then
                imgStopSearchBac.Visibility = Windows.Visibility.Hidden
                imgSearchBac.Visibility = Windows.Visibility.Visible
                ' Switching off also stops the button's storyboard and restores the normal image
                ' to full opacity.
                sbMoveMag.Storyboard.Stop(btnSearch)
                imgSearchBac.Opacity = 1
                lblFind.Text = "Find"
            Else
                imgStopReplaceBac.Visibility = Windows.Visibility.Hidden
                imgReplaceBac.Visibility = Windows.Visibility.Visible
                sbMoveRepMag.Storyboard.Stop(btnReplace)
                imgReplaceBac.Opacity = 1
                lblReplace.Text = "Replace"
            End If
        End If
    End Sub

    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Search(False)
    End Sub

    Private Sub btnReplace_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Search(True)
    End Sub

    Private Sub EditItem(ByVal lv As ListView, ByVal EditAddress As Boolean, ByVal HasExtension As Boolean)
        ' Needs a selected place for its container. editCurrent must already have been set by the
        ' edit-started handler.
        If Not strSelectedPlace = "" Then
            Dim li As UI.ListItem = editCurrent.DataContext
            ' In the places list, the edited item becomes the selected place.
            If lv.Name = "lvPlaces" Then strSelectedPlace = li.Address
            Dim p As Search.Place = se.Places.GetPlaceByAddress(strSelectedPlace)
            Dim atItem As Search.AddressType = p.ContainerType.GetAddressType(li.Address)
            ' Place edits show the full address. Result edits show GetName of the address, passing
            ' HasExtension for documents and True otherwise.
            If EditAddress Then
                editCurrent.Text = li.Address
            Else
                If atItem = AddressType.Document Then
                    editCurrent.Text = adrHelper.GetName(li.Address, HasExtension)
                Else
                    editCurrent.Text = adrHelper.GetName(li.Address, True)
                End If
            End If
        End If
    End Sub

    Private Sub RenameInListView(ByVal lv As ListView, ByVal OriginalAddress As String, ByVal NewAddress As String, ByVal at As Search.AddressType)
        ' Every matching item is renamed and the view is refreshed.
        For Each p As UI.ListItem In lv.Items
            If p.Address = OriginalAddress Then
                If at = AddressType.Document Then
                    p.Name = adrHelper.GetName(NewAddress, False)
                Else
                    p.Name = adrHelper.GetName(NewAddress, True)
                End If
                p.Address = NewAddress
                lv.Items.Refresh()
            End If
        Next
    End Sub

    Private Function ChangeAddress(ByVal IsAddressEdit As Boolean, ByVal HasExtension As Boolean) As Boolean
        Dim boolIsDone As Boolean = False
        Dim NewAddress As String = editCurrent.Text
        Dim li As UI.ListItem = editCurrent.DataContext
        Dim OldAddress As String = li.Address
        Dim Place As Search.Place = se.Places.GetPlaceByAddress(strSelectedPlace)
        Dim xContainerType As Search.Container = Place.ContainerType
        ' For a name edit, the new address is rebuilt from the old parent folder, a backslash, the
        ' typed name and the extension the container gives for the old address.
        If Not IsAddressEdit Then NewAddress = adrHelper.GetParentFolder(li.Address) & "\" & NewAddress & xContainerType.GetExtension(li.Address)
        Dim OldAddressType As Search.AddressType = xContainerType.GetAddressType(OldAddress)
        Dim NewAddressType As Search.AddressType = xContainerType.GetAddressType(NewAddress)
        ' If the old address is missing and the new one exists, the item is just re-pointed. If
        ' the old exists and the new is missing, the user is asked and the item is renamed through
        ' the container. If both exist, only full-address edits re-point. Identical addresses do
        ' nothing.
        If OldAddress <> NewAddress Then
            If OldAddressType = AddressType.NotFound Then
                If NewAddressType <> AddressType.NotFound Then
                    boolIsDone = True
                End If
            ElseIf NewAddressType = AddressType.NotFound Then
                Dim r As MessageBoxResult = MessageBox.Show("Do you want to rename the " & _
                                                            OldAddressType.ToString.ToLower & _
                                                            " '" & adrHelper.GetName(OldAddress, True) & _
                                                            "' to '" & adrHelper.GetName(NewAddress, True) & "'?", _
                                                            "Rename Item", _
                                                            MessageBoxButton.OKCancel, _
                                                            MessageBoxImage.Question)
                If r = Windows.MessageBoxResult.OK Then
                    If OldAddressType = AddressType.Document Then
                        boolIsDone = xContainerType.RenameItem(OldAddress, NewAddress, False)
                    Else
                        boolIsDone = xContainerType.RenameItem(OldAddress, NewAddress, True)
                    End If
                End If
            Else
                If IsAddressEdit Then
                    boolIsDone = True
                End If
            End If
            If boolIsDone Then
                ' The renamed item keeps its type, so the list names are built with the old type.
                NewAddressType = OldAddressType
                OldAddressType = AddressType.NotFound
                ' Only the place whose own address was edited is re-pointed.
                Place = se.Places.GetPlaceByAddress(OldAddress)
                If Not Place Is Nothing Then
                    Place.Address = NewAddress
                    Place.OriginalAddress = NewAddress
                    If strSelectedPlace = OldAddress Then strSelectedPlace = NewAddress
                End If
                ' The edited item, both lists and the icon are moved to the new address.
                li.Address = NewAddress
                RenameInListView(lvPlaces, OldAddress, NewAddress, NewAddressType)
                RenameInListView(lvResults, OldAddress, NewAddress, NewAddressType)
                Dim icn As Drawing.Icon = UI.ListHelper.GetIcon(ilShell, NewAddress, ilszIconSize, True)
                li.IconSource = UI.ListHelper.GetImageFromIcon(icn).Source
                OldAddress = NewAddress
            End If
        End If
        ' The box is reset to the name of the final address: the new one after success, the old
        ' one otherwise.
        If xContainerType.GetAddressType(OldAddress) = AddressType.Document Then
            editCurrent.Text = adrHelper.GetName(adrHelper.RightTrimSlash(OldAddress), False)
        Else
            editCurrent.Text = adrHelper.GetName(adrHelper.RightTrimSlash(OldAddress), True)
        End If
        ' The edit-ended handlers use this result, so a saved search stays marked saved only when
        ' the change succeeded.
        Return boolIsDone
    End Function

    Private Sub GetDragStartPosition(ByVal Position As Wnd.Point)
        ' Callers already pass a screen point, and it is converted again here. BeginDrag converts
        ' its point the same way, so both ends of the distance go through the same transform.
        pntBeginDrag = Position
        pntBeginDrag = Me.PointToScreen(pntBeginDrag)
        boolDropOut = True
    End Sub

    Private Sub BeginDrag(ByVal lv As ListView, ByVal Position As Wnd.Point, ByVal OutOfGridBounds As Boolean)
        If boolDropOut Then
            ' A drag needs a pending mouse-down and a selection.
            If lv.SelectedItems.Count <> 0 Then
                Dim dist As Double
                If OutOfGridBounds Then
                    ' OutOfGridBounds sets the distance to 21, so the drag starts at once.
                    dist = 21
                Else
                    Dim PointCurrent As New Wnd.Point(Position.X, Position.Y)
                    PointCurrent = Me.PointToScreen(PointCurrent)
                    dist = Math.Sqrt((Math.Pow(PointCurrent.X - pntBeginDrag.X, 2)) + (Math.Pow(PointCurrent.Y - pntBeginDrag.Y, 2)))
                End If
                ' The threshold is 14: moving 10 right and 10 down gives Sqrt(200) ≈ 14.1, which
                ' starts the drag.
                If dist > 14 Then
                    Dim lst As New System.Collections.Specialized.StringCollection
                    For Each i As UI.ListItem In lv.SelectedItems
                        lst.Add(i.Address)
                    Next
                    Dim File As New Wnd.DataObject
                    File.SetFileDropList(lst)
                    ' The selected addresses go out as a file drop list with Copy. DoDragDrop
                    ' returns when the drag ends, and the flag is cleared after it.
                    DragDrop.DoDragDrop(Me, File, DragDropEffects.Copy)
                    boolDropOut = False
                End If
            End If
        End If
    End Sub

    Private Sub btnSpecial_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SplitContextMenu(btnSpecial)
    End Sub

    Private Sub QueueResultPage(ByVal PageNumber As Integer)
        ' A newer request replaces one not yet loaded, so fast slider moves load only the page
        ' queued when tPage next fires.
        intQueueResultPage = PageNumber
        If Not tPage.Enabled Then
            tPage.Enabled = True
            tPage.Start()
        End If
    End Sub

    Delegate Sub FillRecentMenusDelegate()
    Delegate Sub InitWinInteropDelegate()
    Delegate Sub InitDelegate()
    Delegate Sub OpenDroppedDelegate()
    Delegate Sub GetResultPageDelegate(ByVal PageNumber As Integer)
    Delegate Sub GetPagesDelegate()

    Private Sub slPages_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        Dim PageNumber As Integer = CInt(Math.Floor(slPages.Value))
        ' Acts when the whole page number changes, or when the value is 0, so page 0 is queued
        ' again even when it was already showing. Moving from 1.4 to 1.8 stays on page 1 and does
        ' nothing.
        If oldPageSliderValue <> PageNumber Or slPages.Value = 0 Then
            PagesText()
            QueueResultPage(PageNumber)
            oldPageSliderValue = PageNumber
        End If
    End Sub

    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then
            ' Right Shift+Enter adds a line; plain Enter, or Enter with Left Shift, starts a find.
            If e.KeyboardDevice.IsKeyDown(Input.Key.RightShift) Then
                ShowMulti(tbSearch, rowSearchBox)
            Else
                Search(False)
            End If
        End If
    End Sub

    Private Sub ShowMulti(ByVal tb As TextBox, ByVal rd As RowDefinition)
        ' Opens the row to its MaxHeight, replaces the selection with WindowsBreak and puts the
        ' caret after it: "abcdef" with "cd" selected becomes "ab", the break, then "ef".
        rd.Height = New GridLength(rd.MaxHeight)
        Dim i As Integer = tb.SelectionStart
        tb.Text = tb.Text.Substring(0, i) & tb.Text.Substring(i + tb.SelectionLength)
        tb.Text = tb.Text.Insert(i, WindowHelper.WindowsBreak)
        i += WindowHelper.WindowsBreak.Length
        tb.SelectionStart = i
    End Sub

    Private Sub HideMulti(ByVal rd As RowDefinition)
        rd.Height = New GridLength(rd.MinHeight)
    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles tbSearch.TextChanged
        InputChanged(sender)
    End Sub

    Private Sub InputChanged(ByVal SearchTextBox As Object)
        Dim hasInput As Boolean
        If Not SearchTextBox Is Nothing Then
            Dim tb As TextBox = SearchTextBox
            ' The box passed must not be empty, but the comparison is between the engine's content
            ' and the search box through GetContent, whichever box was passed.
            hasInput = tb.Text.Length > 0 And Not se.Content.SequenceEqual(GetContent)
            If hasInput Then
                se.IsSaved = False
            End If
        End If
        boolActionsEnabled = se.Places.Count > 0 And tbSearch.Text <> ""
        ShowActions(boolActionsEnabled)
    End Sub

    Public Function CheckInput() As Boolean
        InputChanged(tbSearch)
        ' The replace box is checked only when the search box check enabled the actions.
        If boolActionsEnabled Then InputChanged(tbReplace)
        Return boolActionsEnabled
    End Function

    Public Sub ShowActions(ByVal ActionsEnabled As Boolean)
        btnSearch.IsEnabled = ActionsEnabled
        ' Replace is usable only on tab 1 of tcSearch.
        If ActionsEnabled And Me.tcSearch.SelectedIndex = 1 Then
            btnReplace.IsEnabled = True
        Else
            btnReplace.IsEnabled = False
        End If
    End Sub

    Private Function GetContent() As List(Of String)
        Dim stCntnt As New List(Of String)
        stCntnt.Add(tbSearch.Text)
        Return stCntnt
    End Function

    Private Function Save(ByVal ShowSaveDialog As Boolean) As Boolean
        ' The UI text is copied into the engine before either kind of save.
        se.Content = GetContent()
        se.ReplaceWithText = tbReplace.Text
        Dim sfdSearch As New Forms.SaveFileDialog
        ' A search that has a document address saves in place unless Save As forced the dialog.
        If se.DocumentAddress <> "" And Not ShowSaveDialog Then
            se.Save(se.DocumentAddress)
        Else
            sfdSearch.Title = "Save your search"
            sfdSearch.Filter = "Search Files (*" & se.SearchExtension & ")|*" & se.SearchExtension
            sfdSearch.DefaultExt = se.SearchExtension
            If se.DocumentAddress = "" Then
                sfdSearch.InitialDirectory = strLastFolderAddress
                sfdSearch.FileName = "Untitled Search" & se.SearchExtension
            Else
                sfdSearch.FileName = se.Title & se.SearchExtension
                ' The start folder is the document's address up to its last backslash: "C:\s\name"
                ' gives "C:\s".
                sfdSearch.InitialDirectory = se.DocumentAddress.Substring(0, se.DocumentAddress.LastIndexOf("\"))
            End If
            If sfdSearch.ShowDialog = Forms.DialogResult.OK Then
                ' Only a successful save updates the title, the remembered folder and the recent
                ' menus. The method returns True once the dialog is accepted.
                If se.Save(sfdSearch.FileName) Then
                    ChangeTitle()
                    strLastFolderAddress = adrHelper.GetParentFolder(sfdSearch.FileName)
                    FillRecentMenus()
                End If
            Else
                tbSearch.Focus()
                ' Dismissing the dialog returns False, which NewSearch passes back, so closing or
                ' clearing stops.
                Return False
            End If
        End If
        tbSearch.Focus()
        Return True
    End Function

    Private Sub Settings()
        ' Toggles the options window; the search buttons stay disabled while it is open.
        If IsWindowOpen(wOptions) Then
            wOptions.Close()
            ShowActions(True)
        Else
            OpenWindow(wOptions, "Settings", Me, False)
            ShowActions(False)
        End If
    End Sub

    Public Sub Help(ByVal IsAdvanced As Boolean)
        Dim About As About = OpenWindow(wAbout, "About", Me, False)
        ' When wAbout counts as open, a False from ShowHelp closes it; otherwise ShowHelp's result
        ' is ignored.
        If IsWindowOpen(wAbout) Then
            If Not About.ShowHelp(IsAdvanced) Then wAbout.Close()
        Else
            About.ShowHelp(IsAdvanced)
        End If
    End Sub

    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Blank()
    End Sub

    Private Sub Blank()
        ' NewSearch's Yes and OK paths return True without clearing, so clearing here covers them.
        If NewSearch() Then
            se.Clear()
            ClearUi()
            Me.tbSearch.Focus()
        End If
    End Sub

    Private Sub ShowOpenDialog()
        Dim FileDialog As New ShellOpenFileDialog(Me, strLastFolderAddress)
        ' OpenDocuments runs only when the dialog returns addresses.
        If FileDialog.Address IsNot Nothing Then
            OpenDocuments(FileDialog.Address.ToArray, se.GetContainerType("Windows"))
        End If
        Me.tbSearch.Focus()
    End Sub

    Private Sub SplitContextMenu(ByVal SplitButton As Control)
        SplitButton.ContextMenu.PlacementTarget = SplitButton
        SplitButton.ContextMenu.Placement = Primitives.PlacementMode.Bottom
        SplitButton.ContextMenu.IsOpen = True
    End Sub

    Private Sub btnResults_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strResultList As String = se.Places.GetPlaceByAddress(strSelectedPlace).ResultAddress
        OpenPage(strResultList)
    End Sub

    Private Sub miSaveAs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Save(True)
    End Sub

    Private Sub miZoomIn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ResizeLists(ImageListSize.LargeIcons)
    End Sub

    Private Sub miZoomOut_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ResizeLists(ImageListSize.SmallIcons)
    End Sub

    Private Sub ResizeLists(ByVal Size As ImageListSize)
        ' The size is kept for later icons and written by SaveSettings on close.
        ilszIconSize = Size
        UI.ListHelper.ResizePlaces(ilShell, lvPlaces, Size, xContainerType)
        UI.ListHelper.ResizeResults(ilShell, lvResults, Size, xContainerType)
    End Sub

    Private Sub miViewAllResults_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' An empty name returns the path of a merged file, which is then opened.
        ' miSaveResultAs_Click passes a chosen file name instead.
        Dim strPagesFile As String = se.MergeResults("")
        OpenPage(strPagesFile)
    End Sub

    Private Sub miSaveResultAs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sfdResults As New Forms.SaveFileDialog
        sfdResults.Title = "Save the result of the search"
        sfdResults.Filter = "Search Result Files (*" & se.ResultExtension & ")|*" & se.ResultExtension
        sfdResults.DefaultExt = se.ResultExtension
        If se.DocumentAddress = "" Then
            sfdResults.InitialDirectory = strLastFolderAddress
            sfdResults.FileName = "Untitled Search Result" & se.ResultExtension
        Else
            sfdResults.FileName = se.Title & se.ResultExtension
            sfdResults.InitialDirectory = se.DocumentAddress.Substring(0, se.DocumentAddress.LastIndexOf("\"))
        End If
        If sfdResults.ShowDialog = Forms.DialogResult.OK Then
            se.MergeResults(sfdResults.FileName)
        End If
    End Sub

    Private Sub Undo()
        ' The result rows are cleared before undoing. Undo stays enabled only while the engine
        ' reports backups.
        lvResults.Items.Clear()
        If se.Undo Then
            btnUndo.IsEnabled = se.HasBackups
        End If
    End Sub

    Private Sub btnUndo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Undo()
    End Sub

    Private Sub PlacerMain_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown
        ' Any key pressed with Ctrl is marked handled, including keys with no shortcut here.
        If e.KeyboardDevice.IsKeyDown(Input.Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Input.Key.RightCtrl) Then
            If e.Key = Input.Key.N Then
                Blank()
            ElseIf e.Key = Input.Key.O Then
                ShowOpenDialog()
            ElseIf e.Key = Input.Key.S Then
                Save(False)
                Me.tbSearch.Focus()
            ElseIf e.Key = Input.Key.T Then
                Settings()
            ElseIf e.Key = Input.Key.F Then
                Me.tcSearch.SelectedIndex = 0
                ShowFind()
            ElseIf e.Key = Input.Key.R Then
                Me.tcSearch.SelectedIndex = 1
                ShowReplace()
            ElseIf e.Key = Input.Key.Z Then
                If btnUndo.IsEnabled Then Undo()
            End If
            e.Handled = True
        ElseIf e.Key = Input.Key.F1 Or e.Key = Input.Key.Help Then
            Help(False)
        ElseIf e.Key = Input.Key.Escape Then
            ' Escape cancels a rename first. With nothing being edited, it closes the window,
            ' which goes through PlacerMain_Closing.
            If editCurrent Is Nothing Then
                Me.Close()
            Else
                editCurrent.CancelEdit()
            End If
        ElseIf e.KeyboardDevice.IsKeyDown(Input.Key.LeftAlt) Or e.KeyboardDevice.IsKeyDown(Input.Key.RightAlt) Then
            Me.btnSplitSave_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub PlaceRightClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As ListViewItem = sender
        Dim li As UI.ListItem = item.Content
        cmShell.ShowShellMenu(se, Me, lvPlaces, item, li.Address)
    End Sub

    Private Sub ResultRightClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As ListViewItem = sender
        Dim li As UI.ListItem = item.Content
        cmShell.ShowShellMenu(se, Me, lvResults, item, li.Address)
    End Sub

    Private Sub ItemDoubleClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As ListViewItem = sender
        Dim li As UI.ListItem = item.Content
        OpenPage(li.Address)
    End Sub

    Private Sub ResultClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub

    Private Sub PlaceClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As ListViewItem = sender
        Dim li As UI.ListItem = item.Content
        ' Clicking the place that is already selected does nothing. A newly clicked place loads
        ' its first page straight away once the search has Completed, without waiting for tPage.
        If Not strSelectedPlace = li.Address Then
            strSelectedPlace = li.Address
            If se.Completed Then
                GetPages()
                PagesText()
                slPages.Value = 0
                GetResultPage(0)
            End If
        End If
    End Sub

    Private Sub ItemMouseDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' A drag start is recorded only when no rename is active.
        If editCurrent Is Nothing Then GetDragStartPosition(Me.PointToScreen(Mouse.GetPosition(Me)))
    End Sub

    Private Sub PlaceMouseMove(ByVal sender As Object, ByVal e As RoutedEventArgs)
        BeginDrag(lvPlaces, Me.PointToScreen(Mouse.GetPosition(Me)), False)
    End Sub

    Private Sub ResultMouseMove(ByVal sender As Object, ByVal e As RoutedEventArgs)
        BeginDrag(lvResults, Me.PointToScreen(Mouse.GetPosition(Me)), False)
    End Sub

    Private Sub PlaceKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Dim item As ListViewItem = sender
        Dim li As UI.ListItem = item.Content
        Select Case e.Key
            Case Input.Key.Enter
                OpenPage(li.Address)
            Case Input.Key.Delete
                ' Delete uses the selected place's container to delete the list's selected items.
                Dim xContainerType As Search.Container = se.Places.GetPlaceByAddress(strSelectedPlace).ContainerType
                UI.ListHelper.DeleteSelected(Me, lvPlaces, xContainerType)
        End Select
    End Sub

    Private Sub ResultKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Dim item As ListViewItem = sender
        Dim li As UI.ListItem = item.Content
        Select Case e.Key
            Case Input.Key.Enter
                OpenPage(li.Address)
            Case Input.Key.Delete
                Dim xContainerType As Search.Container = se.Places.GetPlaceByAddress(strSelectedPlace).ContainerType
                UI.ListHelper.DeleteSelected(Me, lvResults, xContainerType)
        End Select
    End Sub

    Private Sub PlaceEditStarted(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' editCurrent is set first so StopEditing can cancel the edit when a search is running.
        editCurrent = e.Source
        If se.IsBusy Then
            StopEditing()
        Else
            EditItem(lvPlaces, True, True)
        End If
    End Sub

    Private Sub PlaceEditEnded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim eb As PrideTro.Placer.UI.Editing.EditBox = sender
        If eb.IsCancelled Then
            ' A cancelled edit restores the box from its stored Value.
            eb.Text = eb.Value.ToString
        Else
            ' Place edits change the full address.
            Dim b As Boolean = ChangeAddress(True, True)
            If se.IsSaved Then se.IsSaved = b
        End If
        editCurrent = Nothing
    End Sub

    Private Sub ResultEditStarted(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        editCurrent = e.Source
        If se.IsBusy Then
            StopEditing()
        Else
            EditItem(lvResults, False, False)
        End If
    End Sub

    Private Sub SubfoldersClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cb As CheckBox = sender
        Dim li As UI.ListItem = cb.DataContext
        If se.IsBusy Then
            ' During a search the check box is reset to the engine's value, so the subfolder
            ' option cannot change mid-run.
            cb.IsChecked = se.Places.GetPlaceByAddress(li.Address).Recurse
        Else
            se.Places.GetPlaceByAddress(li.Address).Recurse = cb.IsChecked
        End If
    End Sub

    Private Sub miHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Help(False)
    End Sub

    Private Sub miWeb_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        OpenPage(My.Settings.ProductAddress)
    End Sub

    Public Sub CollapseRecurse()
        If HasFolders() Then
            ShowColumn(gvcSubfolders)
        Else
            HideColumn(gvcSubfolders)
        End If
    End Sub

    Private Sub ShowColumn(ByVal Column As GridViewColumn)
        If Not gvPlaces.Columns.Contains(Column) Then
            ' A removed column is kept in its field and re-added at the end of the column list.
            gvPlaces.Columns.Add(Column)
        End If
    End Sub

    Private Sub HideColumn(ByVal Column As GridViewColumn)
        If gvPlaces.Columns.Contains(Column) Then
            gvPlaces.Columns.Remove(Column)
        End If
    End Sub

    Private Sub PlacerMain_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        Dim DefaultSize As Drawing.Size = My.Settings.MainSize
        ' Width is NaN unless it was set, and NaN > 0 is False, so the saved size is applied only
        ' when the window already has a set width.
        If Me.Width > 0 Then
            Me.Width = DefaultSize.Width
            Me.Height = DefaultSize.Height
        End If
        Dim DefaultPosition As Drawing.Point = My.Settings.MainPos
        ' The saved position is used only when both coordinates are above zero, so a window saved
        ' at x = 0 opens at the default position.
        If DefaultPosition.X > 0 And DefaultPosition.Y > 0 Then
            Top = DefaultPosition.Y
            Left = DefaultPosition.X
        End If
    End Sub

    Private Sub InitWinInterop()
        ' Runs on its own thread started by PlacerMain_Loaded. It creates the shell image list at
        ' the saved icon size, and the shared context menu that WndProc and the right-click
        ' handlers use.
        ilszIconSize = CType(My.Settings.IconSize, ImageListSize)
        ilShell = New ShellImageList(ilszIconSize)
        cmShell = New ShellContextMenu
    End Sub

    ''' <summary>
    ''' Posted by PlacerMain_Loaded: fills the regex menu, hooks WndProc into the window and leaves
    ''' the window as a blank search shows it. A place the command line opened first is kept.
    ''' </summary>
    Private Sub Init()
        FillRegExMenu()
        cmRegEx.AddHandler(MenuItem.ClickEvent, New RoutedEventHandler(AddressOf RegexMenuItemClicked))
        Interop.HwndSource.FromHwnd(New Interop.WindowInteropHelper(Me).Handle).AddHook(AddressOf WndProc)
        ' The Nothing check covers Init running before CreateSearch has set se.
        If se Is Nothing OrElse se.Places.Count = 0 Then ClearUi()
        tbSearch.Focus()
    End Sub

    ''' <summary>
    ''' Keeps the window's position for SaveSettings.
    ''' </summary>
    Private Sub wMain_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        pWMain = New Wnd.Point(Left, Top)
    End Sub

    Private Sub PlacerMain_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        RemoveBackground(Me, True)
        ' A True from GetArgs means msiexec was started with /x, so the window closes without
        ' loading.
        If GetArgs() Then
            Close()
        Else
            AddMargin()
            ' The two threads run alongside the posted Init. CreateSearch posts FillRecentMenus
            ' and OpenDropped at Normal priority, which the dispatcher runs before the
            ' Background-priority Init when both are waiting.
            Dim iThread As New System.Threading.Thread(AddressOf InitWinInterop)
            iThread.Start()
            Dim sThread As New System.Threading.Thread(AddressOf CreateSearch)
            sThread.Start()
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New InitDelegate(AddressOf Init))
            ' Help opens on the first run or when the ShowHelp setting is on; SaveSettings clears
            ' FirstTime on close.
            If My.Settings.ShowHelp Or My.Settings.FirstTime Then
                Help(False)
            End If
        End If
    End Sub

    Private Sub CreateSearch()
        ' Runs on a background thread, and the UI work it triggers is posted to the dispatcher.
        se = New Search.PlacerEngine
        xContainerType = se.GetContainerType("Windows")
        AddHandler se.ResultSent, AddressOf GetResult
        AddHandler se.Changed, AddressOf SearchChanged
        AddHandler se.Cleared, AddressOf SearchCleared
        se.Recent.Load(My.Settings.RecentSearches)
        ' tResult is created at 1000 ms and tPage at 300 ms; neither is started here.
        tResult = New Timers.Timer(1000)
        tPage = New Timers.Timer(300)
        AddHandler tResult.Elapsed, AddressOf tResult_Tick
        AddHandler tPage.Elapsed, AddressOf tPage_Tick
        se.Clear()
        ' The recent menus and the command-line document are loaded once the engine exists.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New FillRecentMenusDelegate(AddressOf FillRecentMenus))
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, New OpenDroppedDelegate(AddressOf OpenDropped))
    End Sub

    Private Sub OpenDropped()
        If Not arStrDropped Is Nothing Then
            Try
                Dim addresses(0) As String
                ' Element 1 is the first argument after the program path. An error is shown with
                ' the argument count.
                addresses(0) = arStrDropped(1)
                OpenDocuments(addresses, se.GetContainerType("Windows"))
            Catch ex As Exception
                MessageBox.Show(ex.Message & " - " & arStrDropped.Length.ToString)
            End Try
        End If
    End Sub

    Private Sub PlacerMain_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        ' Entering the window clears a pending drag start, so the next drop is treated as one from
        ' outside.
        boolDropOut = False
    End Sub

    Private Sub miAbout_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The same toggle as Help, with ShowAbout in place of ShowHelp.
        Dim About As About = OpenWindow(wAbout, "About", Me, False)
        If IsWindowOpen(wAbout) Then
            If Not About.ShowAbout Then wAbout.Close()
        Else
            About.ShowAbout()
        End If
    End Sub

    Private Sub ShowMenu()
        If pnlMenu.Visibility = Windows.Visibility.Visible Then
            pnlMenu.Visibility = Windows.Visibility.Collapsed
        Else
            pnlMenu.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub btnSplitTools_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        SplitContextMenu(btnSplitTools)
    End Sub

    Private Sub btnTools_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Settings()
    End Sub

    Private Sub btnSplitSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        SplitContextMenu(btnSplitSave)
    End Sub

    Private Sub miSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Save(False)
    End Sub

    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As Button = e.Source
        ' Clicks whose source is btnSplitOpen2 are ignored here.
        If b.Name <> "btnSplitOpen2" Then
            ShowOpenDialog()
        End If
    End Sub

#Region "Box Resizing"

    Private Sub SearchBoxResized(ByVal sender As Object, ByVal e As System.EventArgs)
        TxtGridResized(tbSearch, rowSearchBox)
    End Sub

    Private Sub ReplaceBoxResized(ByVal sender As Object, ByVal e As System.EventArgs)
        TxtGridResized(tbReplace, rowReplaceBox)
    End Sub

    Private Sub TxtGridResized(ByVal txt As TextBox, ByVal row As RowDefinition)
        ' At 56 pixels or less the box is single-line: returns are refused and everything from the
        ' first carriage return on is cut, so "a", CR, LF, "b" becomes "a".
        If row.ActualHeight <= 56 Then
            txt.AcceptsReturn = False
            Dim i As Integer = txt.Text.IndexOf(ChrW(13))
            If i > -1 Then txt.Text = txt.Text.Substring(0, i)
            txt.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
            txt.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden
        Else
            txt.AcceptsReturn = True
            txt.VerticalScrollBarVisibility = ScrollBarVisibility.Visible
            txt.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
        End If
    End Sub

#End Region

    Private Sub btnSplitOpenClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As Button = e.Source
        ' The recent list is rebuilt just before the menu opens.
        FillRecentMenus()
        SplitContextMenu(b)
    End Sub

    Private Sub TxtRepChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ' The first change after a save marks the search unsaved and shows New; changes made by
        ' ClearUi are ignored.
        If se.IsSaved And Not boolClearingUi Then
            se.IsSaved = False
            btnNew.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub FillRecentMenus()
        ' Each call to GetRecent also saves the settings, so this saves them twice.
        GetRecent(btnSplitOpen)
        GetRecent(btnRecent)
    End Sub

    Private Sub DblClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim obj As FrameworkElement = e.OriginalSource
        ' Only double-clicks on background elements reach the window helper, so double-clicks on
        ' controls keep their own meaning.
        If obj.GetType Is GetType(Controls.Border) Or _
           obj.GetType Is GetType(Controls.Primitives.TabPanel) Or _
           obj.GetType Is GetType(Controls.ScrollViewer) Then
            WindowHelper.DblClick(Me)
        End If
    End Sub

    Private Sub NonRectangularWindowDragMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        WindowHelper.NonRectangularWindowDragMove(Me)
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnMin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub PStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A maximized window gets a solid grey background and a 4 pixel margin; other states go
        ' back through RemoveBackground and AddMargin.
        If wMain.WindowState = WindowState.Maximized Then
            wMain.Background = New Media.SolidColorBrush(Media.Color.FromRgb(145, 145, 145))
            gridOuter.Margin = New Thickness(4)
        Else
            RemoveBackground(Me, True)
            AddMargin()
        End If
    End Sub

    Public Sub AddMargin()
        Dim intMargin As Integer = 4
        ' No margin when IsAero is true, and 4 pixels otherwise.
        If IsAero Then intMargin = 0
        gridOuter.Margin = New Thickness(intMargin)
    End Sub

    Private Sub ResultEditEnded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim eb As PrideTro.Placer.UI.Editing.EditBox = sender
        If eb.IsCancelled Then
            eb.Text = eb.Value.ToString
        Else
            ' Result edits change only the name; the extension is taken from the old address.
            Dim b As Boolean = ChangeAddress(False, False)
            If se.IsSaved Then se.IsSaved = b
        End If
        editCurrent = Nothing
    End Sub

    Private Sub LoseEditFocus(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim obj As FrameworkElement = e.OriginalSource
        ' A mouse-down anywhere except the edit box's text part cancels the rename.
        If Not obj.Name = "PART_TextBlockPart" Then
            StopEditing()
        End If
    End Sub

    Private Sub ListSizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        ' Lists under 42 pixels high hide their vertical scroll bar, and taller ones show it when
        ' their content overflows.
        If e.NewSize.Height < 42 Then
            Dim sv As ScrollViewer = UI.WindowHelper.FindVisualChildByName(Of ScrollViewer)(sender, "svLv")
            sv.VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Hidden
        Else
            Dim sv As ScrollViewer = WindowHelper.FindVisualChildByName(Of ScrollViewer)(sender, "svLv")
            sv.VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto
        End If
    End Sub

    Private Sub txtReplace_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Any Enter in the replace box adds a line, while the search box needs Right Shift.
        If e.Key = Input.Key.Enter Then ShowMulti(tbReplace, rowReplaceBox)
    End Sub

    Private Sub txtReplace_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Delete Or e.Key = Input.Key.Back Then
            If tbReplace.Text = "" Then
                If boolSingleLine(1) Then
                    HideMulti(rowReplaceBox)
                Else
                    boolSingleLine(1) = True
                End If
            Else
                ' Text left in the box disarms the collapse, so the next Delete or Backspace that
                ' empties it only arms it again.
                boolSingleLine(1) = False
            End If
        End If
    End Sub

    Private Sub txtSearch_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Delete Or e.Key = Input.Key.Back Then
            If tbSearch.Text = "" Then
                If boolSingleLine(0) Then
                    HideMulti(rowSearchBox)
                Else
                    boolSingleLine(0) = True
                End If
            Else
                boolSingleLine(0) = False
            End If
        End If
    End Sub
End Class
