''' <summary>
''' A temporary folder and an engine set up the way the window program sets one up. Paths are
''' written with backslashes, as on Windows; MONO_IOMAP maps them. The engine reports from its own
''' threads, so Run collects results until the run has ended.
''' </summary>
Public Class Fixture
    Implements IDisposable

    Public Folder As String
    Public se As PlacerEngine

    Public Sub New()
        Folder = Path.GetTempPath().Replace("/", "\") & "placer" & Guid.NewGuid.ToString("N")
        Directory.CreateDirectory(Folder)
        se = NewEngine()
    End Sub

    Public Function NewEngine() As PlacerEngine
        Dim e As New PlacerEngine
        e.Clear()
        e.SaveToFolder = Folder & "\saved"
        Return e
    End Function

    ''' <summary>
    ''' Writes a document under the fixture folder, making its folders, and returns its path.
    ''' </summary>
    Public Function Write(ByVal RelativePath As String, ByVal Text As String) As String
        Dim strPath As String = Folder & "\" & RelativePath
        Directory.CreateDirectory(strPath.Substring(0, strPath.LastIndexOf("\")))
        File.WriteAllText(strPath, Text)
        Return strPath
    End Function

    Public Function Open(ByVal Address As String) As OpenState
        Return se.Open(Address, se.GetContainerType("Windows"))
    End Function

    Public Function Run(ByVal Find As String, ByVal Action As SearchAction) As List(Of Result)
        se.Content.Clear()
        se.Content.Add(Find)
        Return Run(Action)
    End Function

    ''' <summary>
    ''' With StopAtOnce the run is stopped right after it starts, as the Stop button does.
    ''' </summary>
    Public Function Run(ByVal Action As SearchAction, Optional ByVal StopAtOnce As Boolean = False) As List(Of Result)
        Dim lst As New List(Of Result)
        Dim evDone As New Threading.ManualResetEvent(False)
        Dim h As PlacerEngine.ResultSentEventHandler =
            Sub(source As Object, r As Result)
                SyncLock lst
                    lst.Add(r)
                End SyncLock
                If r.Type = Result.ResultType.Completed Or r.Type = Result.ResultType.NoContent Or
                   r.Type = Result.ResultType.NoPlaces Or r.Type = Result.ResultType.NoCriteria Then evDone.Set()
            End Sub
        AddHandler se.ResultSent, h
        se.StartSearching(Action)
        If StopAtOnce Then se.StopSearching()
        Assert.True(evDone.WaitOne(60000), "The run did not end.")
        RemoveHandler se.ResultSent, h
        ' Completed is sent just before the engine takes settings again.
        Do While se.IsBusy
            Threading.Thread.Sleep(10)
        Loop
        Return lst
    End Function

    ''' <summary>
    ''' Collects what the engine sends while Action runs on the caller's thread, such as Undo.
    ''' </summary>
    Public Function Collect(ByVal Action As Action) As List(Of Result)
        Dim lst As New List(Of Result)
        Dim h As PlacerEngine.ResultSentEventHandler = Sub(source As Object, r As Result) lst.Add(r)
        AddHandler se.ResultSent, h
        Action()
        RemoveHandler se.ResultSent, h
        Return lst
    End Function

    ''' <summary>
    ''' Session ids have one-second resolution, so an undo waits for the next second to get a
    ''' session of its own.
    ''' </summary>
    Public Sub WaitForNextSecond()
        Dim intSecond As Integer = Now.Second
        Do While Now.Second = intSecond
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Shared Function OfType(ByVal Results As List(Of Result), ByVal Type As Result.ResultType) As List(Of Result)
        Return Results.Where(Function(r) r.Type = Type).ToList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
