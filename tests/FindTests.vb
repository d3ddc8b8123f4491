''' <summary>
''' Tests of the Find action. Each test writes documents into the fixture's temporary folder, opens
''' a folder or a single document as a place, sets options on fx.se, then runs a search through
''' Fixture.Run and checks the Result list it returns. Results are picked out by type with
''' Fixture.OfType. A run normally ends with Completed, but when nothing can be searched it sends
''' only a single NoPlaces, NoContent or NoCriteria result. Each test gets its own fx, whose folder
''' is deleted in Dispose.
''' </summary>
Public Class FindTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own folder and engine, and
    ''' Dispose removes them afterwards.
    ''' </summary>
    Private fx As New Fixture

    Public Sub Dispose() Implements IDisposable.Dispose
        fx.Dispose()
    End Sub

    Private Function Positions(ByVal Results As List(Of Result), ByVal Type As Result.ResultType) As String()
        ' Separators become backslashes and the positions are sorted, so the checks depend neither
        ' on the platform nor on the order the folder is walked. For example,
        ' "apple_dir/inner.txt" becomes "apple_dir\inner.txt".
        Return Fixture.OfType(Results, Type).Select(Function(r) r.Position.Replace("/", "\")).OrderBy(Function(s) s).ToArray
    End Function

    <Fact>
    Public Sub FindsContentDocumentNamesAndFolderNamesInAFolderPlace()
        fx.Write("p\apple.txt", "no fruit")
        fx.Write("p\notes.txt", "an apple a day")
        fx.Write("p\apple_pie.txt", "apple")
        fx.Write("p\apple_dir\inner.txt", "apple inside")
        fx.Write("p\prog.exe", "apple")
        Assert.Equal(OpenState.OpenedAsPlace, fx.Open(fx.Folder & "\p"))

        Dim lst As List(Of Result) = fx.Run("apple", SearchAction.Find)

        ' inner.txt matches only by content because its own name has no "apple"; its folder is
        ' reported separately as a FolderName result.
        Assert.Equal({"apple_dir\inner.txt", "notes.txt"}, Positions(lst, Result.ResultType.Content))
        Assert.Equal({"apple.txt"}, Positions(lst, Result.ResultType.DocumentName))
        Assert.Equal({"apple_pie.txt"}, Positions(lst, Result.ResultType.DocumentNameAndContent))
        Assert.Equal({"apple_dir"}, Positions(lst, Result.ResultType.FolderName))
        Assert.DoesNotContain(lst, Function(r) r.Position.EndsWith("prog.exe"))
        Dim rPie As Result = lst.Single(Function(r) r.Position = "apple_pie.txt")
        Assert.Equal("1 matches in document name. 1 matches inside.", rPie.Message)
        Dim rTotal As Result = Fixture.OfType(lst, Result.ResultType.Total).Single
        ' Five results: two content matches, one name, one name-and-content and one folder, with
        ' nothing for prog.exe. The place's ResultCount must agree.
        Assert.Equal(5, rTotal.Found)
        Assert.Equal(5, fx.se.Places(0).ResultCount)
        Assert.Equal(Result.ResultType.Completed, lst.Last.Type)
    End Sub

    <Fact>
    Public Sub FindsInASingleDocumentOpenedAsAPlace()
        Dim strDoc As String = fx.Write("one.txt", "apple and apple")
        Assert.Equal(OpenState.OpenedAsPlace, fx.Open(strDoc))

        Dim lst As List(Of Result) = fx.Run("apple", SearchAction.Find)

        Dim rContent As Result = Fixture.OfType(lst, Result.ResultType.Content).Single
        ' A document opened as its own place reports an empty position. Its message counts both
        ' occurrences, while Total counts one result.
        Assert.Equal("", rContent.Position)
        Assert.Equal("2 matches inside.", rContent.Message)
        Assert.Equal(1, Fixture.OfType(lst, Result.ResultType.Total).Single.Found)
    End Sub

    <Fact>
    Public Sub TechniqueMatchCaseAndTypesDecideWhatMatches()
        fx.Write("p\a.txt", "axb")
        fx.Write("p\b.log", "Apple")
        fx.Open(fx.Folder & "\p")
        ' Name searches are off, so only content decides what is found.
        fx.se.SearchInDocumentName = False
        fx.se.SearchInFolderName = False

        ' Normal takes special characters literally; a regular expression does not.
        Assert.Empty(Fixture.OfType(fx.Run("a.b", SearchAction.Find), Result.ResultType.Content))
        ' As a regular expression, "." matches the "x" in "axb".
        fx.se.Technique = SearchTechnique.RegularExpression
        Assert.Single(Fixture.OfType(fx.Run("a.b", SearchAction.Find), Result.ResultType.Content))
        fx.se.Technique = SearchTechnique.Normal

        ' With MatchCase off, "apple" finds "Apple" in b.log.
        Assert.Single(Fixture.OfType(fx.Run("apple", SearchAction.Find), Result.ResultType.Content))
        fx.se.MatchCase = True
        Assert.Empty(Fixture.OfType(fx.Run("apple", SearchAction.Find), Result.ResultType.Content))
        fx.se.MatchCase = False

        ' Only a.txt is left, and its text "axb" has no "apple".
        fx.se.DocumentTypes = "*.txt"
        Assert.Empty(Fixture.OfType(fx.Run("apple", SearchAction.Find), Result.ResultType.Content))
    End Sub

    <Fact>
    Public Sub MissingContentPlacesOrCriteriaEachSendTheirOwnResult()
        ' No place has been opened yet, so the run sends only NoPlaces.
        Dim r As Result = fx.Run("apple", SearchAction.Find).Single
        Assert.Equal(Result.ResultType.NoPlaces, r.Type)
        Assert.Equal("No places were chosen.", r.Message)

        fx.Open(fx.Write("one.txt", "apple"))
        fx.se.Content.Clear()
        ' This overload keeps Content as it is, which is empty here.
        r = fx.Run(SearchAction.Find).Single
        Assert.Equal(Result.ResultType.NoContent, r.Type)
        Assert.Equal("No content was chosen.", r.Message)

        ' All three criteria are off while Content and a place are both set, so only NoCriteria is
        ' left to report.
        fx.se.SearchInDocument = False
        fx.se.SearchInDocumentName = False
        fx.se.SearchInFolderName = False
        r = fx.Run("apple", SearchAction.Find).Single
        Assert.Equal(Result.ResultType.NoCriteria, r.Type)
        Assert.Equal("No criteria were chosen.", r.Message)
    End Sub

    <Fact>
    Public Sub APlaceThatHasGoneIsNotFound()
        Dim strDoc As String = fx.Write("gone.txt", "apple")
        fx.Open(strDoc)
        ' The place is deleted after it was opened, so the run meets an address that is gone.
        File.Delete(strDoc)

        Dim lst As List(Of Result) = fx.Run("apple", SearchAction.Find)

        Assert.Equal(Result.ResultType.PlaceNotFound, lst(0).Type)
        ' OriginalPath carries the address exactly as it was opened.
        Assert.Equal(strDoc, lst(0).OriginalPath)
        Assert.Equal(Result.ResultType.Completed, lst.Last.Type)
        Assert.Equal("Address does not exist.", lst.Last.Message)
    End Sub

    <Fact>
    Public Sub ADocumentOverTheSizeLimitIsNotRead()
        fx.Write("p\small.txt", "apple")
        fx.Write("p\large.txt", "apple" & New String("x"c, 100))
        fx.Open(fx.Folder & "\p")
        ' small.txt is 5 bytes and large.txt is 105. The limit is about 50 bytes, which falls
        ' between them whichever megabyte size is used.
        fx.se.SizeLimitMB = 0.00005

        Dim lst As List(Of Result) = fx.Run("apple", SearchAction.Find)

        Assert.Equal({"small.txt"}, Fixture.OfType(lst, Result.ResultType.Content).Select(Function(r) r.Position).ToArray)
    End Sub
End Class
