' Runs a multi-threaded find-and-replace over files and folder trees. A regular expression built
' from the first content entry is matched against folder names, document names and document
' content, and in Change mode each match is renamed or rewritten. StartSearching checks the
' settings, creates a session folder holding a copy of the settings and one XML log per place,
' then starts one worker per place; each worker walks its place through ProcessPlace, and every
' result passes through UpdateResult into that place's log and out as a ResultSent event. Open and
' Save read and write the settings as a search document, while GetResultPage and MergeResults read
' the logs back. Before content is changed a copy goes to a backup folder, which Undo, GetBackups
' and ProcessBackups use to roll back the newest undoable session. boolStop is shared by all of
' this: setters ignore values while it is false, workers poll it to halt, and the last worker to
' finish sets it again.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' One instance holds a single search's settings and the state of its current run. Every worker
''' thread started by StartThreads reads these same fields, so settings must stay fixed while IsBusy
''' is true, and the setters below enforce that.
''' </summary>
Public Class PlacerEngine

    ''' <summary>
    ''' Set by Clear from Timestamp, or taken from the id attribute of an opened search document. It
    ''' names the folder under "&lt;SaveToFolder&gt;\&lt;product&gt; Sessions" that holds every
    ''' session of this search, and the matching folder inside each backup folder.
    ''' </summary>
    Private strSearchId As String
    Private strProductName As String = "Placer"
    Private strProductVersion As String = "2.6.0.1"
    Private dtDateVersion As Date = New Date(2009, 11, 10)
    Private strOrganizationName As String = "PrideTro"
    Private strProductUrl As String = "http://www.pridetro.example/products/placer"
    ''' <summary>
    ''' SaveSearch writes the per-session copy of the settings as "&lt;searchId&gt;" plus this
    ''' extension, and GetBackups finds that copy by it.
    ''' </summary>
    Private strSearchExt As String = ".rf" 'Renamefiles file extension.
    ''' <summary>
    ''' Used for each place's log (Path0, Path1, ...) and for the file MergeResults builds, so any
    ''' "*.xml" file in a session folder is treated as a place log.
    ''' </summary>
    Private strResultExt As String = ".xml" 'Result file extension.
    ''' <summary>
    ''' Backup copies are named "&lt;result Id&gt;" plus this extension. ProcessDocument returns at
    ''' once for files with this extension, so earlier backups are never searched or changed.
    ''' </summary>
    Private strBackupExt As String = ".brf" 'Backup file extension.
    ''' <summary>
    ''' Space-separated file patterns such as "*.txt *.log". GetFileTypes splits them into
    ''' astrFileTypes at the start of each run.
    ''' </summary>
    Private strTypes As String
    Private strDefaultTypes As String = "*.*"
    ''' <summary>
    ''' These patterns only matter when a type pattern is "*.*". IsInTypes then rejects files whose
    ''' extension appears here.
    ''' </summary>
    Private strDefaultExcludedTypes As String = "*.exe *.dll *.zip *.gif *.jpg *.png *.ico"
    Private strExcludedTypes As String
    ''' <summary>
    ''' Set once in the constructor from GetFilters. It is true only when a content plug-in marked
    ''' as default has loaded, and StartSearching refuses to run while it is false.
    ''' </summary>
    Private boolDefaultFilterExists As Boolean = False

    Private adrHelper As New Address
    Private strSelectedAddress As String

    Private strSessionId As String

    Private dteStarted, dteEnded As Date

    ''' <summary>
    ''' Only item 0 is used as the find pattern, in CreateExpression, SaveSearch and CreateResults.
    ''' StartSearching refuses to run while the list is empty.
    ''' </summary>
    Private lstrContent As List(Of String)
    Private strReplaceWith As String

    ''' <summary>
    ''' Counts the places whose worker has not finished. It is set before any worker starts and
    ''' decremented atomically in PlaceProcessed.
    ''' </summary>
    Private intUnprocessed As Integer

    Private reGlobal As Regex
    ''' <summary>
    ''' Path of the search document last opened or saved. An empty value means the search is
    ''' untitled, which MergeResults uses to choose a default file name.
    ''' </summary>
    Private strSearchAddress As String
    Private strSessionAddress As String

    Private plPlaces As Places
    Private aSearch As SearchAction
    ''' <summary>
    ''' None, Save or Restore. A run with undo enabled uses Save, and the session copy of the
    ''' settings records Save as Restore, which is the mark GetBackups looks for to list a session
    ''' as undoable.
    ''' </summary>
    Private baBackup As BackupState

    Private boolMatchCase As Boolean
    ''' <summary>
    ''' True while idle. Each setter checks it, so settings cannot change mid-run. StartThreads
    ''' clears it, workers poll it to stop early, and PlaceProcessed sets it again when the last
    ''' place finishes.
    ''' </summary>
    Private boolStop As Boolean = True
    Private boolCompleted As Boolean = False
    Private boolSaved As Boolean = True

    Private astrFileTypes As String()
    Private astrExcludedFileTypes As String()
    ''' <summary>
    ''' With Normal, CreateExpression escapes the regex metacharacters so the text is matched
    ''' literally. Other techniques pass the text to Regex as written.
    ''' </summary>
    Private stCurrent As SearchTechnique
    Private strOpenAction As String

    ''' <summary>
    ''' Either "Text" or "Hex". Hex content is searched as a string of hexadecimal digits, and name
    ''' matching, folder name matching and case-sensitive matching are then turned off.
    ''' </summary>
    Private strContentType As String

    ''' <summary>
    ''' When false, a failed replace clears the file's attributes before the one retry in
    ''' ProcessContent. When true, the retry runs on the file as it is.
    ''' </summary>
    Private boolProtect As Boolean

    ''' <summary>
    ''' Compared against file length as dSizeMaxMb * 1,000,000 bytes. With 2.0, a file of 2,000,001
    ''' bytes is logged as an error and not searched.
    ''' </summary>
    Private dSizeMaxMb As Double = 2.0

    Private strSaveToDefault As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    ''' <summary>
    ''' strXsl is the stylesheet instruction written at the top of each place log, so the log opens
    ''' with Result.xsl from the program folder.
    ''' </summary>
    Private strXsl, strXslUrl As String

    ''' <summary>
    ''' The three search scopes. StartSearching refuses to run when all three are false.
    ''' </summary>
    Private boolFolderName As Boolean = True
    Private boolDocumentName As Boolean = True
    Private boolDocumentContent As Boolean = True

    ''' <summary>
    ''' Set on Open to the number of undoable sessions that GetBackups finds.
    ''' </summary>
    Private intUndoLevel As Integer
    Private strSaveToFolder As String
    Private boolCloseAction As Boolean
    ''' <summary>
    ''' Page size used by GetResultPage. Page n covers result Ids n*intResultsPerPage through
    ''' n*intResultsPerPage + intResultsPerPage - 1.
    ''' </summary>
    Private intResultsPerPage As Integer = 20

    ''' <summary>
    ''' Rebuilt by Undo from the undoable sessions, with the date parsed from each session's folder
    ''' name. It is sorted newest first, so row 0 is the session undone.
    ''' </summary>
    Private dtBackup As DataTable

    Private recentCurrent As Recent

#Region " Events "
    ''' <summary>
    ''' Each event carries a Result. Settings events (Changed, Cleared, Loaded) use Id -1, while
    ''' search events carry the result Id given by the Process methods.
    ''' </summary>
    Public Shadows Event Started(ByVal source As Object, ByVal e As Result)
    Public Shadows Event Stopped(ByVal source As Object, ByVal e As Result)
    Public Shadows Event ResultSent(ByVal source As Object, ByVal e As Result)
    Public Shadows Event Changed(ByVal source As Object, ByVal e As Result)
    Public Shadows Event Cleared(ByVal source As Object, ByVal e As Result)
    Public Shadows Event Loaded(ByVal source As Object, ByVal e As Result)

    ''' <summary>
    ''' Overridable, so a derived class can act on a result before the event is raised or stop it
    ''' being raised.
    ''' </summary>
    Public Overridable Sub OnStarted(ByVal e As Result)
        RaiseEvent Started(Me, e)
    End Sub
    Public Overridable Sub OnStopped(ByVal e As Result)
        RaiseEvent Stopped(Me, e)
    End Sub
    Public Overridable Sub OnResultSent(ByVal e As Result)
        RaiseEvent ResultSent(Me, e)
    End Sub
    Public Overridable Sub OnChanged(ByVal e As Result)
        RaiseEvent Changed(Me, e)
    End Sub
    Public Overridable Sub OnCleared(ByVal e As Result)
        RaiseEvent Cleared(Me, e)
    End Sub
    Public Overridable Sub OnLoaded(ByVal e As Result)
        RaiseEvent Loaded(Me, e)
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Action() As SearchAction
        Get
            Return aSearch
        End Get
    End Property

    ''' <summary>
    ''' Reading this runs GetBackups, which deletes every session folder of this search that cannot
    ''' be undone, except the current session.
    ''' </summary>
    Public ReadOnly Property HasBackups() As Boolean
        Get
            Return (GetBackups.Length <> 0)
        End Get
    End Property

    Public ReadOnly Property Recent() As Recent
        Get
            Return recentCurrent
        End Get
    End Property
    Public ReadOnly Property Completed() As Boolean
        Get
            Return boolCompleted
        End Get
    End Property

    ''' <summary>
    ''' Like most setters below, a value is taken only while no search runs (boolStop true) and is
    ''' dropped silently otherwise. Taking it marks the search unsaved and raises Changed with Id
    ''' -1.
    ''' </summary>
    Public Property OrganizationName() As String
        Get
            Return strOrganizationName
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                strOrganizationName = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property ProductUrl() As String
        Get
            Return strProductUrl
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                strProductUrl = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return strProductName
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                strProductName = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property Version() As String
        Get
            Return strProductVersion
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                strProductVersion = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters, this one does not check boolStop and does not mark the search
    ''' unsaved.
    ''' </summary>
    Public Property VersionDate() As Date
        Get
            Return dtDateVersion
        End Get
        Set(ByVal Value As Date)
            dtDateVersion = Value
        End Set
    End Property

    Private boolEnableUndo As Boolean = False
    ''' <summary>
    ''' Keeps baBackup in step: True selects Save, so the next Change run backs up files, and False
    ''' selects None.
    ''' </summary>
    Public Property IsUndoEnabled() As Boolean
        Get
            Return boolEnableUndo
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolEnableUndo = Value
                If Value = True Then
                    baBackup = BackupState.Save
                Else
                    baBackup = BackupState.None
                End If
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Private boolFormatUpgrade As Boolean = True
    Public Property FormatUpgrade() As Boolean
        Get
            Return boolFormatUpgrade
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolFormatUpgrade = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not written by SaveSearch, so changing it neither marks the search unsaved nor raises
    ''' Changed.
    ''' </summary>
    Public Property ResultsPerPage() As Integer
        Get
            Return intResultsPerPage
        End Get
        Set(ByVal Value As Integer)
            If boolStop = True Then
                intResultsPerPage = Value
            End If
        End Set
    End Property

    Public Property SizeLimitMB() As Double
        Get
            Return dSizeMaxMb
        End Get
        Set(ByVal Value As Double)
            If boolStop = True Then
                dSizeMaxMb = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty stored folder falls back to the application data folder, so every session and
    ''' result path built from this property always has a root.
    ''' </summary>
    Public Property SaveToFolder() As String
        Get
            If strSaveToFolder = "" Then
                Return strSaveToDefault
            Else
                Return strSaveToFolder
            End If
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                ' A blank or whitespace value stores the default folder rather than an empty
                ' string.
                If Value.Trim = "" Or Value = Nothing Then
                    strSaveToFolder = strSaveToDefault
                Else
                    strSaveToFolder = Value
                End If
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public ReadOnly Property DefaultSaveToFolder() As String
        Get
            Return strSaveToDefault
        End Get
    End Property

    Public Property IsSaved() As Boolean
        Get
            Return boolSaved
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolSaved = Value
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property SearchInFolderName() As Boolean
        Get
            Return boolFolderName
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolFolderName = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property SearchInDocumentName() As Boolean
        Get
            Return boolDocumentName
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolDocumentName = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property SearchInDocument() As Boolean
        Get
            Return boolDocumentContent
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolDocumentContent = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True from StartThreads until PlaceProcessed sees the last place finish, or until
    ''' StopSearching sets boolStop.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return Not boolStop
        End Get
    End Property

    Public Property MatchCase() As Boolean
        Get
            Return boolMatchCase
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolMatchCase = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public ReadOnly Property Places() As Places
        Get
            Return plPlaces
        End Get
    End Property

    ''' <summary>
    ''' The setter replaces the list object itself. Code that still holds the old list no longer
    ''' affects the search.
    ''' </summary>
    Public Property Content() As List(Of String)
        Get
            Return lstrContent
        End Get
        Set(ByVal Value As List(Of String))
            If boolStop = True Then
                lstrContent = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property Technique() As SearchTechnique
        Get
            Return stCurrent
        End Get
        Set(ByVal Value As SearchTechnique)
            If boolStop = True Then
                stCurrent = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property ReplaceWithText() As String
        Get
            Return strReplaceWith
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                strReplaceWith = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public ReadOnly Property SearchExtension() As String
        Get
            Return strSearchExt
        End Get
    End Property

    Public ReadOnly Property ResultExtension() As String
        Get
            Return strResultExt
        End Get
    End Property

    Public ReadOnly Property BackupExtension() As String
        Get
            Return strBackupExt
        End Get
    End Property

    Public Property DocumentTypes() As String
        Get
            Return strTypes
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                strTypes = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property ExcludedDocumentTypes() As String
        Get
            Return strExcludedTypes
        End Get
        Set(ByVal Value As String)
            If boolStop = True Then
                strExcludedTypes = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public Property IsReadOnlyProtectOn() As Boolean
        Get
            Return boolProtect
        End Get
        Set(ByVal Value As Boolean)
            If boolStop = True Then
                boolProtect = Value
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
            End If
        End Set
    End Property

    Public ReadOnly Property DocumentAddress() As String
        Get
            Return strSearchAddress
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return adrHelper.GetName(strSearchAddress, False).Trim
        End Get
    End Property

#End Region

#Region " Main "
    ''' <summary>
    ''' Plug-ins are loaded first, because every later GetContainerType("Windows") call reads the
    ''' container list that GetFilters fills. Settings such as strSearchId stay unset until Clear or
    ''' Open runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        boolDefaultFilterExists = GetFilters()

        strTypes = strDefaultTypes
        strExcludedTypes = strDefaultExcludedTypes

        plPlaces = New Places
        lstrContent = New List(Of String)
        recentCurrent = New Recent(Me)
        dtBackup = New DataTable
        dtBackup.Columns.Add(New DataColumn("BackupDate", GetType(Date)))
        dtBackup.Columns.Add(New DataColumn("BackupPath", GetType(String)))
        strXslUrl = "file:///" & adrHelper.BaseAddress.Replace("\", "/") & "/Result.xsl"
        strXsl = "<?xml-stylesheet type=""text/xsl"" href=""" & strXslUrl & """?>"
    End Sub

    ''' <summary>
    ''' Only sets the flag. Workers see it at their next check in ProcessPlace, ProcessDocuments or
    ''' ProcessDocument, so a file already being changed is finished first.
    ''' </summary>
    Public Sub StopSearching()
        boolStop = True
    End Sub

    ''' <summary>
    ''' Pads a one-character string with a leading zero, for example "7" becomes "07". The argument
    ''' is ByRef, so the caller's variable is padded too.
    ''' </summary>
    Private Function TwoDigit(ByRef Text As String) As String
        If Text.Length = 1 Then Text = "0" & Text
        Return Text
    End Function

    ''' <summary>
    ''' Builds a 12-digit stamp: two-digit year, then month, day, hour, minute and second, each
    ''' padded to two digits. It names session folders, and GetDateTimeFromStamp reads it back.
    ''' </summary>
    Private Function Timestamp() As String
        Dim strTimestamp(5) As String
        strTimestamp(0) = Now.Year.ToString.Substring(2)
        strTimestamp(1) = TwoDigit(Now.Month.ToString)
        strTimestamp(2) = TwoDigit(Now.Day.ToString)
        strTimestamp(3) = TwoDigit(Now.Hour.ToString)
        strTimestamp(4) = TwoDigit(Now.Minute.ToString)
        strTimestamp(5) = TwoDigit(Now.Second.ToString)
        Return strTimestamp(0) & strTimestamp(1) & strTimestamp(2) & strTimestamp(3) & strTimestamp(4) & strTimestamp(5)
    End Function

    ''' <summary>
    ''' Builds the run's expression from content item 0, so the list must not be empty;
    ''' StartSearching checks this. An invalid pattern raises ArgumentException, which returns
    ''' Nothing.
    ''' </summary>
    Private Function CreateExpression() As Regex
        Dim strCriteria As String = ""
        Try
            strCriteria = lstrContent(0)
            If stCurrent = SearchTechnique.Normal Then
                ' "\" comes first in the list, so backslashes added for later characters are not
                ' escaped again. For example, "a.b" becomes "a\.b" and "(x)" becomes "\(x\)".
                For Each strSpecial As String In "\ | + * . $ ^ { } [ ] ? ( )".Split(" ")
                    strCriteria = strCriteria.Replace(strSpecial, "\" & strSpecial)
                Next
            End If
            ' Case is matched only for Text content with MatchCase on. Hex always ignores case, so
            ' a pattern "ff" also finds the "FF" that HexEncode produces.
            If boolMatchCase And strContentType = "Text" Then
                Return New Regex(strCriteria, RegexOptions.Multiline)
            Else
                Return New Regex(strCriteria, RegexOptions.IgnoreCase + RegexOptions.Multiline)
            End If
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function
#End Region

#Region " Search "
    ''' <summary>
    ''' Resets every setting to its default and gives the search a new id with no session. Open
    ''' calls this before reading a document, so a setting the document lacks cannot keep an old
    ''' value.
    ''' </summary>
    Public Sub Clear()
        lstrContent.Clear()
        strReplaceWith = ""
        dSizeMaxMb = 2 'Default.
        strTypes = strDefaultTypes
        strExcludedTypes = strDefaultExcludedTypes
        ' Clear turns write protection on, although the field starts false for a new instance.
        boolProtect = True
        boolEnableUndo = False
        ' StartSearching derives baBackup from boolEnableUndo again unless it is Restore, so the
        ' Save value set here has no effect on the next run while undo stays off.
        baBackup = BackupState.Save
        boolFolderName = True
        boolDocumentName = True
        boolDocumentContent = True
        boolMatchCase = False
        strSearchAddress = "" 'No default search document.
        strSessionAddress = ""
        plPlaces.Clear()
        strContentType = "Text" 'Default search type
        stCurrent = SearchTechnique.Normal 'Default search method.
        strOpenAction = "Do nothing" 'Default action.
        strSearchId = Timestamp()
        strSessionId = ""
        boolCompleted = False
        boolSaved = True
        OnCleared(New Result(-1, Result.ResultType.Cleared))
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, and each failure sends one Result through ResultSent and
    ''' returns without starting. The first three leave Completed false; a missing default plug-in
    ''' or a failed path check sets it true.
    ''' </summary>
    Public Sub StartSearching(ByVal Action As SearchAction)
        If boolDocumentContent = False And boolDocumentName = False And boolFolderName = False Then
            Dim rNoCriteria As New Result(0, Result.ResultType.NoCriteria)
            rNoCriteria.Message = "No criteria were chosen."
            OnResultSent(rNoCriteria)
            Exit Sub
        End If
        If plPlaces.Count = 0 Then
            Dim rNoPlaces As New Result(0, Result.ResultType.NoPlaces)
            rNoPlaces.Message = "No places were chosen."
            OnResultSent(rNoPlaces)
            Exit Sub
        End If
        If lstrContent.Count = 0 Then
            Dim rNoContent As New Result(0, Result.ResultType.NoContent)
            rNoContent.Message = "No content was chosen."
            OnResultSent(rNoContent)
            Exit Sub
        End If
        If boolDefaultFilterExists = False Then
            Dim rNoDefaultFilter As New Result(0, Result.ResultType.Completed)
            rNoDefaultFilter.Message = "No default filter plugin."
            boolCompleted = True
            OnResultSent(rNoDefaultFilter)
            Exit Sub
        End If
        ' aSearch must be set before CheckPaths, because write permission is checked only when the
        ' action is Change.
        aSearch = Action
        If CheckPaths() = False Then
            Dim rPlaceNotFound As New Result(0, Result.ResultType.Completed)
            rPlaceNotFound.Message = "Address does not exist."
            boolCompleted = True
            OnResultSent(rPlaceNotFound)
            Exit Sub
        End If
        ' Types are split once per run. IsInTypes and ProcessDocuments read these arrays from
        ' every worker thread.
        astrFileTypes = GetFileTypes(strTypes)
        astrExcludedFileTypes = GetFileTypes(strExcludedTypes)

        ' GetFileTypes returns "*.*" for an empty string, so this is false only when a non-empty
        ' type string holds no token the pattern accepts, such as a single character. Nothing is
        ' then started or reported.
        If astrFileTypes.Length > 0 Then
            ' Each run gets its own session folder. CreateResults writes the settings copy and an
            ' empty log for every place before any worker starts, so UpdateResult always has a
            ' file to append to.
            strSessionId = Timestamp()
            CreateResults(False)
            dteStarted = Now
            ' A search opened with Backup set to Restore forces undo on. Otherwise the run backs
            ' up only when undo is enabled.
            If baBackup = BackupState.Restore Then
                boolEnableUndo = True
            ElseIf boolEnableUndo = True Then
                baBackup = BackupState.Save
            Else
                baBackup = BackupState.None
            End If
            ' The content type is reset to Text before the expression is built, so a Hex setting
            ' read by Open is not used by runs started here.
            strContentType = "Text"
            reGlobal = CreateExpression()
            ' Returns as soon as the workers start. Results, stop and completion arrive later
            ' through events on the worker threads.
            StartThreads(reGlobal, Action)
        End If
    End Sub

    ''' <summary>
    ''' Reads the first bytes through the Windows container and compares the first seven as
    ''' characters. "&lt;Search" is exactly seven characters, so TestSearchDocument relies on at
    ''' least seven bytes being returned.
    ''' </summary>
    Private Function ContentStartsWith(ByVal BeginsWith As String, ByVal Filename As String) As Boolean
        Dim bytContent As Byte()
        Dim xContainerType As Container = GetContainerType("Windows")
        bytContent = xContainerType.GetContentBegin(Filename)
        Dim strText As String = Chr(bytContent(0)) & Chr(bytContent(1)) & Chr(bytContent(2)) & Chr(bytContent(3)) & Chr(bytContent(4)) & Chr(bytContent(5)) & Chr(bytContent(6))
        Return (strText = BeginsWith)
    End Function

    ''' <summary>
    ''' Ignores null or blank paths and any path already held as a place's OriginalAddress, so
    ''' opening the same folder twice adds one place.
    ''' </summary>
    Private Sub AddPath(ByVal Path As String, ByVal Recurse As Boolean, ByVal ResultDocument As String, ByVal ResultMessage As String, ByVal ItemCount As Long, ByVal ContainerType As Container)
        If Path Is Nothing Then Exit Sub
        If Path.Trim.Length = 0 Then Exit Sub
        Dim intLoop As Integer
        Dim strPath As String
        Dim pPlace As Place
        For intLoop = 0 To plPlaces.Count - 1
            If plPlaces(intLoop).Address <> "" Then
                strPath = plPlaces(intLoop).OriginalAddress
                If strPath = Path Then
                    Exit Sub
                End If
            End If
        Next
        pPlace = New Place(Path, Recurse, ContainerType)
        pPlace.ResultAddress = ResultDocument
        pPlace.ResultMessage = ResultMessage
        pPlace.ResultCount = ItemCount
        plPlaces.Add(pPlace)
    End Sub

    Public Function TestSearchDocument(ByVal Document As String) As Boolean
        Return ContentStartsWith("<Search", Document)
    End Function

    ''' <summary>
    ''' A search document loads its settings, any other existing document or folder becomes a place,
    ''' and anything else returns NotFound. Folders are added as recursive places; single documents
    ''' are added as non-recursive places.
    ''' </summary>
    Public Function Open(ByVal Filename As String, ByVal ContainerType As Container) As OpenState
        Dim Type As AddressType = ContainerType.GetAddressType(Filename)
        If Type = AddressType.Document Then
            Dim boolIsSearchDoc As Boolean = False
            Dim xDoc As New XmlDocument
            Dim strReplacementText, strFindText As String
            ' Only files starting with "<Search" that also parse as XML are read as search
            ' documents. A parse failure is swallowed, and the file is added as a place instead.
            If TestSearchDocument(Filename) Then
                Dim exLoad As Exception
                Try
                    xDoc.Load(Filename)
                    boolIsSearchDoc = True
                Catch exLoad
                End Try
            End If
            If boolIsSearchDoc = False Then
                AddPath(Filename, False, "", "", 0, GetContainerType("Windows"))
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
                Return OpenState.OpenedAsPlace
            End If
            ' Clear gives a fresh id. Any later failure (a missing node, a bad Boolean, an unknown
            ' enum name) lands in the Catch, which clears again and opens the file as a place.
            Clear()
            Dim exError As Exception
            Try
                ' The id names this search's folder under the sessions folder, so an id that is not
                ' a plain folder name is not taken, and the new id Clear made stays.
                Dim strId As String = xDoc.SelectSingleNode("Search").Attributes("id").Value
                ' The Trim test rejects ids made only of dots, such as "." or "..", which would
                ' pass the name check.
                If strId = adrHelper.GetName(strId, True) And strId.Trim("."c) <> "" Then strSearchId = strId
                strFindText = xDoc.SelectSingleNode("Search/Patterns/Find").InnerText
                strReplacementText = xDoc.SelectSingleNode("Search/Patterns/Replace").InnerText
                lstrContent.Add(strFindText)
                strReplaceWith = strReplacementText
                strOpenAction = xDoc.SelectSingleNode("Search/Settings/OpenAction").InnerText
                boolMatchCase = CBool(xDoc.SelectSingleNode("Search/Settings/MatchCase").InnerText)
                ' [Enum].Parse throws on a name the enum does not have, which sends the whole open
                ' to the fallback in the Catch.
                stCurrent = CType([Enum].Parse(GetType(SearchTechnique), xDoc.SelectSingleNode("Search/Settings/SearchType").InnerText), SearchTechnique)
                strContentType = xDoc.SelectSingleNode("Search/Settings/ContentType").InnerText
                baBackup = CType([Enum].Parse(GetType(BackupState), xDoc.SelectSingleNode("Search/Settings/Backup").InnerText), BackupState)
                ' Undo is enabled exactly when the stored backup state is Save or Restore.
                boolEnableUndo = (baBackup = BackupState.Save Or baBackup = BackupState.Restore)
                boolFolderName = CBool(xDoc.SelectSingleNode("Search/Settings/SearchFolderName").InnerText)
                boolDocumentName = CBool(xDoc.SelectSingleNode("Search/Settings/SearchName").InnerText)
                boolDocumentContent = CBool(xDoc.SelectSingleNode("Search/Settings/SearchDocument").InnerText)
                ' Excluded types are not stored in the document, so they keep the defaults Clear
                ' set.
                strTypes = xDoc.SelectSingleNode("Search/Settings/Types").InnerText
                boolProtect = CBool(xDoc.SelectSingleNode("Search/Settings/WriteProtection").InnerText)
                dSizeMaxMb = CDbl(xDoc.SelectSingleNode("Search/Settings/SizeMaxMb").InnerText)
                ' Places whose path no longer exists are dropped silently. The others are added
                ' with the Windows container whatever ContainerType was passed in.
                plPlaces.Clear()
                Dim NL As XmlNodeList = xDoc.SelectNodes("Search/Places/Place")
                For Each File As XmlNode In NL
                    If ContainerType.GetAddressType(File.SelectSingleNode("Path").InnerText) <> AddressType.NotFound Then
                        AddPath(File.SelectSingleNode("Path").InnerText, CBool(File.SelectSingleNode("Recurse").InnerText), "", "", 0, GetContainerType("Windows"))
                    End If
                Next
                boolSaved = True
                ' GetBackups deletes non-undoable session folders of the loaded id as it counts.
                intUndoLevel = GetBackups.Length
                strSearchAddress = Filename
                boolIsSearchDoc = True
                OnLoaded(New Result(-1, Result.ResultType.Loaded))
                Dim exRecent As Exception
                ' A failure to update the recent list does not fail the open.
                Try
                    recentCurrent.Add(Filename)
                Catch exRecent
                End Try
                Return OpenState.OpenedAsSearch
            Catch exError
                Clear()
                boolIsSearchDoc = False
                AddPath(Filename, False, "", "", 0, GetContainerType("Windows"))
                boolSaved = False
                OnChanged(New Result(-1, Result.ResultType.Changed))
                Return OpenState.OpenedAsPlace
            End Try
        ElseIf Type = AddressType.Folder Then
            AddPath(Filename, True, "", "", 0, GetContainerType("Windows"))
            boolSaved = False
            OnChanged(New Result(-1, Result.ResultType.Changed))
            Return OpenState.OpenedAsPlace
        Else
            Return OpenState.NotFound
        End If
    End Function

    ''' <summary>
    ''' Checks each session folder under this search's folder. A session is undoable only when its
    ''' settings copy says Restore and its first log's Action parses as SessionState.Changed. Every
    ''' other session except the current one is deleted, including sessions whose files cannot be
    ''' read, because those keep the None and Found defaults.
    ''' </summary>
    Public Function GetBackups() As String()
        Dim xCT As Container = GetContainerType("Windows")
        Dim strSFolder As String = SaveToFolder & "\" & strProductName & " Sessions\" & strSearchId
        Dim strSessions As New List(Of String)
        If xCT.ContainerExists(strSFolder) Then
            For Each strSession As String In xCT.GetContainers(strSFolder)
                Dim xdSession As New XmlDocument
                Dim bsState As BackupState = BackupState.None
                Dim SearchState As SessionState = SessionState.Found
                Try
                    ' Only the first settings file and the first log of each session are read.
                    Dim astrSearches() As String = xCT.GetContents(strSession, "*" & strSearchExt, False)
                    If astrSearches.Length <> 0 Then
                        xdSession.Load(astrSearches(0))
                        bsState = CType([Enum].Parse(GetType(BackupState), xdSession.SelectSingleNode("Search/Settings/Backup").InnerText), BackupState)
                        Dim astrLogs() As String = xCT.GetContents(strSession, "*" & strResultExt, False)
                        If astrLogs.Length <> 0 Then
                            xdSession.Load(astrLogs(0))
                            SearchState = CType([Enum].Parse(GetType(SessionState), xdSession.SelectSingleNode("Search/Action").InnerText), SessionState)
                        End If
                    End If
                Catch exError As Exception
                End Try
                ' CreateResults writes ActionText(aSearch) into Action. A Change run writes
                ' "Changed" and qualifies, while a Find run writes "Found" and does not, so its
                ' session folder is deleted below.
                If bsState = BackupState.Restore And SearchState = SessionState.Changed Then
                    strSessions.Add(strSession)
                Else
                    ' The running session is never deleted here, even when it is not undoable yet.
                    If strSessionId <> adrHelper.GetName(strSession, False) Then
                        Dim xContainerType As Container = GetContainerType("Windows")
                        xContainerType.DeleteFolder(strSession, 1)
                    End If
                End If
            Next
        End If
        Return strSessions.ToArray
    End Function

    ''' <summary>
    ''' Lays out "&lt;SaveToFolder&gt;\&lt;product&gt; Sessions\&lt;searchId&gt;\&lt;sessionId&gt;",
    ''' saves the settings copy there, and writes an empty log "PathN.xml" for each place N. With
    ''' Undo true, the logs record "Undo" as their action instead of the run's action.
    ''' </summary>
    Private Sub CreateResults(ByVal Undo As Boolean)
        Dim xCT As Container = GetContainerType("Windows")
        Dim strAddress As String = SaveToFolder & "\" & strProductName & " Sessions"
        If xCT.ContainerExists(strAddress) = False Then
            xCT.CreateContainer(strAddress)
        End If
        strAddress = strAddress & "\" & strSearchId
        If xCT.ContainerExists(strAddress) = False Then
            xCT.CreateContainer(strAddress)
        End If
        strAddress = strAddress & "\" & strSessionId
        If xCT.ContainerExists(strAddress) = False Then
            xCT.CreateContainer(strAddress)
        End If

        ' SaveSearch("") writes the session copy named by GetSessionAddress and records Save as
        ' Restore there.
        SaveSearch("")

        Dim intLoop As Integer
        For intLoop = 0 To plPlaces.Count - 1
            ' The log path is kept on the place so that UpdateResult, SaveResult and GetResultPage
            ' can find it later.
            plPlaces(intLoop).ResultAddress = strAddress & "\Path" & intLoop.ToString & strResultExt
            GetPlace(plPlaces(intLoop).Address).ResultAddress = plPlaces(intLoop).ResultAddress
            ' FileMode.Create truncates any log already at this path, so a second CreateResults in
            ' the same session starts every place's log afresh.
            Dim isResult As New FileStream(strAddress & "\Path" & intLoop.ToString & strResultExt, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim xtwResult As New XmlTextWriter(isResult, Nothing)
            xtwResult.WriteStartDocument()
            xtwResult.WriteRaw(strXsl)
            xtwResult.WriteStartElement("Search")
            xtwResult.WriteAttributeString("application", strProductName)
            xtwResult.WriteAttributeString("version", strProductVersion)
            xtwResult.WriteAttributeString("url", strProductUrl)
            xtwResult.WriteAttributeString("searchId", strSearchId)
            xtwResult.WriteAttributeString("sessionId", strSessionId)
            xtwResult.WriteStartElement("Action")
            If Undo = True Then
                xtwResult.WriteString("Undo")
            Else
                xtwResult.WriteString(ActionText(aSearch))
            End If
            xtwResult.WriteEndElement()
            xtwResult.WriteStartElement("Location")
            ' Base holds an empty Path and the place's address as OriginalPath. UpdateResult can
            ' later rewrite both, and GetResultPage and ProcessBackups read them.
            xtwResult.WriteStartElement("Base")
            xtwResult.WriteStartElement("Path")
            xtwResult.WriteEndElement()
            xtwResult.WriteStartElement("OriginalPath")
            xtwResult.WriteString(plPlaces.Item(intLoop).Address)
            xtwResult.WriteEndElement()
            xtwResult.WriteElementString("SearchContent", Content.Item(0))
            xtwResult.WriteElementString("ReplacementContent", strReplaceWith)
            xtwResult.WriteEndElement()
            ' Close ends the open Location and Search elements. The file therefore ends with
            ' "</SearchResult></Location></Search>", 35 characters, which is what SaveResult
            ' overwrites to append each result.
            xtwResult.WriteRaw("<SearchResult></SearchResult>")
            xtwResult.Close()
            isResult.Close()
        Next
    End Sub

    ''' <summary>
    ''' Returns the first place whose OriginalAddress equals Address, or Nothing when none does.
    ''' </summary>
    Private Function GetPlace(ByVal Address As String) As Place
        For Each p As Place In plPlaces.Items
            If p.OriginalAddress = Address Then
                Return p
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' The recent list is updated only when the document was written.
    ''' </summary>
    Public Function Save(ByVal Path As String) As Boolean
        Dim boolReturn As Boolean = SaveSearch(Path)
        If boolReturn = True Then recentCurrent.Add(strSearchAddress)
        Return boolReturn
    End Function

    ''' <summary>
    ''' An empty address writes the session copy, which carries a session attribute and records Save
    ''' as Restore. Any other address saves the user's document, makes it the current search
    ''' document and raises Loaded with a Saved result. Any exception returns False.
    ''' </summary>
    Private Function SaveSearch(ByVal Address As String) As Boolean
        Dim boolReturn As Boolean
        Try
            Dim arTemp As New ArrayList
            For Each Place As Place In plPlaces.Items
                ' Paths are escaped, and Recurse is written as "True" or "False", which CBool
                ' reads back in Open.
                Dim strTemp As String = "<Path>" & XmlEncode(Place.Address) & "</Path>" & _
                                        "<Recurse>" & Place.Recurse.ToString & "</Recurse>"
                arTemp.Add(strTemp)
            Next
            Dim strPlaces As String = ""
            If arTemp.Count > 0 Then
                strPlaces = "<Place>" & Join(arTemp.ToArray, "</Place><Place>") & "</Place>"
            End If
            strPlaces = "<Places>" & strPlaces & "</Places>"
            Dim strCurrentBackup As String = ""
            Dim strBackup As String = [Enum].GetName(GetType(BackupState), baBackup)
            If Address = "" Then
                strCurrentBackup = " session=""" & strSessionId & """"
                ' This Save-to-Restore change exists only in the session copy, and it is what
                ' GetBackups checks to list the session as undoable.
                If baBackup = BackupState.Save Then
                    strBackup = "Restore"
                End If
            End If
            Dim strFind As String = ""
            If (Not (lstrContent Is Nothing)) And (lstrContent.Count <> 0) Then strFind = lstrContent(0)

            Dim xDoc As New XmlDocument
            ' The Find and Replace text, the place paths and the types go through XmlEncode.
            xDoc.InnerXml = "<Search application=""" & strProductName & """ version=""" & strProductVersion & """ id=""" & strSearchId & """" & strCurrentBackup & _
                            "><Patterns>" & _
                            "<Find>" & XmlEncode(strFind) & "</Find>" & _
                            "<Replace>" & XmlEncode(strReplaceWith) & "</Replace>" & _
                            "</Patterns>" & _
                            "<Settings><OpenAction>" & strOpenAction & "</OpenAction><MatchCase>" & boolMatchCase.ToString & "</MatchCase><SearchType>" & [Enum].GetName(GetType(SearchTechnique), stCurrent) & _
                            "</SearchType><ContentType>" & strContentType & "</ContentType><Backup>" & strBackup & "</Backup><Types>" & XmlEncode(strTypes.Trim) & "</Types>" & _
                            "<SearchName>" & boolDocumentName.ToString & "</SearchName>" & _
                            "<SearchDocument>" & boolDocumentContent.ToString & "</SearchDocument>" & _
                            "<SearchFolderName>" & boolFolderName.ToString & "</SearchFolderName>" & _
                            "<WriteProtection>" & boolProtect.ToString & "</WriteProtection>" & _
                            "<SizeMaxMb>" & dSizeMaxMb.ToString & "</SizeMaxMb></Settings>" & strPlaces & _
                            "</Search>"

            If Address = "" Then
                ' The session copy is "<searchId>" plus the search extension, inside the session
                ' folder.
                strSessionAddress = GetSessionAddress(strSessionId)
                xDoc.Save(strSessionAddress)
            Else
                xDoc.Save(Address)
                strSearchAddress = Address
                boolSaved = True
                OnLoaded(New Result(-1, Result.ResultType.Saved))
            End If
            boolReturn = True
        Catch ex As Exception
            boolReturn = False
        End Try
        Return boolReturn
    End Function

    ''' <summary>
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with entities. For example,
    ''' "a&lt;b" becomes "a&amp;lt;b".
    ''' </summary>
    Private Function XmlEncode(ByVal Input As String) As String
        Return SecurityElement.Escape(Input)
    End Function

    ''' <summary>
    ''' An empty string yields the single pattern "*.*". Otherwise each token of 2 to 17 non-space
    ''' characters becomes one pattern, for example "*.txt *.log" gives "*.txt" and "*.log". Longer
    ''' tokens are cut into several pieces, and single characters are dropped.
    ''' </summary>
    Private Function GetFileTypes(ByVal FileTypes As String) As String()
        Dim alTypes As New ArrayList
        If FileTypes = "" Then
            alTypes.Add(strDefaultTypes)
        Else
            Dim mcTypes As MatchCollection
            Dim rType As New Regex("[^\s]{1,8}\.?[^\s]{1,8}\s?")
            mcTypes = rType.Matches(FileTypes)
            For Each mType As Match In mcTypes
                alTypes.Add(RTrim(mType.Value))
            Next
        End If
        Return alTypes.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' The first pattern that decides wins. "*.*" accepts any file not excluded. Any other pattern
    ''' needs an exact match with "*" plus the extension, for example "*.txt" for ".txt". A specific
    ''' pattern placed before "*.*" accepts its files even when they are excluded.
    ''' </summary>
    Private Function IsInTypes(ByVal Address As String, ByVal ContainerType As Container) As Boolean
        Dim strFileType As String
        For Each strFileType In astrFileTypes
            If strFileType = "*.*" Then
                Dim strExcludedType As String
                For Each strExcludedType In astrExcludedFileTypes
                    If strExcludedType = ("*" & ContainerType.GetExtension(Address)) Then
                        Return False
                    End If
                Next
                Return True
            End If
            If strFileType = "*" & ContainerType.GetExtension(Address) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks every place rather than stopping at the first problem, sending one PlaceNotFound or
    ''' NoPermission result for each. Write permission is checked only for Change.
    ''' </summary>
    Private Function CheckPaths() As Boolean
        Dim boolAllExists As Boolean = True
        For Each pPath As Place In plPlaces.Items
            If pPath.ContainerType.GetAddressType(pPath.OriginalAddress) = AddressType.NotFound Then
                boolAllExists = False
                Dim rPNF As New Result(0, Result.ResultType.PlaceNotFound)
                rPNF.OriginalPath = pPath.OriginalAddress
                rPNF.CurrentPath = pPath.OriginalAddress
                rPNF.Message = "Not found."
                OnResultSent(rPNF)
            ElseIf aSearch = SearchAction.Change Then
                If pPath.ContainerType.HasWritePermission(pPath.OriginalAddress) = False Then
                    boolAllExists = False
                    Dim rNP As New Result(0, Result.ResultType.NoPermission)
                    rNP.OriginalPath = pPath.OriginalAddress
                    rNP.CurrentPath = pPath.OriginalAddress
                    rNP.Message = "No permission to save."
                    OnResultSent(rNP)
                End If
            End If
        Next
        Return boolAllExists
    End Function

    ''' <summary>
    ''' Thread.Start takes a single object, so the expression, place and action travel together in
    ''' this one class.
    ''' </summary>
    Private Class StartParameter
        Public Re As Regex
        Public Place As Place
        Public Action As SearchAction
        Public Sub New(ByVal Expression As Regex, ByVal PlaceToSearch As Place, ByVal ActionToPerform As SearchAction)
            Re = Expression
            Place = PlaceToSearch
            Action = ActionToPerform
        End Sub
    End Class

    ''' <summary>
    ''' One thread per place, all sharing the same expression. Events raised during the search come
    ''' from these threads, not from the caller's. intUnprocessed counts the places still running.
    ''' </summary>
    Private Sub StartThreads(ByVal Re As Regex, ByVal Action As SearchAction)
        boolStop = False
        ' The count is set before any worker starts, so a fast worker's decrement cannot reach
        ' zero while others are still being created.
        intUnprocessed = plPlaces.Count
        Dim thThreads As New List(Of Thread)
        Dim intLoop As Integer
        Dim stpThread As StartParameter
        For intLoop = 0 To plPlaces.Items.Length - 1
            stpThread = New StartParameter(Re, plPlaces.Items(intLoop), Action)
            thThreads.Add(New Thread(AddressOf SearchThread))
            ' SearchThread takes a StartParameter, and VB relaxes it to a ParameterizedThreadStart
            ' that receives stpThread.
            thThreads(thThreads.Count - 1).Start(stpThread)
        Next
    End Sub

    ''' <summary>
    ''' Runs on its own thread for one place. It sends Started (raised but not logged), then the
    ''' place total, then counts the place as done.
    ''' </summary>
    Private Sub SearchThread(ByVal stp As StartParameter)
        Dim Place As Place = stp.Place
        Place.ResultCount = 0
        Dim rStart As New Result(0, Result.ResultType.Started)
        rStart.OriginalPath = Place.Address
        UpdateResult(rStart, False)
        Dim rPlace As Result = ProcessPlace(stp.Re, Place.Address, Place.Recurse, stp.Action, Place.ContainerType)
        UpdateResult(rPlace, False)
        PlaceProcessed()
    End Sub

    ''' <summary>
    ''' Only the worker whose decrement reaches zero runs this block, so Completed is raised exactly
    ''' once per run. Setting boolStop lets settings change again.
    ''' </summary>
    Private Sub PlaceProcessed()
        If Interlocked.Decrement(intUnprocessed) = 0 Then
            Dim rCompleted As New Result(0, Result.ResultType.Completed)
            rCompleted.Message = "Search is complete."
            boolCompleted = True
            OnResultSent(rCompleted)
            dteEnded = Now
            boolStop = True
        End If
    End Sub

    ''' <summary>
    ''' Matches the names of the immediate subfolders of CurrentPath\Position, and renames them in
    ''' Change mode. A listing failure returns an ErrorResult with one error. Each hit is logged
    ''' here, and rReturn.Id follows the latest Id so that numbering continues.
    ''' </summary>
    Private Function ProcessFolderNames(ByVal Re As Regex, ByVal Id As Long, ByVal OriginalPath As String, ByVal CurrentPath As String, ByVal Position As String, ByVal Action As SearchAction, ByVal ContainerType As Container) As Result
        Dim rReturn As New Result(Id, Result.ResultType.Total)
        rReturn.CurrentPath = CurrentPath
        rReturn.Position = Position
        rReturn.OriginalPath = OriginalPath
        rReturn.OriginalPosition = Position
        Dim strFolder, arFolders() As String
        Try
            arFolders = ContainerType.GetContainers(CurrentPath & "\" & Position)
        Catch ex As Exception
            rReturn.Type = Result.ResultType.ErrorResult
            rReturn.Message = ex.Message
            rReturn.Errors = 1
            rReturn.Found = 0
            Return rReturn
        End Try
        Dim rFolder As Result
        For Each strFolder In arFolders
            ' Folder names are matched only for Text content, as in ProcessDocument.
            If boolFolderName = True And strContentType = "Text" Then
                ' The backup folder is never matched or renamed, so backups stay where
                ' ProcessBackups looks for them.
                If adrHelper.GetName(strFolder, True) <> strProductName & " Backup" Then
                    rFolder = ProcessName(Re, CInt(rReturn.Id), OriginalPath, CurrentPath, adrHelper.TrimSlash(Position & "\" & adrHelper.GetName(strFolder, True)), Action, Result.ResultType.FolderName, ContainerType)
                    If rFolder.Found = 1 Then
                        rReturn.Id = rFolder.Id
                        rReturn.Found += rFolder.Found
                        rReturn.Errors += rFolder.Errors
                        UpdateResult(rFolder, False)
                    End If
                End If
            End If
        Next
        rReturn.Message = rReturn.Found.ToString & " folders were " & ActionText(Action) & "."
        Return rReturn
    End Function

    ''' <summary>
    ''' A document place is processed once and returned. A folder place has its own name matched
    ''' first, then is walked depth-first without recursion: strPosition holds the folder's path
    ''' relative to the place, and each pass handles one folder's subfolder names and documents
    ''' before moving on.
    ''' </summary>
    Private Function ProcessPlace(ByVal Re As Regex, ByVal OriginalPath As String, ByVal Recurse As Boolean, ByVal Action As SearchAction, ByVal ContainerType As Container) As Result
        Dim rReturn As New Result(-1, Result.ResultType.NotSet)
        rReturn.OriginalPath = OriginalPath
        rReturn.CurrentPath = OriginalPath
        Dim strMessage As String
        Dim strPosition As String = ""
        Dim rContent As New Result
        rContent.CurrentPath = OriginalPath
        If ContainerType.GetAddressType(OriginalPath) = AddressType.Document Then
            If IsInTypes(OriginalPath, ContainerType) Then
                rContent = ProcessDocument(Re, CInt(rReturn.Id), OriginalPath, OriginalPath, "", Action, ContainerType)
            End If
            If rContent.Found > 0 Or rContent.Errors > 0 Then
                rReturn.Id = rContent.Id
                rReturn.Found += rContent.Found
                rReturn.Errors += rContent.Errors
                ' Action converts to Boolean, so any Action whose value is non-zero also rewrites
                ' the Base paths in the log through UpdateResult.
                UpdateResult(rContent, CBool(Action))
            End If
            ' The document's own result becomes the total, keeping its Id and counts. An excluded
            ' type leaves the blank Result with zero counts.
            rReturn = rContent
            rReturn.Type = Result.ResultType.Total
            rReturn.OriginalPath = OriginalPath
            rReturn.Message = ActionText(Action) & " " & rContent.Found.ToString & " items."
            Return rReturn
        End If
        Dim diPlace As New DirectoryInfo(OriginalPath)
        If boolFolderName = True Then
            ' Position "" makes ProcessName match the place folder's own name.
            rContent = ProcessName(Re, CInt(rReturn.Id), OriginalPath, OriginalPath, "", Action, Result.ResultType.FolderName, ContainerType)
            If rContent.Found > 0 Or rContent.Errors > 0 Then
                ' When the place folder itself was renamed, later passes build paths from the new
                ' CurrentPath.
                rReturn.CurrentPath = rContent.CurrentPath
                rReturn.Id = rContent.Id
                rReturn.Found = rContent.Found
                rReturn.Errors = rContent.Errors
                UpdateResult(rContent, CBool(Action))
            End If
        End If
        Dim blnLoop As Boolean = True
        Dim rFolderNames, rDocumentNames As Result
        Dim intFolders As Integer
        Dim blnIsBackup As Boolean
        ' Each pass handles one folder and then sets strPosition to the next folder. blnLoop stays
        ' true only while a next folder exists.
        Do While blnLoop
            ' On stop, blnLoop is cleared first, so Continue Do re-tests the loop condition and
            ' leaves after sending a single Stopped result.
            If boolStop Then
                blnLoop = False
                Dim rStop As New Result(rReturn.Id, Result.ResultType.Stopped)
                rStop.CurrentPath = OriginalPath
                rStop.OriginalPath = rReturn.OriginalPath
                rStop.Position = strPosition
                rStop.OriginalPosition = ""
                rStop.Message = "Search was stopped."
                rStop.Found = rReturn.Found
                OnStopped(rStop)
                UpdateResult(rStop, False)
                Continue Do
            End If
            ' Subfolder names and documents are handled only for recursive places. A non-recursive
            ' folder place gets its own name checked and nothing else.
            If boolFolderName And Recurse Then
                rFolderNames = ProcessFolderNames(Re, rReturn.Id, OriginalPath, rReturn.CurrentPath, strPosition, Action, ContainerType)
                If rFolderNames.Found > 0 Or rFolderNames.Errors > 0 Then
                    rReturn.Id = rFolderNames.Id
                    rReturn.Found += rFolderNames.Found
                    rReturn.Errors += rFolderNames.Errors
                End If
            End If
            diPlace = New DirectoryInfo(rReturn.CurrentPath & "\" & strPosition)
            If (boolDocumentName Or boolDocumentContent) And Recurse = True Then
                rDocumentNames = ProcessDocuments(Re, CInt(rReturn.Id), rReturn.OriginalPath, rReturn.CurrentPath, strPosition, Action, ContainerType)
                If rDocumentNames.Found > 0 Or rDocumentNames.Errors > 0 Then
                    rReturn.Id = rDocumentNames.Id
                    rReturn.Found += rDocumentNames.Found
                    rReturn.Errors += rDocumentNames.Errors
                End If
            End If
            ' GetDirectories errors leave intFolders at 0, so an unreadable folder counts as a
            ' leaf and the walk climbs from it.
            If Recurse Then
                blnLoop = False
                intFolders = 0
                Try
                    intFolders = diPlace.GetDirectories.Length
                Catch ex As Exception
                End Try
                If intFolders > 0 Then
                    blnIsBackup = True
                    Dim intContainer As Integer = 0
                    ' Descends into the first subfolder that is not the backup folder, appending
                    ' its name, for example "" becomes "a" and "a" becomes "a\b".
                    Do While (blnIsBackup And (intContainer < intFolders))
                        blnIsBackup = (adrHelper.GetName(diPlace.GetDirectories.GetValue(intContainer).Name, True) = strProductName & " Backup")
                        If blnIsBackup Then
                            intContainer += 1
                        Else
                            If strPosition <> "" Then
                                strPosition = strPosition + "\" + diPlace.GetDirectories.GetValue(intContainer).Name
                            Else
                                strPosition = diPlace.GetDirectories.GetValue(intContainer).Name
                            End If
                            blnLoop = True
                        End If
                    Loop
                Else
                    ' Climbs until a next folder is found or the place root is reached. Each step
                    ' drops the last part of strPosition, finds the current folder among its
                    ' parent's folders, and moves to the following sibling, skipping a backup
                    ' folder. From "a\b" with siblings b and c, the walk goes to "a\c".
                    Do While ((blnLoop = False) And ((strPosition = "") = False))
                        If strPosition.IndexOf("\") = -1 Then
                            strPosition = ""
                        Else
                            strPosition = strPosition.Substring(0, strPosition.LastIndexOf("\"))
                        End If
                        ' The walk depends on the parent listing its folders in the same order
                        ' each time it is read, because the next sibling is found by index.
                        Dim DirectoryBrowser As DirectoryInfo() = diPlace.Parent.GetDirectories
                        Dim intBrowse As Integer
                        For intBrowse = 0 To DirectoryBrowser.Length - 1
                            If DirectoryBrowser(intBrowse).Name = diPlace.Name Then
                                If intBrowse < DirectoryBrowser.Length - 1 Then
                                    blnIsBackup = (adrHelper.GetName(DirectoryBrowser(intBrowse + 1).Name, True) = strProductName & " Backup")
                                    If blnIsBackup Then
                                        ' When the backup folder is the last sibling, there is
                                        ' nothing after it, so the walk climbs one more level.
                                        If intBrowse + 1 = DirectoryBrowser.Length - 1 Then
                                            diPlace = diPlace.Parent
                                            Exit For
                                        End If
                                        ' The backup folder is passed over for the sibling after it.
                                        intBrowse += 1
                                    End If
                                    blnLoop = True
                                    If strPosition = "" Then
                                        strPosition = DirectoryBrowser(intBrowse + 1).Name
                                    Else
                                        strPosition &= "\" & DirectoryBrowser(intBrowse + 1).Name
                                    End If
                                    diPlace = DirectoryBrowser(intBrowse + 1)
                                    Exit For
                                Else
                                    diPlace = diPlace.Parent
                                    Exit For
                                End If
                            End If
                            ' Reached only when the last folder listed is not the current one,
                            ' meaning it was not found in the listing, so the walk climbs instead.
                            If intBrowse = DirectoryBrowser.Length - 1 Then
                                diPlace = diPlace.Parent
                            End If
                        Next
                    Loop
                End If
            Else
                blnLoop = False
            End If
        Loop
        ' The total is reported against the place root. Denied items add a second sentence to the
        ' message.
        rReturn.Type = Result.ResultType.Total
        rReturn.CurrentPath = OriginalPath
        rReturn.Position = ""
        rReturn.OriginalPosition = ""
        strMessage = ""
        If rReturn.Errors > 0 Then
            strMessage = rReturn.Errors.ToString & " items denied."
        End If
        rReturn.Message = ActionText(Action) & " " & rReturn.Found.ToString & " items. " & strMessage
        Return rReturn
    End Function

    ''' <summary>
    ''' Matches the expression against the item's name only, never the path. Found is 1 however many
    ''' matches the name has, and the Id rises by one per hit. In Change mode the name is replaced
    ''' and the item moved, keeping its attributes, and a failure returns an ErrorResult.
    ''' </summary>
    Private Function ProcessName(ByVal Re As Regex, ByVal Id As Integer, ByVal OriginalPath As String, ByVal CurrentPath As String, ByVal Position As String, ByVal Action As SearchAction, ByVal Type As Result.ResultType, ByVal ContainerType As Container) As Result
        Dim rReturn As New Result(Id, Type)
        rReturn.CurrentPath = CurrentPath
        rReturn.OriginalPath = OriginalPath
        rReturn.Position = Position
        rReturn.OriginalPosition = Position
        Dim intMatches As Integer
        ' With Position "" this is the place address itself, because the trailing slash is
        ' trimmed.
        Dim strFullName As String = adrHelper.RightTrimSlash(CurrentPath & "\" & Position)
        Dim mcMatches As MatchCollection
        Dim strContent As String = adrHelper.GetName(strFullName, Type = Result.ResultType.FolderName)
        intMatches = 0
        mcMatches = Nothing
        ' An exception while matching is swallowed, and the name counts as having no match.
        Try
            mcMatches = Re.Matches(strContent)
            If Not mcMatches Is Nothing Then
                intMatches = mcMatches.Count
            End If
        Catch ex As Exception
        End Try
        If intMatches > 0 Then
            rReturn.Found = 1

            ' Ids begin at -1 in ProcessPlace, so a place's first hit gets Id 0, which
            ' UpdateResult and GetResultPage rely on.
            rReturn.Id += 1
            If Action = SearchAction.Change Then
                Try
                    Dim strExtension As String = ContainerType.GetExtension(strFullName)
                    Dim strNewPath As String = ""
                    Dim strNewName As String = ""
                    ' For the place itself the last part of CurrentPath is replaced, otherwise the
                    ' last part of Position. Either way the replaced name is followed by the
                    ' extension GetExtension returned.
                    If Position = "" Then
                        strNewName = CurrentPath.Substring(0, CurrentPath.LastIndexOf("\") + 1) & Re.Replace(strContent, strReplaceWith)
                        rReturn.CurrentPath = strNewName & strExtension
                        strNewPath = strNewName
                    Else
                        strNewName = rReturn.Position.Substring(0, Position.LastIndexOf("\") + 1) & Re.Replace(strContent, strReplaceWith)
                        rReturn.Position = strNewName & strExtension
                        strNewPath = rReturn.CurrentPath & "\" & strNewName
                    End If
                    ' Folders move first to the new path plus the lowest counter not already in
                    ' use (new0, new1, ...) and then to the new path, so the final move starts
                    ' from a name that differs from both the old and the new one.
                    If Type = Result.ResultType.FolderName Then
                        Dim folderAttributes As Object = ContainerType.GetContainerAttributes(strFullName)
                        ContainerType.ClearAttributes(strFullName)
                        Dim folderCounter As Integer = 0
                        While ContainerType.ContainerExists(strNewPath & folderCounter.ToString)
                            folderCounter += 1
                        End While
                        Dim strCounter As String = strNewPath & folderCounter.ToString
                        ContainerType.MoveContainer(strFullName, strCounter, False)
                        ContainerType.MoveContainer(strCounter, strNewPath, False)
                        ContainerType.SetContainerAttributes(strNewPath, folderAttributes)
                    Else
                        ' Attributes are read, cleared for the move, and restored on the new path.
                        Dim fileAttributes As Object = ContainerType.GetContentAttributes(strFullName)
                        ContainerType.ClearAttributes(strFullName)
                        strNewPath &= strExtension
                        ContainerType.MoveContent(strFullName, strNewPath, False)
                        ContainerType.SetContentAttributes(strNewPath, fileAttributes)
                    End If
                Catch exMove As Exception
                    rReturn.Type = Result.ResultType.ErrorResult
                    rReturn.Errors = 1
                    rReturn.Message = exMove.Message
                    Return rReturn
                End Try
            End If
            rReturn.Message = intMatches.ToString & " matches in " & ObjectText(Type).ToLower & "."
        Else
            rReturn.Found = 0
            rReturn.Message = ""
        End If
        Return rReturn
    End Function

    ''' <summary>
    ''' Skips files over the size limit, reads the content as hex or through the content plug-in,
    ''' and sums the per-part match counts from FindContent. On Change it backs up the file,
    ''' replaces with one retry, and copies converted files back. Found is 1 for any number of
    ''' matches, and the Id rises by one.
    ''' </summary>
    Public Function ProcessContent(ByVal Re As Regex, ByVal Id As Integer, ByVal OriginalPath As String, ByVal CurrentPath As String, ByVal Position As String, ByVal Action As SearchAction, ByVal ContainerType As Container) As Result
        Dim rReturn As New Result(Id, Result.ResultType.Content)
        rReturn.OriginalPath = OriginalPath
        rReturn.CurrentPath = CurrentPath
        rReturn.OriginalPosition = Position 'Original folder substracted.
        rReturn.Position = Position
        Dim strFullName As String = adrHelper.RightTrimSlash(CurrentPath & "\" & Position)
        Dim ct As Content = ContainerType.GetContentType(ContainerType.GetExtension(strFullName))
        Dim fiFile As New FileInfo(strFullName)
        Try
            ' FileInfo.Length throws for a missing file, which the outer Catch turns into an
            ' ErrorResult.
            If fiFile.Length > CLng(dSizeMaxMb * 1000000) Then
                rReturn.Type = Result.ResultType.ErrorResult
                rReturn.Errors = 1
                rReturn.Message = "Content is more than max."
                Return rReturn
            End If
            Dim aintContentMatches() As Integer
            Dim arContent() As String
            Dim boolIsValid As Boolean
            Dim intTotal As Integer
            Dim strFile As String
            Dim oFormat As Object
            Try
                boolIsValid = False
                strFile = ""
                oFormat = Nothing
                ' "".Split gives a one-element array, whose single slot receives the whole file as
                ' hex digits.
                If strContentType = "Hex" Then
                    arContent = "".Split
                    arContent(0) = HexEncode(strFullName)
                Else
                    Try
                        ' A file the plug-in cannot read in place is converted into a temporary
                        ' file, and oFormat keeps what RestoreFormat needs to convert it back
                        ' after a replace.
                        boolIsValid = ContainerType.IsValid(strFullName, ct)
                        If boolIsValid = False Then
                            strFile = ContainerType.GetTempPath(strFullName, True)
                            oFormat = ct.FormatContent(strFullName, strFile)
                        Else
                            strFile = strFullName
                        End If
                        arContent = ContainerType.GetContent(strFile, ct, boolIsValid)
                    Catch ex As Exception
                        rReturn.Type = Result.ResultType.ErrorResult
                        rReturn.Found = 0
                        rReturn.Message = ex.Message
                        rReturn.Errors = 1
                        Return rReturn
                    End Try
                End If
                ' FindContent returns one count per content part, and GetTotal sums them.
                aintContentMatches = ContainerType.FindContent(strFile, Re, arContent, ct)
                intTotal = GetTotal(aintContentMatches)
                If intTotal > 0 Then
                    rReturn.Found = 1
                    rReturn.Id += 1
                    If Action = SearchAction.Change Then
                        ' A converted file is changed only when FormatUpgrade is on. Otherwise the
                        ' type is set to NoPermission and the thrown exception reaches the Catch
                        ' below, which logs Found 0 and one error but keeps that type.
                        If boolIsValid = False And boolFormatUpgrade = False Then
                            rReturn.Type = Result.ResultType.NoPermission
                            Throw New Exception("'Word 2007' (docx) format expected.")
                        End If
                        'Flag that prevents further processing of content.
                        Dim boolErrored As Boolean = False
                        ' With backups on, a file that is itself the place is backed up beside it,
                        ' and any other file in the backup folder of the place root. For place
                        ' "C:\docs", "sub\a.txt" goes to "C:\docs\<product> Backup".
                        Dim strBackupFolder As String = CurrentPath
                        If baBackup = BackupState.Save Or baBackup = BackupState.Restore Then
                            'Determine folder.
                            If Position = "" Then
                                strBackupFolder = CurrentPath.Substring(0, CurrentPath.LastIndexOf("\"))
                            End If
                            strBackupFolder = strBackupFolder & "\" & strProductName & " Backup"
                        End If
                        'Backup and validate.
                        Try
                            ' SaveBackup copies nothing when baBackup is None, so this step can
                            ' only fail while backing up, and then no replace is tried.
                            Me.SaveBackup(Id, strFullName, strBackupFolder, ContainerType)
                        Catch ex As Exception
                            boolErrored = True
                            Throw New Exception("Replace was not done because a backup could not be made, but " & intTotal.ToString & " content matches were found.")
                        End Try
                        'Do replace.
                        If boolErrored = False Then
                            Dim intReplace As Integer = 0
                            ' At most two tries, with intReplace 0 then 1. After the first failure
                            ' attributes may be cleared, and the second failure ends the file with
                            ' an ErrorResult.
                            Do While (intReplace <= 1)
                                Try
                                    Try
                                        If ReplaceContent(strFile, Re, arContent, aintContentMatches, strReplaceWith, ContainerType, ct, boolIsValid) Then
                                            If boolIsValid = False Then
                                                ' The converted file is copied over the original
                                                ' only when RestoreFormat succeeds. The temporary
                                                ' file and its log are removed either way.
                                                If ct.RestoreFormat(strFile, oFormat) = True Then
                                                    ContainerType.CopyContent(strFile, strFullName, True)
                                                End If
                                                ContainerType.DeleteContent(strFile)
                                                ContainerType.RemoveTempLog(strFullName)
                                            End If
                                        End If
                                    Catch exFailed As Exception
                                        ' Any failure while replacing or restoring is rethrown
                                        ' with a message giving the match count.
                                        Throw New Exception("Access was denied, but " & intTotal.ToString & " content matches were found.")
                                    End Try
                                    Exit Do
                                Catch exReplace As Exception
                                    ' With protection off, attributes such as read-only are
                                    ' cleared before the retry. A failure to clear them is
                                    ' ignored.
                                    If boolProtect = False Then
                                        Try
                                            ContainerType.ClearAttributes(strFullName)
                                        Catch exClear As Exception
                                        End Try
                                    End If
                                    If intReplace = 1 Then
                                        rReturn.Type = Result.ResultType.ErrorResult
                                        rReturn.Message = exReplace.Message
                                        rReturn.Errors = 1
                                        Return rReturn
                                    End If
                                End Try
                                intReplace += 1
                            Loop
                        End If
                    Else
                        'A file matched only through its content is not backed up; the temporary copy is removed.
                        If boolIsValid = False Then
                            ContainerType.DeleteContent(strFile)
                            ContainerType.RemoveTempLog(strFullName)
                        End If
                    End If
                    If rReturn.Errors > 0 Then
                        Return rReturn
                    End If
                    rReturn.Message = intTotal.ToString & " matches inside."
                    Return rReturn
                End If
            Catch e As Exception
                rReturn.Found = 0
                rReturn.Errors = 1
                rReturn.Message = e.Message
                Return rReturn
            End Try
        Catch ex As Exception
            rReturn.Type = Result.ResultType.ErrorResult
            rReturn.Errors = 1
            rReturn.Message = ex.Message
            UpdateResult(rReturn, False)
        End Try
        ' Reached when nothing matched: Found stays 0 and the message is blank.
        rReturn.Message = ""
        Return rReturn 'no matches found or exception
    End Function

    ''' <summary>
    ''' Sums the per-part counts, for example {2, 0, 3} gives 5. An empty array gives 0.
    ''' </summary>
    Private Function GetTotal(ByVal MatchCounts() As Integer) As Integer
        Dim intReturn As Integer = 0
        Dim intLoop As Integer
        For intLoop = 0 To MatchCounts.Length - 1
            intReturn += MatchCounts(intLoop)
        Next
        Return intReturn
    End Function

    ''' <summary>
    ''' Copies the original into
    ''' "&lt;BackupFolder&gt;\&lt;searchId&gt;\&lt;sessionId&gt;\&lt;Id+1&gt;" plus the backup
    ''' extension. ProcessContent gives its result Id + 1, so the backup name equals the logged
    ''' result Id, which ProcessBackups uses: Id -1 gives "0" for the place's first hit.
    ''' </summary>
    Private Sub SaveBackup(ByVal Id As Integer, ByVal Path As String, ByVal BackupFolder As String, ByVal ContainerType As Container)
        If baBackup = BackupState.Save Or baBackup = BackupState.Restore Then
            If ContainerType.ContainerExists(BackupFolder & "\" & strSearchId & "\" & strSessionId) = False Then
                ContainerType.CreateContainer(BackupFolder)
                ContainerType.CreateContainer(BackupFolder & "\" & strSearchId)
                ContainerType.CreateContainer(BackupFolder & "\" & strSearchId & "\" & strSessionId)
            End If
            ' The copy overwrites an earlier backup with the same name.
            File.Copy(Path, BackupFolder & "\" & strSearchId & "\" & strSessionId & "\" & (Id + 1).ToString & strBackupExt, True)
        End If
    End Sub

    ''' <summary>
    ''' Hex content is replaced on the hex string, decoded back to bytes and written over Path. Text
    ''' content is handed to the content plug-in, whose Boolean is returned.
    ''' </summary>
    Public Function ReplaceContent(ByVal Path As String, ByRef Re As Regex, ByRef Content() As String, ByVal MatchCounts() As Integer, ByVal Replacement As String, ByVal ContainerType As Container, ByVal ct As Content, ByVal IsValid As Boolean) As Boolean
        Dim boolReturn As Boolean = False
        If strContentType = "Hex" Then
            Dim isDocument As New FileStream(Path, FileMode.Create, FileAccess.Write, FileShare.None)
            ' The replacement must be only uppercase hex digits. "0A1F" passes, "0a1f" throws, and
            ' an empty replacement passes.
            If Regex.Matches(Replacement, "^[0123456789ABCDEF]*$").Count <> 1 Then
                Throw New Exception("Replace With text is invalid.")
            End If
            Try
                Dim bytContent() As Byte = HexDecode(Re.Replace(Content(0), Replacement))
                isDocument.Write(bytContent, 0, bytContent.Length)
                boolReturn = True
            Catch exError As Exception
                isDocument.Flush()
                isDocument.Close()
                Throw exError
            Finally
                isDocument.Flush()
                isDocument.Close()
            End Try
        Else
            boolReturn = ct.ReplaceContent(Path, Re, Content, MatchCounts, Replacement)
        End If
        Return boolReturn
    End Function

    ''' <summary>
    ''' Matches content first, then the name, and combines them into one result. Both calls start
    ''' from the same Id, so a document matched both ways produces a single result with Id + 1 and
    ''' type DocumentNameAndContent.
    ''' </summary>
    Private Function ProcessDocument(ByVal Re As Regex, ByVal Id As Integer, ByVal OriginalPath As String, ByVal CurrentPath As String, ByVal Position As String, ByVal Action As SearchAction, ByVal ContainerType As Container) As Result
        Dim rReturn As New Result(Id, Result.ResultType.NotSet)
        rReturn.OriginalPath = OriginalPath
        rReturn.CurrentPath = CurrentPath
        rReturn.Position = Position
        rReturn.OriginalPosition = Position
        ' A stopped run returns before touching the file.
        If boolStop Then
            rReturn.Type = Result.ResultType.Stopped
            rReturn.Message = "Stopped."
            Return rReturn
        End If
        Dim strFullName As String = adrHelper.RightTrimSlash(CurrentPath & "\" & Position)
        Dim strExtension As String = ContainerType.GetExtension(strFullName)
        ' Returns an empty NotSet result, so callers ignore backup files.
        If strExtension = strBackupExt Then Return rReturn
        Dim rContent As New Result
        rContent.Type = Result.ResultType.Content
        rContent.OriginalPath = rReturn.OriginalPath
        rContent.CurrentPath = rReturn.CurrentPath
        rContent.OriginalPosition = rReturn.Position
        Dim rDocumentName As New Result
        rDocumentName.Type = Result.ResultType.DocumentName
        rDocumentName.OriginalPath = rReturn.OriginalPath
        rDocumentName.CurrentPath = rReturn.CurrentPath
        rDocumentName.OriginalPosition = rReturn.Position
        If boolDocumentContent = True Then
            rContent = ProcessContent(Re, Id, OriginalPath, CurrentPath, Position, Action, ContainerType)
            If rContent.Found > 0 Or rContent.Errors > 0 Then
                rReturn.Id = rContent.Id
                rReturn.Found = rContent.Found
                rReturn.Errors = rContent.Errors
                rReturn.Type = rContent.Type
                rReturn.Message = rContent.Message
            End If
        End If
        ' Name matching runs only for Text content. A rename updates Position and CurrentPath, so
        ' the logged result points at the new name.
        If boolDocumentName = True And strContentType = "Text" Then
            rDocumentName = ProcessName(Re, Id, OriginalPath, CurrentPath, Position, Action, Result.ResultType.DocumentName, ContainerType)
            If rDocumentName.Found > 0 Or rDocumentName.Errors > 0 Then
                rReturn.Position = rDocumentName.Position
                rReturn.CurrentPath = rDocumentName.CurrentPath
                ' When content also matched, the content's Id and error state are kept and only
                ' the type changes.
                If rReturn.Found > 0 Then
                    rReturn.Type = Result.ResultType.DocumentNameAndContent
                Else
                    rReturn.Id = rDocumentName.Id
                    If rReturn.Type <> Result.ResultType.ErrorResult Then rReturn.Type = Result.ResultType.DocumentName
                End If
                rReturn.Found = rDocumentName.Found
                If rReturn.Errors = 0 Then rReturn.Errors = rDocumentName.Errors
                ' The name's message comes first, then the content's, for example "2 matches in
                ' document name. 3 matches inside."
                rReturn.Message = (rDocumentName.Message & " " & rReturn.Message).Trim
            End If
        End If
        Return rReturn
    End Function

    ''' <summary>
    ''' Lists the files of one folder once per type pattern, filters each through IsInTypes, and
    ''' logs each document that matched or failed. Access denied for a pattern adds one error and
    ''' moves to the next pattern, and a missing folder is logged as one error.
    ''' </summary>
    Private Function ProcessDocuments(ByVal Re As Regex, ByVal Id As Integer, ByVal OriginalPath As String, ByVal CurrentPath As String, ByVal Position As String, ByVal Action As SearchAction, ByVal ContainerType As Container) As Result
        Dim rReturn As New Result(Id, Result.ResultType.Total)
        rReturn.CurrentPath = CurrentPath
        rReturn.OriginalPath = OriginalPath
        rReturn.Position = Position
        rReturn.OriginalPosition = Position
        Dim diDocument As New DirectoryInfo(CurrentPath & "\" & Position)
        If diDocument.Exists = True Then
            Dim strType As String
            For Each strType In astrFileTypes
                If boolStop = False Then
                    Try
                        Dim fiDocument As FileInfo
                        ' GetFiles applies the pattern itself, so "*.*" lists every file and the
                        ' exclusions are left to IsInTypes.
                        For Each fiDocument In diDocument.GetFiles(strType)
                            If boolStop Then
                                Exit For
                            End If
                            If IsInTypes(fiDocument.Name, ContainerType) Then
                                ' TrimSlash keeps Position "" from giving a relative path that
                                ' starts with a slash.
                                Dim rDocument As Result = ProcessDocument(Re, CInt(rReturn.Id), OriginalPath, CurrentPath, adrHelper.TrimSlash(Position & "\" & fiDocument.Name), Action, ContainerType)
                                If rDocument.Found > 0 Or rDocument.Errors > 0 Then
                                    rReturn.Id = rDocument.Id
                                    rReturn.Found += rDocument.Found
                                    rReturn.Errors += rDocument.Errors
                                    UpdateResult(rDocument, False)
                                End If
                            End If
                        Next
                    Catch exDenied As UnauthorizedAccessException
                        Dim rTemp As New Result(rReturn.Id, Result.ResultType.ErrorResult)
                        rTemp.Found = rReturn.Found
                        rTemp.Errors = 1
                        rTemp.CurrentPath = CurrentPath
                        rTemp.OriginalPath = OriginalPath
                        rTemp.Position = Position
                        rTemp.OriginalPosition = Position
                        rTemp.Message = "Access was denied."
                        UpdateResult(rTemp, False)
                        rReturn.Errors += 1
                    End Try
                Else
                    Dim rTemp As New Result(rReturn.Id, Result.ResultType.Stopped)
                    rTemp.CurrentPath = CurrentPath
                    rTemp.Position = Position
                    rTemp.OriginalPosition = Position
                    rTemp.Message = "Search was stopped."
                    rTemp.Found = rReturn.Found
                    UpdateResult(rTemp, False)
                    Exit For
                End If
            Next
        Else
            rReturn.Type = Result.ResultType.ErrorResult
            rReturn.Found = rReturn.Found
            rReturn.Message = "Access was denied. "
            UpdateResult(rReturn, False)
            rReturn.Errors += 1
        End If
        rReturn.Message = ActionText(Action) & " " & rReturn.Found.ToString & " documents with content matches."
        Return rReturn
    End Function

    ''' <summary>
    ''' Reads the file into the first half of a buffer twice its length, then converts from the last
    ''' byte backwards. Byte k's two hex characters go to positions 2k and 2k+1, which are never
    ''' before k, so no unread byte is overwritten. For example, bytes 0A FF give "0AFF".
    ''' </summary>
    Private Function HexEncode(ByVal Path As String) As String
        Dim sReturn As String = ""
        Dim isContent As New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.Read)
        Try
            Dim intPosition As Integer = CInt(isContent.Position)
            Dim i, c As Long
            c = isContent.Length
            Dim bytContent(CInt((isContent.Length * 2) - 1)) As Byte
            isContent.Read(bytContent, 0, CInt(isContent.Length))
            Dim strHex As String
            Try
                For i = 0 To c - 1
                    ' Hex gives uppercase digits without padding, so TwoDigit turns "A" into "0A".
                    strHex = TwoDigit(Hex(bytContent(c - i - 1)))
                    bytContent(bytContent.Length - (2 * i + 2)) = Asc(strHex(0))
                    bytContent(bytContent.Length - (2 * i + 1)) = Asc(strHex(1))
                Next
            Catch ex As Exception
                Throw ex
            End Try
            isContent.Position = intPosition
            isContent.Close()
            sReturn = Encoding.Default.GetString(bytContent)
        Catch ex_String As Exception
            isContent.Close()
            Throw ex_String
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Reverses HexEncode in place. Each pair of ASCII digits becomes one byte at index i, taken
    ''' from indices 2i and 2i+1, which are never behind i, and the array is then cut to half its
    ''' length. "0AFF" gives 0A FF, and the input is expected to have even length.
    ''' </summary>
    Private Function HexDecode(ByRef Content As String) As Byte()
        Dim strReturn As Byte() = Encoding.Default.GetBytes(Content)
        Dim i As Long
        For i = 0 To strReturn.Length / 2 - 1
            strReturn(i) = Byte.Parse(Chr(strReturn(i + i)) & Chr(strReturn(i + i + 1)), Globalization.NumberStyles.HexNumber)
        Next
        Array.Resize(strReturn, strReturn.Length / 2)
        Return strReturn
    End Function
#End Region

#Region " Results "
    ''' <summary>
    ''' These words go into each log's Action element, and GetBackups parses them back as
    ''' SessionState names.
    ''' </summary>
    Public Function ActionText(ByVal Action As SearchAction) As String
        If Action = SearchAction.Change Then Return "Changed"
        If Action = SearchAction.Find Then Return "Found"
        If Action = SearchAction.Fail Then Return "Failed"
        If Action = SearchAction.Undo Then Return "Undone"
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Inserts a space before every uppercase letter after the first, for example "FolderName"
    ''' gives "Folder Name". Skipping ahead by one after an insert moves past the space just added.
    ''' </summary>
    Public Function ObjectText(ByVal ResultType As Result.ResultType) As String
        Dim listName As New List(Of Char)
        listName.AddRange([Enum].GetName(GetType(Result.ResultType), ResultType))
        Dim intLoop As Integer
        For intLoop = 1 To listName.Count - 1
            If [Char].IsUpper(listName(intLoop)) Then
                listName.Insert(intLoop, " ")
                intLoop += 1
            End If
        Next
        Return New String(listName.ToArray)
    End Function

    ''' <summary>
    ''' Logs and announces one result for the place whose OriginalAddress equals res.OriginalPath.
    ''' Results with matches, clean zero results and totals pass the filter; error-only results do
    ''' nothing. Started results are announced but not logged, and ChangeBase also rewrites the
    ''' log's Base paths.
    ''' </summary>
    Private Sub UpdateResult(ByVal res As Result, ByVal ChangeBase As Boolean)
        If res.Found > 0 Or (res.Found = 0 And res.Errors = 0) Or res.Type = Result.ResultType.Total Then
            Dim intLoop As Integer
            For intLoop = 0 To plPlaces.Count - 1
                If plPlaces(intLoop).OriginalAddress = res.OriginalPath Then
                    ' Settings-style Id -1 is logged as 0.
                    If res.Id = -1 Then
                        res.Id = 0
                    End If
                    If res.Type <> Result.ResultType.Started Then
                        SaveResult(res, plPlaces(intLoop).ResultAddress)
                        If ChangeBase Then
                            Dim fsLog As New FileStream(plPlaces(intLoop).ResultAddress, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim srLog As New StreamReader(fsLog)
                            Dim strContent As String = srLog.ReadToEnd
                            srLog.Close()
                            fsLog.Close()
                            fsLog = New FileStream(plPlaces(intLoop).ResultAddress, FileMode.Create, FileAccess.Write, FileShare.None)
                            ' Matches the Path start tag, or the empty tag CreateResults writes,
                            ' and puts a full element with the new path in its place. OriginalPath
                            ' is handled the same way.
                            Dim rMatch As New Regex("<Path[>]?[^>]*>")
                            strContent = rMatch.Replace(strContent, "<Path>" & res.CurrentPath & "</Path>")
                            rMatch = New Regex("<OriginalPath[>]?[^>]*>")
                            strContent = rMatch.Replace(strContent, "<OriginalPath>" & res.OriginalPath & "</OriginalPath>")
                            Dim writer As New StreamWriter(fsLog)
                            writer.Write(strContent)
                            writer.Close()
                            fsLog.Close()
                        End If
                    End If
                    ' Handlers receive a copy, so later changes to res by the worker do not reach
                    ' them.
                    OnResultSent(New Result(res))
                    If res.Found > 0 Then
                        ' The first hit has Id 0, so ResultCount equals the number of hits
                        ' numbered so far.
                        plPlaces(intLoop).ResultCount = res.Id + 1
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the results whose Ids fall in the page, without loading the whole log. Page 2 at 20
    ''' per page covers Ids 40 to 59, and Total results are left out. Nothing is returned when the
    ''' place has no log or the first Id cannot be found.
    ''' </summary>
    Public Function GetResultPage(ByVal PageNumber As Integer, ByVal PlaceAddress As String) As List(Of Result)
        Dim strAddress As String = ""
        Dim pPlace As Place = Me.Places.GetPlaceByAddress(PlaceAddress)
        strAddress = pPlace.ResultAddress
        If strAddress <> "" Then
            Dim intStart As Integer = PageNumber * intResultsPerPage
            Dim intEnd As Integer = intStart + intResultsPerPage - 1
            Dim bytRead As Byte() = New Byte(99) {}
            Dim chrRead As [Char]() = New [Char](99) {}
            Dim strRead As String = ""
            Dim lngPrevious As Long
            Dim intContentStart As Integer
            Dim FS As New FileStream(strAddress, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            intContentStart = -1
            ' Reads 100-byte blocks until the Base element has been seen whole, then parses just
            ' that element for the place paths.
            Do While intContentStart = -1
                FS.Read(bytRead, 0, bytRead.Length)
                strRead &= Encoding.Default.GetString(bytRead)
                intContentStart = strRead.IndexOf("<Base>")
            Loop
            Dim intHeaderEnd As Integer = intContentStart
            intContentStart = -1
            Do While intContentStart = -1
                FS.Read(bytRead, 0, bytRead.Length)
                strRead &= Encoding.Default.GetString(bytRead)
                intContentStart = strRead.IndexOf("</Base>")
            Loop
            Dim xDoc As New XmlDocument
            ' The 7 added is the length of "</Base>", so the closing tag is included.
            xDoc.LoadXml(strRead.Substring(intHeaderEnd, intContentStart - intHeaderEnd + 7))
            Dim strOriginalPlace As String = xDoc.SelectSingleNode("Base/OriginalPath").InnerText
            Dim strPath As String = xDoc.SelectSingleNode("Base/Path").InnerText
            If strPath = "" Then strPath = strOriginalPlace
            Dim intResultEndIndex As Integer = -1
            Dim intNextMatch As Integer = -1
            Dim intResultStartIndex As Integer = -1
            FS.Position = intHeaderEnd - 10
            Dim strResultFind As String = "<Result><Id>" & intStart.ToString & "</Id>"
            intContentStart = -1
            Dim intContentEnd As Integer
            Do While intContentStart = -1
                ' If the stream did not move since the last block, the end of the file was reached
                ' without finding the text, and Nothing is returned.
                If lngPrevious = FS.Position Then FS.Close() : Return Nothing
                lngPrevious = FS.Position
                ' A new reader reads each block, and the position is set by hand afterwards,
                ' because the reader may have buffered past the block.
                Dim srFind As New StreamReader(FS, Encoding.Default)
                With srFind
                    .Read(chrRead, 0, chrRead.Length)
                End With
                strRead = New [String](chrRead)
                FS.Position = lngPrevious + 100
                intContentStart = strRead.IndexOf(strResultFind)
                intContentEnd = strRead.IndexOf("</SearchResult>")
                ' Reaching the end of the results closes the range there when the page runs past
                ' the last result.
                If intContentEnd > -1 Then
                    intContentStart = intContentEnd
                    intNextMatch = 0
                    strResultFind = ""
                End If
                ' Three targets are found in turn: the start of the first Id, then the start of
                ' the last Id, then the "</Result>" after it. Each found offset is converted to a
                ' file offset by adding the block's start.
                If intContentStart > -1 Then
                    intContentStart = intContentStart + lngPrevious
                    If intResultStartIndex = -1 Then
                        intResultStartIndex = intContentStart
                        strResultFind = "<Result><Id>" & intEnd.ToString & "</Id>"
                        intContentStart = -1
                        GoTo ContinueLine
                    ElseIf intNextMatch = -1 Then
                        intNextMatch = intContentStart
                        strResultFind = "</Result>"
                        intContentStart = -1
                        GoTo ContinueLine
                    ElseIf intResultEndIndex = -1 Then
                        intResultEndIndex = intContentStart + strResultFind.Length
                    End If
                End If
ContinueLine:
                ' Steps back by the target's length minus one, so a tag split across two blocks is
                ' still found; for "</Result>" that is 8.
                FS.Position -= strResultFind.Length - 1
            Loop
            FS.Position = intResultStartIndex
            Dim srRead As New StreamReader(FS, Encoding.UTF8)
            Dim chrResult(intResultEndIndex - intResultStartIndex - 1) As [Char]
            With srRead
                .Read(chrResult, 0, chrResult.Length)
            End With
            Dim strResult As [String] = New [String](chrResult)
            ' intRemove is the length of "<Id>" plus "</Id>" plus the digits, for example 11 for
            ' "<Id>59</Id>". It trims the text so the page ends at the last result's own
            ' "</Result>".
            Dim intRemove As Integer = 9 + intEnd.ToString.Length
            Dim ReRemoveTop As New Regex("^.*\<Result\>\<Id\>" & intEnd.ToString & "\<\/Id\>")
            Dim strLeft As String = ReRemoveTop.Match(strResult).Value
            Dim ReGetBottom As New Regex("\<Id\>" & intEnd.ToString & "\<\/Id\>.*")
            Dim strRight As String = ReGetBottom.Match(strResult).Value
            If strLeft <> "" Then
                strRight = strRight.Substring(intRemove, (strRight.IndexOf("</Result>") + 9) - intRemove)
                strResult = strLeft & strRight
            End If
            xDoc = New XmlDocument
            xDoc.LoadXml("<ResultPage>" & strResult & "</ResultPage>")
            srRead.Close()
            FS.Close()
            Dim rReturn As New List(Of Result)
            Dim nl As XmlNodeList = xDoc.SelectNodes("ResultPage/Result")
            For Each xNode As XmlNode In nl
                ' Totals are skipped, and each result gets the place paths read from Base instead
                ' of the position alone.
                If xNode("Type").InnerText <> "Total" Then
                    Dim res As New Result(CLng(xNode("Id").InnerText), CType([Enum].Parse(GetType(Result.ResultType), xNode("Type").InnerText), Result.ResultType))
                    res.OriginalPath = strOriginalPlace
                    res.CurrentPath = strPath
                    res.Found = CLng(xNode("Found").InnerText)
                    res.Errors = CInt(xNode("Errors").InnerText)
                    res.Position = xNode("Position").InnerText
                    res.OriginalPosition = xNode("OriginalPosition").InnerText
                    res.Message = xNode("Message").InnerText
                    rReturn.Add(res)
                End If
            Next
            Return rReturn
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends one Result element to a place log by overwriting the 35-character closing tags and
    ''' writing them back after it. Results with errors and no matches are not written. Any
    ''' exception returns False.
    ''' </summary>
    Private Function SaveResult(ByVal Res As Result, ByVal PathResult As String) As Boolean
        Dim boolReturn As Boolean
        Try
            If Res.Found > 0 Or (Res.Found = 0 And Res.Errors = 0) Then
                Dim isResultFile As New FileStream(PathResult, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                Dim xtwResult As New XmlTextWriter(isResultFile, Nothing)
                ' This relies on the file ending exactly in "</SearchResult></Location></Search>",
                ' which CreateResults and each earlier call leave in place.
                xtwResult.BaseStream.Position = xtwResult.BaseStream.Length - 35
                xtwResult.WriteStartElement("Result")
                xtwResult.WriteStartElement("Id")
                xtwResult.WriteString(Res.Id)
                xtwResult.WriteEndElement()
                xtwResult.WriteStartElement("Type")
                xtwResult.WriteString(Res.Type.ToString)
                xtwResult.WriteEndElement()
                xtwResult.WriteStartElement("Found")
                xtwResult.WriteString(Res.Found)
                xtwResult.WriteEndElement()
                xtwResult.WriteStartElement("Errors")
                xtwResult.WriteString(Res.Errors)
                xtwResult.WriteEndElement()
                xtwResult.WriteStartElement("Position")
                xtwResult.WriteString(Res.Position)
                xtwResult.WriteEndElement()
                xtwResult.WriteStartElement("OriginalPosition")
                xtwResult.WriteString(Res.OriginalPosition)
                xtwResult.WriteEndElement()
                xtwResult.WriteStartElement("Message")
                xtwResult.WriteString(Res.Message)
                xtwResult.WriteEndElement()
                xtwResult.WriteEndElement()
                xtwResult.WriteRaw("</SearchResult></Location></Search>")
                xtwResult.Close()
                isResultFile.Close()
            End If
            boolReturn = True
        Catch ex As Exception
            boolReturn = False
        End Try
        Return boolReturn
    End Function

    ''' <summary>
    ''' Copies the first place log to SavePath, then for each other log backs up over the final
    ''' "&lt;/Search&gt;" (9 characters) and appends that log from "&lt;Location&gt;" to its end.
    ''' Three logs give one Search element with three Location elements. Returns "" when the session
    ''' has no logs.
    ''' </summary>
    Public Function MergeResults(ByVal SavePath As String) As String
        Dim xContainerType As Container = GetContainerType("Windows")

        Dim strSessionFolder As String = SaveToFolder & "\" & strProductName & " Sessions\" & strSearchId & "\" & strSessionId
        ' The default target is "Result\<search title>.xml" in the session folder, or "Untitled
        ' Search Result.xml" for an unsaved search.
        If SavePath = "" Then
            xContainerType.CreateContainer(strSessionFolder & "\Result")
            If strSearchAddress = "" Then
                SavePath = strSessionFolder & "\Result\Untitled Search Result" & strResultExt
            Else
                SavePath = strSessionFolder & "\Result\" & adrHelper.GetName(strSearchAddress, False) & strResultExt
            End If
        End If

        Dim strResults() As String = xContainerType.GetContents(strSessionFolder, "*" & strResultExt, False)
        If strResults.Length = 0 Then Return ""
        xContainerType.CopyContent(strResults(0), SavePath, True)
        Dim isMerge As New FileStream(SavePath, FileMode.Open, FileAccess.Write, FileShare.None)
        Dim sw As New IO.StreamWriter(isMerge)
        isMerge.Position = isMerge.Length
        Dim bytContent() As Byte
        Dim isResult As FileStream
        Dim strContent As String
        Dim intLoc As Integer
        Dim intLoop As Integer
        For intLoop = 0 To strResults.Length - 1
            If intLoop > 0 Then
                isMerge.Position -= 9
                isResult = New FileStream(strResults(intLoop), FileMode.Open, FileAccess.Read, FileShare.Read)
                ReDim bytContent(199)
                strContent = ""
                intLoc = -1
                Do While intLoc = -1
                    isResult.Read(bytContent, 0, bytContent.Length)
                    strContent &= Encoding.Default.GetString(bytContent)
                    intLoc = strContent.IndexOf("<Location>")
                Loop
                ' The text offset of "<Location>" is used as a byte offset, with the rest of the
                ' log copied in blocks of up to 200 bytes.
                isResult.Position = intLoc
                Do While (isResult.Position < isResult.Length)
                    If (isResult.Length - isResult.Position) < bytContent.Length Then
                        Array.Resize(bytContent, CInt(isResult.Length - isResult.Position))
                    End If
                    isResult.Read(bytContent, 0, bytContent.Length)
                    isMerge.Write(bytContent, 0, bytContent.Length)
                Loop
                isResult.Close()
            End If
        Next
        isMerge.Close()
        Return SavePath
    End Function
#End Region

#Region " Undo "
    ''' <summary>
    ''' Undoes only the newest undoable session. GetBackups also deletes the other session folders.
    ''' The table must hold at least one row, because row 0 is read.
    ''' </summary>
    Public Function Undo() As Boolean
        If IsUndoEnabled Then
            Dim strBackups As String() = GetBackups()
            dtBackup.Rows.Clear()
            For Each Backup As String In strBackups
                Dim strTimestamp As String = adrHelper.GetName(Backup, False)
                ' Session folder names are Timestamp values, so the folder name gives the
                ' session's date.
                Dim dtStamp As DateTime = GetDateTimeFromStamp(strTimestamp)
                Dim drBack As DataRow = dtBackup.NewRow
                drBack("BackupDate") = dtStamp
                drBack("BackupPath") = Backup
                dtBackup.Rows.Add(drBack)
            Next
            Dim viewResults As New DataView(dtBackup)
            viewResults.Sort = "BackupDate desc"
            dtBackup = viewResults.ToTable
            Return ProcessBackups(dtBackup.Rows(0)("BackupPath"), False)
        Else : Return False
        End If
    End Function

    ''' <summary>
    ''' Reads a Timestamp stamp back: characters 0-1 are the year after 2000, then month, day, hour,
    ''' minute and second, two digits each. The stamp needs at least 12 digits.
    ''' </summary>
    Private Function GetDateTimeFromStamp(ByVal Stamp As String) As DateTime
        Return New DateTime(CInt(Stamp.Substring(0, 2)) + 2000, CInt(Stamp.Substring(2, 2)), CInt(Stamp.Substring(4, 2)), CInt(Stamp.Substring(6, 2)), CInt(Stamp.Substring(8, 2)), CInt(Stamp.Substring(10, 2)))
    End Function

    ''' <summary>
    ''' Address is a session folder. For each place log it opens one new undo session, then restores
    ''' content and name changes in log order and folder renames in reverse order. It marks the log
    ''' Undone, logs a total and deletes the backup folder, and finally sets the session's settings
    ''' copy back to Save so GetBackups no longer offers it.
    ''' </summary>
    Private Function ProcessBackups(ByVal Address As String, ByVal Delete As Boolean) As Boolean
        Dim xCT As Container = GetContainerType("Windows")

        '<Location>
        '    <Base>
        '        <Path></Path>
        '        <OriginalPath></OriginalPath>
        '    </Base>
        '    <SearchResult>
        '        <Result>
        '            <Id>[Integer]</Id>
        '            <Type>[Result ResultType]</Type>
        '            <OriginalPosition>[Postion when searched]</OriginalPosition>
        '            <Position>[Position as is on the point of being undone]</Position>
        '            <Found>[All]</Found>
        '            <Errors>[Same]<Errors>
        '            <Message>[unchanged]</Message>
        '        </Result>
        '    </SearchResult>
        '</Location>
        '</Search>

        Dim strContainers() As String
        Dim strStorageFolder, strSession, strLocation, strOriginalLocation, strBackupLocation, strTargetLocation, strOriginalBackupLocation As String
        Dim xdRestore As New XmlDocument
        strSession = ""
        ' An address that is not a folder changes nothing and still returns True.
        If xCT.GetAddressType(Address) = AddressType.Folder Then
            strContainers = xCT.GetContents(Address, "*" & strResultExt, False)
            For Each strContainer As String In strContainers
                Dim intCounter As Integer = 0
                xdRestore.Load(strContainer)
                strSession = xdRestore.SelectSingleNode("Search").Attributes("sessionId").InnerText
                strLocation = xdRestore.SelectSingleNode("Search/Location/Base/Path").InnerText
                strOriginalLocation = xdRestore.SelectSingleNode("Search/Location/Base/OriginalPath").InnerText
                Dim xContainerType As Container = GetContainerType("Windows")
                If strLocation = "" Then strLocation = strOriginalLocation
                Dim atPath As AddressType = xContainerType.GetAddressType(strLocation)
                Dim nlResults As XmlNodeList = xdRestore.SelectNodes("//Result")
                ' When the first logged result has no position and the place is a document, the
                ' place was a single file, so its backup folder sits beside the file.
                Dim boolContainer As Boolean = (nlResults(0)("Position").InnerText = "")
                If boolContainer And atPath = AddressType.Document Then
                    strStorageFolder = strLocation.Substring(0, strLocation.LastIndexOf("\"))
                    strOriginalBackupLocation = strOriginalLocation.Substring(0, strOriginalLocation.LastIndexOf("\"))
                Else
                    strStorageFolder = strLocation
                    strOriginalBackupLocation = strOriginalLocation
                End If
                ' A new session is opened for the undo, so its results are logged separately. This
                ' also replaces strSessionId. It is opened once, for the first place log, because
                ' CreateResults starts every place's log afresh.
                If strContainer = strContainers(0) Then
                    strSessionId = Timestamp()
                    CreateResults(True)
                End If
                Dim rReturn As New Result
                rReturn.OriginalPath = strOriginalLocation
                rReturn.CurrentPath = strLocation
                ' Delete is False on every call from Undo, so this block always runs from there.
                If Delete = False Then
                    If boolContainer = True Then
                        rReturn.OriginalPath = strOriginalLocation
                        rReturn.CurrentPath = strOriginalLocation
                    End If

                    ' contains() catches both Content and DocumentNameAndContent for 'Content',
                    ' and both DocumentName and DocumentNameAndContent for 'DocumentName'.
                    nlResults = xdRestore.SelectNodes("//Result[contains(Type, 'Content') or contains(Type, 'DocumentName')]")
                    Dim boolRenamedContainer As Boolean
                    Dim intResults As Integer
                    For intResults = 0 To nlResults.Count - 1
                        rReturn.Id = CLng(nlResults(intResults)("Id").InnerText)
                        rReturn.Type = CType([Enum].Parse(GetType(Result.ResultType), nlResults(intResults)("Type").InnerText), Result.ResultType)
                        rReturn.OriginalPosition = nlResults(intResults)("OriginalPosition").InnerText
                        rReturn.Position = nlResults(intResults)("Position").InnerText
                        boolRenamedContainer = False
                        ' An empty position means the place itself was changed.
                        If nlResults(intResults)("Position").InnerText = "" Then
                            strBackupLocation = strOriginalLocation
                            strTargetLocation = strLocation
                        Else
                            strBackupLocation = adrHelper.RightTrimSlash(strLocation & "\" & nlResults(intResults)("OriginalPosition").InnerText)
                            strTargetLocation = adrHelper.RightTrimSlash(strLocation & "\" & nlResults(intResults)("Position").InnerText)
                        End If
                        ' A renamed document is renamed back from its current path to its original
                        ' one.
                        If rReturn.Type = Result.ResultType.DocumentName Then
                            boolRenamedContainer = xContainerType.RenameItem(strTargetLocation, strBackupLocation, False)
                            rReturn.Type = Result.ResultType.DocumentName
                        ElseIf rReturn.Type = Result.ResultType.Content Or rReturn.Type = Result.ResultType.DocumentNameAndContent Then
                            'Without the backup folder the file content cannot be restored.
                            If xContainerType.GetAddressType(strStorageFolder & "\" & strProductName & " Backup") = AddressType.Folder Then
                                If nlResults(intResults)("Type").InnerText.IndexOf("Content") > -1 Then
                                    ' The backup named by the result Id is moved onto the original
                                    ' path. When the document was also renamed, MoveDocument is
                                    ' then called on the current path with an empty destination,
                                    ' and its result decides success.
                                    boolRenamedContainer = xContainerType.MoveDocument(strStorageFolder & "\" & strProductName & " Backup\" & strSearchId & "\" & strSession & "\" & nlResults(intResults)("Id").InnerText & strBackupExt, strBackupLocation)
                                    If boolRenamedContainer And (strTargetLocation <> strBackupLocation) Then
                                        boolRenamedContainer = xContainerType.MoveDocument(strTargetLocation, "")
                                    End If
                                End If
                            Else
                                rReturn.Message = "Undo not enabled."
                            End If
                        End If
                        ' Swapping the positions makes the logged result read from the current
                        ' name back to the original.
                        If boolRenamedContainer = True Then
                            Dim strTemp As String = rReturn.Position
                            rReturn.Position = rReturn.OriginalPosition
                            rReturn.OriginalPosition = strTemp
                            rReturn.Message = "Change to " & ObjectText(rReturn.Type).ToLower & " was " & ActionText(SearchAction.Undo).ToLower
                        Else
                            ' A failed restore is logged as an ErrorResult, keeping any reason set
                            ' earlier.
                            rReturn.Message = "Restore for " & [Enum].GetName(GetType(Result.ResultType), rReturn.Type).ToLower & " " & ActionText(SearchAction.Fail) & ". " & rReturn.Message
                            rReturn.Type = Result.ResultType.ErrorResult
                        End If
                        rReturn.Position = CorrectLeadAddress(xdRestore, rReturn.Position)
                        UpdateResult(rReturn, False)
                        intCounter += 1
                    Next
                    ' Positions logged below a renamed folder use its new name, so documents are
                    ' restored first while those names still hold. Folders are then renamed back
                    ' starting from the last one logged, which is the deepest.
                    nlResults = xdRestore.SelectNodes("//Result[Type = 'FolderName']")
                    Dim intLoop As Integer
                    For intLoop = 0 To nlResults.Count - 1
                        rReturn.Id = CLng(nlResults(nlResults.Count - 1 - intLoop)("Id").InnerText)
                        If nlResults(nlResults.Count - 1 - intLoop)("Position").InnerText = "" Then
                            strBackupLocation = strOriginalLocation
                            strTargetLocation = strLocation
                        Else
                            strBackupLocation = adrHelper.RightTrimSlash(strLocation & "\" & nlResults(nlResults.Count - 1 - intLoop)("OriginalPosition").InnerText)
                            strTargetLocation = adrHelper.RightTrimSlash(strLocation & "\" & nlResults(nlResults.Count - 1 - intLoop)("Position").InnerText)
                        End If
                        ' Only folders still found under their new name are renamed back.
                        If xContainerType.GetAddressType(strTargetLocation) = AddressType.Folder Then
                            xContainerType.RenameItem(strTargetLocation, strBackupLocation, True)
                            rReturn.OriginalPosition = nlResults(nlResults.Count - 1 - intLoop)("Position").InnerText
                            rReturn.Position = nlResults(nlResults.Count - 1 - intLoop)("OriginalPosition").InnerText
                            rReturn.Type = Result.ResultType.FolderName
                            rReturn.Message = "Change to " & ObjectText(rReturn.Type).ToLower & " was undone."
                            rReturn.Position = CorrectLeadAddress(xdRestore, rReturn.Position)
                            UpdateResult(rReturn, False)
                            intCounter += 1
                        End If
                    Next
                End If

                rReturn.Type = Result.ResultType.Total
                If intCounter = 0 Then
                    rReturn.Message = "No changes were undone."
                Else
                    rReturn.Message = intCounter.ToString & " changes were undone."
                End If

                ' Marking the log Undone means GetBackups no longer finds SessionState.Changed
                ' there.
                xdRestore.SelectSingleNode("Search/Action").InnerText = [Enum].GetName(GetType(SessionState), SessionState.Undone)
                Dim xtwResults As New XmlTextWriter(strContainer, Nothing)
                xtwResults.Formatting = System.Xml.Formatting.None
                xdRestore.Save(xtwResults)
                xtwResults.Close()
                UpdateResult(rReturn, False)

                ' The backup folder at the original location is deleted after each place log.
                xContainerType.DeleteFolder(strOriginalBackupLocation & "\" & strProductName & " Backup", 0)
            Next

            ' strSession holds the session read from the last log, whose settings copy is switched
            ' back to Save.
            Dim strSessionSearch As String = GetSessionAddress(strSession)
            Dim xdSession As XmlDocument = New XmlDocument
            xdSession.Load(strSessionSearch)
            xdSession.SelectSingleNode("Search/Settings/Backup").InnerText = [Enum].GetName(GetType(BackupState), BackupState.Save)
            xdSession.Save(strSessionSearch)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the leading folders of a position to their original names, using the FolderName
    ''' results in the log. It walks up from the parent and stops at the first folder that was not
    ''' renamed. "b2\c.txt", with a result Position "b2" and OriginalPosition "b", gives "b\c.txt".
    ''' </summary>
    Private Function CorrectLeadAddress(ByVal ResultDocument As XmlDocument, ByVal Position As String) As String
        If Position.IndexOf("\") <> -1 Then
            Dim strFolder As String = Position
            Dim strResult As String = ""
            Dim nNode As XmlNode
            Dim intScan As Integer
            For intScan = 0 To strFolder.Split("\").Length - 2
                strResult = strFolder.Substring(strFolder.LastIndexOf("\")) & strResult
                strFolder = adrHelper.GetParentFolder(strFolder)
                ' A folder name containing an apostrophe is quoted with double quotes in the
                ' XPath, so the literal stays intact.
                If strFolder.IndexOf("'") = -1 Then
                    nNode = ResultDocument.SelectSingleNode("//Result[Type='FolderName' and Position ='" & strFolder & "']")
                Else
                    nNode = ResultDocument.SelectSingleNode("//Result[Type='FolderName' and Position =""" & strFolder & """]")
                End If
                If nNode Is Nothing Then
                    Exit For
                End If
                strFolder = nNode("OriginalPosition").InnerText
            Next
            Return strFolder & strResult
        Else
            Return Position
        End If
    End Function

    ''' <summary>
    ''' Builds "&lt;SaveToFolder&gt;\&lt;product&gt;
    ''' Sessions\&lt;searchId&gt;\&lt;Session&gt;\&lt;searchId&gt;" plus the search extension, the
    ''' same path SaveSearch writes.
    ''' </summary>
    Private Function GetSessionAddress(ByVal Session As String) As String
        Return SaveToFolder & "\" & strProductName & " Sessions\" & strSearchId & "\" & Session & "\" & strSearchId & strSearchExt
    End Function
#End Region

#Region " Filters "
    Private lContentPlugIns As New List(Of Content)
    Private lContainerPlugIns As New List(Of Container)
    ''' <summary>
    ''' Makes two passes over the dlls in the PlugIns folder. The first loads every dll as a
    ''' Container and keeps those that load; the second loads every dll as a Content and attaches it
    ''' to the container whose Description it names. Containers must exist before any Content can
    ''' attach. Returns True only when a default Content loaded, and any exception returns False.
    ''' </summary>
    Private Function GetFilters() As Boolean
        Dim boolReturn As Boolean
        Dim strFolder As String = adrHelper.BaseAddress & "\PlugIns"
        Try
            Dim di As New DirectoryInfo(strFolder)
            Dim boolDefault As Boolean = False
            Dim intAssembly As Integer = 0
            Do
                Dim fi As FileInfo
                For Each fi In di.GetFiles("*.dll", SearchOption.TopDirectoryOnly)
                    If intAssembly = 0 Then
                        Dim xCT As New Container
                        If xCT.Load(fi.FullName) = True Then
                            lContainerPlugIns.Add(xCT)
                        End If
                    Else
                        Dim xC As New Content(fi.FullName)
                        ' GoTo leaves after the first container that matches, so a Content is
                        ' attached to at most one container.
                        For Each xCT As Container In lContainerPlugIns
                            If xCT.Description = xC.Container Then
                                xCT.AddContentType(xC)
                                GoTo EndOfLoop
                            End If
                        Next
EndOfLoop:
                        If xC.IsLoaded = True Then
                            lContentPlugIns.Add(xC)
                            If xC.IsDefault = True Then
                                boolDefault = True
                            End If
                        End If
                    End If
                Next
                intAssembly += 1
            Loop Until intAssembly > 1
            boolReturn = boolDefault
        Catch exError As Exception
            boolReturn = False
            Return boolReturn
        End Try
        Return boolReturn
    End Function

    ''' <summary>
    ''' Returns the first container whose Description equals the name, or Nothing. Every lookup here
    ''' asks for "Windows".
    ''' </summary>
    Public Function GetContainerType(ByVal ContainerType As String) As Container
        For Each xCT As Container In lContainerPlugIns
            If xCT.Description = ContainerType Then Return xCT
        Next
        Return Nothing
    End Function
#End Region

End Class
