Imports System.IO.Packaging

Public Class WordTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own Fixture and releases it in Dispose, so the files one test
    ''' writes do not leak into another test.
    ''' </summary>
    Private fx As New Fixture
    ''' <summary>
    ''' WriteDocx and ReadDocx share this part URI, so the reader opens the same part the writer
    ''' created.
    ''' </summary>
    Private Shared uriDocument As New Uri("/word/document.xml", UriKind.Relative)

    Public Sub Dispose() Implements IDisposable.Dispose
        fx.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a minimal docx that holds one main document part wrapping Body in w:document and
    ''' w:body, then returns the file's path.
    ''' </summary>
    Private Function WriteDocx(ByVal RelativePath As String, ByVal Body As String) As String
        ' The empty write only supplies the full path, because Package.Open with FileMode.Create
        ' overwrites the file afterwards.
        Dim strPath As String = fx.Write(RelativePath, "")
        Using pkg As Package = Package.Open(strPath, FileMode.Create)
            Dim part As PackagePart = pkg.CreatePart(uriDocument, "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml")
            Using sw As New StreamWriter(part.GetStream(FileMode.Create, FileAccess.Write))
                sw.Write("<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" & Body & "</w:body></w:document>")
            End Using
            ' This package-level relationship marks the part as the main document; without it, a
            ' reader that starts from the root relationships finds no body.
            pkg.CreateRelationship(uriDocument, TargetMode.Internal, "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument")
        End Using
        Return strPath
    End Function

    Private Function ReadDocx(ByVal Path As String) As String
        Using pkg As Package = Package.Open(Path, FileMode.Open, FileAccess.Read)
            Using sr As New StreamReader(pkg.GetPart(uriDocument).GetStream(FileMode.Open, FileAccess.Read))
                Return sr.ReadToEnd
            End Using
        End Using
    End Function

    <Fact>
    Public Sub FindsAndReplacesInsideADocxAndUndoesIt()
        ' This italic paragraph has no match, and it is asserted verbatim later to show that
        ' untouched runs keep their markup.
        Dim strUntouched As String = "<w:p><w:r><w:rPr><w:i/></w:rPr><w:t>nothing here</w:t></w:r></w:p>"
        ' "apple" is split across two runs ("An ap" and the bold "ple"), so the match exists only
        ' across a run boundary. The &amp; and ö check that entities and non-ASCII text survive
        ' the rewrite.
        Dim strDoc As String = WriteDocx("p\letter.docx",
            "<w:p><w:r><w:t>An ap</w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>ple &amp; möre</w:t></w:r></w:p>" & strUntouched)
        ' This byte snapshot is taken before the change so that the undo can be checked byte for
        ' byte.
        Dim bytOriginal As Byte() = File.ReadAllBytes(strDoc)
        fx.Open(fx.Folder & "\p")
        fx.se.IsUndoEnabled = True
        fx.se.ReplaceWithText = "pêar"

        Dim lst As List(Of Result) = fx.Run("apple", SearchAction.Change)

        Assert.Equal("1 matches inside.", Fixture.OfType(lst, Result.ResultType.Content).Single.Message)
        Dim strXml As String = ReadDocx(strDoc)
        ' The replacement must appear as one contiguous string, so the text on both sides of the
        ' former run boundary ends up in a single w:t element.
        Assert.Contains("An pêar &amp; möre", strXml)
        Assert.Contains(strUntouched, strXml)
        fx.WaitForNextSecond()
        fx.se.Undo()
        Assert.Equal(bytOriginal, File.ReadAllBytes(strDoc))
    End Sub

    <Fact>
    Public Sub AnOldFormatDocumentIsConvertedChangedAndWrittenBack()
        ' The file holds plain text in two lines ended by LF, under an old-format extension.
        Dim strDoc As String = fx.Write("p\old.doc", "one apple" & vbLf & "two" & vbLf)
        fx.Open(fx.Folder & "\p")
        fx.se.ReplaceWithText = "pear"

        ' With upgrade off, Find still reports one content match, but Change leaves the file as it
        ' was.
        fx.se.FormatUpgrade = False
        Assert.Single(Fixture.OfType(fx.Run("apple", SearchAction.Find), Result.ResultType.Content))
        fx.Run("apple", SearchAction.Change)
        ' ReadAllLines drops the final LF, so exactly two lines are expected.
        Assert.Equal({"one apple", "two"}, File.ReadAllLines(strDoc))
        ' The refused change leaves its working copy, named in the log of the temporary folder.
        Dim strTemp As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Placer Temp"
        Dim x As New Xml.XmlDocument
        x.Load(strTemp & "\log.xml")
        ' This selects the single Log entry whose Path is this document; its Id names the leftover
        ' working copy, Id.brf.
        Dim strId As String = x.SelectNodes("Temp/Logs/Log").Cast(Of Xml.XmlNode).Single(Function(n) n("Path").InnerText = strDoc)("Id").InnerText
        Assert.True(File.Exists(strTemp & "\" & strId & ".brf"))

        ' With upgrade allowed, the change is written back, the working copy is deleted and the
        ' log entry is removed.
        fx.se.FormatUpgrade = True
        fx.Run("apple", SearchAction.Change)
        Assert.Equal({"one pear", "two"}, File.ReadAllLines(strDoc))
        Assert.False(File.Exists(strTemp & "\" & strId & ".brf"))
        x.Load(strTemp & "\log.xml")
        Assert.DoesNotContain(x.SelectNodes("Temp/Logs/Log/Path").Cast(Of Xml.XmlNode), Function(n) n.InnerText = strDoc)
    End Sub
End Class
