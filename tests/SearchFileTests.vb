''' <summary>
''' Tests of saved search files, the Recent list, result pages, merged result logs, and the
''' container's rename, move and delete commands. A saved search is read back by a new engine from
''' NewEngine, so every setting checked comes from the file. Some tests edit the files the engine
''' wrote before using them again: the search XML, and the result logs under the saved folder.
''' </summary>
Public Class SearchFileTests
    Implements IDisposable

    Private fx As New Fixture

    Public Sub Dispose() Implements IDisposable.Dispose
        fx.Dispose()
    End Sub

    <Fact>
    Public Sub ASavedSearchOpensWithItsSettingsAndPlaces()
        ' "&", "<" and ">" in the place, content and replacement test that characters special in
        ' XML survive a save and an open.
        Dim strPlace As String = fx.Folder & "\p & <q>"
        fx.Write("p & <q>\a.txt", "apple")
        fx.Open(strPlace)
        fx.se.Content.Add("a & <b>")
        fx.se.ReplaceWithText = "c & d"
        fx.se.MatchCase = True
        fx.se.Technique = SearchTechnique.RegularExpression
        fx.se.DocumentTypes = "*.txt *.log"
        fx.se.IsUndoEnabled = True
        fx.se.SearchInFolderName = False
        fx.se.SearchInDocumentName = False
        fx.se.SearchInDocument = True
        fx.se.SizeLimitMB = 3.5
        Dim strSearch As String = fx.Folder & "\My search.rf"
        Assert.True(fx.se.Save(strSearch))

        ' A new engine ensures the settings below can only come from the file.
        Dim se As PlacerEngine = fx.NewEngine()
        Assert.Equal(OpenState.OpenedAsSearch, se.Open(strSearch, se.GetContainerType("Windows")))

        Assert.Equal("a & <b>", se.Content(0))
        Assert.Equal("c & d", se.ReplaceWithText)
        Assert.True(se.MatchCase)
        Assert.Equal(SearchTechnique.RegularExpression, se.Technique)
        Assert.Equal("*.txt *.log", se.DocumentTypes)
        Assert.True(se.IsUndoEnabled)
        Assert.False(se.SearchInFolderName)
        Assert.False(se.SearchInDocumentName)
        Assert.True(se.SearchInDocument)
        Assert.Equal(3.5, se.SizeLimitMB)
        Assert.Equal(strPlace, se.Places.Items.Single.Address)
        ' The title is taken from the file name without its extension.
        Assert.Equal("My search", se.Title)
        ' Opening a search puts its file first in Recent.
        Assert.Equal(strSearch, se.Recent(0).Address)
    End Sub

    <Fact>
    Public Sub ASearchIdThatIsNotAFolderNameLeavesOtherFoldersAlone()
        fx.Open(fx.Write("keep\sub\a.txt", "apple"))
        fx.Run("apple", SearchAction.Find)
        Dim strSearch As String = fx.Folder & "\s.rf"
        fx.se.Save(strSearch)
        Dim x As New Xml.XmlDocument
        x.Load(strSearch)
        ' The id is replaced with a relative path that climbs out of the saved folder. Opening the
        ' search must still leave keep\sub in place.
        x.DocumentElement.SetAttribute("id", "..\..\keep")
        x.Save(strSearch)

        Assert.Equal(OpenState.OpenedAsSearch, fx.Open(strSearch))

        Assert.True(Directory.Exists(fx.Folder & "\keep\sub"))
    End Sub

    <Fact>
    Public Sub RecentKeepsEachAddressOnceNewestFirst()
        Dim r As Recent = fx.se.Recent
        Dim strGone As String = fx.Folder & "\gone.rf"
        ' Load takes addresses separated by "|".
        r.Load("a|" & strGone)
        r.Add("b")
        ' Adding an address that is already listed moves it to the front without making a
        ' duplicate, which gives a|b|gone.
        r.Add("a")
        Assert.Equal("a|b|" & strGone, r.toString)

        ' Opening an entry whose file is gone returns NotFound and drops it from the list.
        Assert.Equal(OpenState.NotFound, r(2).Open())
        Assert.Equal("a|b", r.toString)
        Assert.Equal(2, r.Count)
    End Sub

    <Fact>
    Public Sub ResultPagesHoldTheirIdsInOrder()
        For i As Integer = 0 To 6
            fx.Write("p\d" & i & ".txt", "apple")
        Next
        fx.Open(fx.Folder & "\p")
        ' Seven documents at three per page fill pages of 3, 3 and 1.
        fx.se.ResultsPerPage = 3
        fx.Run("apple", SearchAction.Find)
        Dim strPlace As String = fx.se.Places(0).Address

        ' Ids are numbered from 0 in the order the results were found.
        Assert.Equal({0L, 1L, 2L}, fx.se.GetResultPage(0, strPlace).Select(Function(r) r.Id).ToArray)
        Assert.Equal({3L, 4L, 5L}, fx.se.GetResultPage(1, strPlace).Select(Function(r) r.Id).ToArray)
        Assert.Equal({6L}, fx.se.GetResultPage(2, strPlace).Select(Function(r) r.Id).ToArray)
    End Sub

    <Fact>
    Public Sub MergedResultsHoldOneLocationPerPlace()
        fx.Write("p1\a.txt", "apple")
        fx.Write("p2\b.txt", "apple")
        fx.Open(fx.Folder & "\p1")
        fx.Open(fx.Folder & "\p2")
        fx.Run("apple", SearchAction.Find)
        ' Each log is padded so that one byte is left after its last whole 200-byte block.
        For Each strLog As String In Directory.GetFiles(fx.Folder & "\saved", "Path*.xml", SearchOption.AllDirectories)
            Dim strText As String = File.ReadAllText(strLog)
            ' Let L be the length from the first "<Location>" to the end. The pad is (201 - L Mod
            ' 200) Mod 200, which makes the new length one more than a multiple of 200. For
            ' example, L = 450 gives 50, so the pad is 151 and the new length is 601.
            Dim intPad As Integer = (201 - (strText.Length - strText.IndexOf("<Location>")) Mod 200) Mod 200
            File.WriteAllText(strLog, strText.Replace("</Search>", New String(" "c, intPad) & "</Search>"))
        Next

        ' Both calls are checked: the one given an empty path and the one given a target file.
        For Each strMerged As String In {fx.se.MergeResults(""), fx.se.MergeResults(fx.Folder & "\all.xml")}
            Dim x As New Xml.XmlDocument
            x.Load(strMerged)
            ' One Location is expected for each of the two places.
            Assert.Equal(2, x.SelectNodes("/Search/Location").Count)
        Next
        Assert.True(File.Exists(fx.Folder & "\all.xml"))
    End Sub

    <Fact>
    Public Sub ListCommandsRenameAndDeleteThroughTheContainer()
        Dim c As Container = fx.se.GetContainerType("Windows")
        Dim strDoc As String = fx.Write("p\a.txt", "apple")
        fx.Write("p\sub\inner\b.txt", "apple")
        fx.Write("p\b.txt", "pear")

        ' A move the container refuses is reported, and the document stays.
        Assert.False(c.RenameItem(strDoc, fx.Folder & "\p\b.txt", False))
        ' The target's folder "none" does not exist, so the move is refused.
        Assert.False(c.MoveDocument(strDoc, fx.Folder & "\p\none\a.txt"))
        Assert.Equal("apple", File.ReadAllText(strDoc))

        Assert.True(c.RenameItem(strDoc, fx.Folder & "\p\renamed.txt", False))
        Assert.True(File.Exists(fx.Folder & "\p\renamed.txt"))
        ' The last argument is True when the item being renamed is a folder.
        Assert.True(c.RenameItem(fx.Folder & "\p\sub", fx.Folder & "\p\moved", True))
        Assert.True(Directory.Exists(fx.Folder & "\p\moved\inner"))

        Assert.True(c.DeleteDocument(fx.Folder & "\p\renamed.txt"))
        Assert.False(File.Exists(fx.Folder & "\p\renamed.txt"))
        ' CleanUp 1 also removes the parent, which is left without subfolders.
        Assert.True(c.DeleteFolder(fx.Folder & "\p\moved\inner", 1))
        Assert.False(Directory.Exists(fx.Folder & "\p\moved"))
        ' p survives because it still holds b.txt.
        Assert.True(Directory.Exists(fx.Folder & "\p"))
    End Sub
End Class
