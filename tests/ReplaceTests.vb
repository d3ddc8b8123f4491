''' <summary>
''' Tests of the Change action and of Undo. MakePlace builds a place whose own name, two subfolders
''' and one document name contain "apple". Replace turns undo on, changes "apple" to "pear" and then
''' waits for the next second, so that a later Undo gets a session of its own. The tests read files
''' back by their renamed or restored paths and check the backups, HasBackups, and the results Undo
''' sends, which are gathered through Fixture.Collect.
''' </summary>
Public Class ReplaceTests
    Implements IDisposable

    Private fx As New Fixture

    Public Sub Dispose() Implements IDisposable.Dispose
        fx.Dispose()
    End Sub

    ''' <summary>
    ''' Three documents, one inside renamed subfolders, in a place whose own name matches.
    ''' </summary>
    Private Function MakePlace(ByVal Name As String) As String
        ' f1, f11 and f2 match only by content. The deep document matches by name and content, and
        ' sits under two matching folders.
        fx.Write(Name & "\f1.txt", "one apple")
        fx.Write(Name & "\f11.txt", "eleven apple")
        fx.Write(Name & "\f2.txt", "two apple")
        fx.Write(Name & "\apple_a\apple_b\apple_x.txt", "deep apple")
        Return fx.Folder & "\" & Name
    End Function

    Private Function Replace() As List(Of Result)
        fx.se.IsUndoEnabled = True
        fx.se.ReplaceWithText = "pear"
        Dim lst As List(Of Result) = fx.Run("apple", SearchAction.Change)
        ' Session ids have one-second resolution, so the wait keeps a following undo's session
        ' apart from this one.
        fx.WaitForNextSecond()
        Return lst
    End Function

    Private Function Read(ByVal RelativePath As String) As String
        Return File.ReadAllText(fx.Folder & "\" & RelativePath)
    End Function

    <Fact>
    Public Sub ReplaceChangesContentsNamesAndFoldersAndKeepsBackups()
        ' The place's own name matches too, so after the change the place becomes pear_place.
        fx.Open(MakePlace("apple_place"))

        Dim lst As List(Of Result) = Replace()

        Assert.Equal("one pear", Read("pear_place\f1.txt"))
        Assert.Equal("deep pear", Read("pear_place\pear_a\pear_b\pear_x.txt"))
        Assert.False(Directory.Exists(fx.Folder & "\apple_place"))
        ' The backups live inside the place, which now has its new name.
        Dim strBackups As String = fx.Folder & "\pear_place\Placer Backup"
        ' This selects Content and DocumentNameAndContent results, each of which must have exactly
        ' one backup named by its Id and holding the old text.
        For Each r As Result In lst.Where(Function(x) x.Type.ToString.Contains("Content"))
            Dim strBackup As String = Directory.GetFiles(strBackups, r.Id & ".brf", SearchOption.AllDirectories).Single
            Assert.Contains("apple", File.ReadAllText(strBackup))
            ' <place>\Placer Backup\<search id>\<session id>\<id>.brf
            Assert.Equal(3, strBackup.Substring(strBackups.Length).Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries).Length)
        Next
        ' Four changed contents: f1, f11, f2 and apple_x.txt.
        Assert.Equal(4, lst.Where(Function(x) x.Type.ToString.Contains("Content")).Count)
        Assert.True(fx.se.HasBackups)
    End Sub

    <Fact>
    Public Sub ReplaceWritesADocumentBackInTheEncodingItWasReadIn()
        Dim strDoc As String = fx.Folder & "\u.txt"
        ' The document is written as UTF-16 with a byte-order mark, and "€" cannot be stored in a
        ' single-byte ASCII form.
        File.WriteAllText(strDoc, "apple €", Text.Encoding.Unicode)
        fx.Open(strDoc)
        fx.se.ReplaceWithText = "pear"

        fx.Run("apple", SearchAction.Change)

        ' The expected bytes are the UTF-16 preamble followed by "pear €" in UTF-16, so both the
        ' encoding and the mark must be kept.
        Assert.Equal(Text.Encoding.Unicode.GetPreamble.Concat(Text.Encoding.Unicode.GetBytes("pear €")), File.ReadAllBytes(strDoc))
    End Sub

    <Fact>
    Public Sub UndoPutsBackEveryContentAndName()
        fx.Open(MakePlace("apple_place"))
        Replace()

        ' Undo runs on this thread, so Collect captures what it sends without waiting for an end
        ' result.
        Dim lst As List(Of Result) = fx.Collect(Sub() fx.se.Undo())

        Assert.Equal("one apple", Read("apple_place\f1.txt"))
        Assert.Equal("eleven apple", Read("apple_place\f11.txt"))
        Assert.Equal("two apple", Read("apple_place\f2.txt"))
        Assert.Equal("deep apple", Read("apple_place\apple_a\apple_b\apple_x.txt"))
        Assert.False(Directory.Exists(fx.Folder & "\pear_place"))
        Assert.False(Directory.Exists(fx.Folder & "\apple_place\Placer Backup"))
        Assert.False(fx.se.HasBackups)
        ' The deep document's result gives its restored position relative to the place.
        Dim rDeep As Result = Fixture.OfType(lst, Result.ResultType.DocumentNameAndContent).Single
        Assert.Equal("apple_a\apple_b\apple_x.txt", rDeep.Position)
        Assert.Equal("7 changes were undone.", Fixture.OfType(lst, Result.ResultType.Total).Single.Message)
    End Sub

    <Fact>
    Public Sub UndoCountsTheChangesOfEachPlace()
        fx.Write("p1\a.txt", "apple")
        fx.Write("p1\b.txt", "apple")
        fx.Write("p2\c.txt", "apple")
        fx.Write("p2\d.txt", "apple")
        fx.Open(fx.Folder & "\p1")
        fx.Open(fx.Folder & "\p2")
        Replace()

        Dim lst As List(Of Result) = fx.Collect(Sub() fx.se.Undo())

        ' One Total is sent for each place, and each counts only its own two documents.
        Assert.Equal({"2 changes were undone.", "2 changes were undone."},
                     Fixture.OfType(lst, Result.ResultType.Total).Select(Function(r) r.Message).ToArray)
        ' The last document of the second place is restored as well.
        Assert.Equal("apple", Read("p2\d.txt"))
    End Sub

    <Fact>
    Public Sub ASavedSearchCanBeUndoneAfterItIsOpenedAgain()
        fx.Open(MakePlace("apple_place"))
        fx.se.IsUndoEnabled = True
        ' Content is set before saving so that the saved search holds it.
        fx.se.Content.Add("apple")
        Dim strSearch As String = fx.Folder & "\s.rf"
        ' The search is saved before Replace, yet after reopening it must still find the backups
        ' that Replace made.
        Assert.True(fx.se.Save(strSearch))
        Replace()

        ' A fresh engine keeps nothing from the earlier run, so the undo can rely only on what
        ' Open reads back.
        fx.se = fx.NewEngine()
        Assert.Equal(OpenState.OpenedAsSearch, fx.Open(strSearch))
        Assert.True(fx.se.HasBackups)
        fx.se.Undo()

        Assert.Equal("one apple", Read("apple_place\f1.txt"))
        Assert.Equal("deep apple", Read("apple_place\apple_a\apple_b\apple_x.txt"))
    End Sub

    <Fact>
    Public Sub StopEndsAChangeBeforeEveryDocumentIsChanged()
        ' The stop is seen when the walk moves on to the next folder.
        For i As Integer = 0 To 299
            ' 300 documents spread over s0, s1 and s2, 100 in each, give the walk several folders
            ' in which to notice the stop.
            fx.Write("big\s" & (i Mod 3) & "\d" & i & ".txt", "apple")
        Next
        fx.Open(fx.Folder & "\big")
        fx.se.ReplaceWithText = "pear"
        fx.se.Content.Add("apple")

        ' StopAtOnce calls StopSearching right after the run starts.
        Dim lst As List(Of Result) = fx.Run(SearchAction.Change, True)

        Dim intStopped As Integer = lst.FindIndex(Function(r) r.Type = Result.ResultType.Stopped)
        ' Stopped must come before the last result, which is Completed.
        Assert.InRange(intStopped, 0, lst.Count - 2)
        Assert.Equal(Result.ResultType.Completed, lst.Last.Type)
        ' At least one document is left unchanged, which shows the change stopped partway.
        Assert.Contains(Directory.GetFiles(fx.Folder & "\big", "*", SearchOption.AllDirectories), Function(f) File.ReadAllText(f) = "apple")
    End Sub
End Class
