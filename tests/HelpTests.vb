Imports System.IO

Public Class HelpTests
    <Fact>
    Public Sub NextPrev_LinksThePagesOnceAndTheStylesheet()
        Dim folder As String = NewFolder()
        ' Three pages give the Back/Next chain a first, a middle and a last page; the asserts
        ' expect the order a, b, c, with a as Home.
        WritePages(folder, "a", "b", "c")
        Dim css As String = Path.Combine(folder, "css")
        Directory.CreateDirectory(css)
        File.WriteAllText(Path.Combine(css, "_style.css"), "p {}")
        ' The filter "*.htm" is not empty, so EngineRun passes True as the engine's third
        ' argument, and recursion stays False.
        Dim run As New EngineRun(folder, "*.htm", ProjectFile(folder))
        ' Running the engine a second time over pages it already changed lets the Single asserts
        ' check that the second pass adds no second navigation bar or stylesheet link.
        For i As Integer = 1 To 2
            run.Start("NextPrev", "", "", css) ' the same engine runs twice
        Next
        Dim a As String = File.ReadAllText(Path.Combine(folder, "a.htm"))
        Dim b As String = File.ReadAllText(Path.Combine(folder, "b.htm"))
        Dim c As String = File.ReadAllText(Path.Combine(folder, "c.htm"))
        ' In the expected bars, the first page has plain "Back" and the last plain "Next", and
        ' Home points at a.htm on every page.
        Assert.Contains("Back | <a href=""a.htm"">Home</a> | <a href=""b.htm"">Next</a>", a)
        Assert.Contains("<a href=""a.htm"">Back</a> | <a href=""a.htm"">Home</a> | <a href=""c.htm"">Next</a>", b)
        Assert.Contains("<a href=""b.htm"">Back</a> | <a href=""a.htm"">Home</a> | Next", c)
        ' The stylesheet link is expected relative to the page, since the css folder sits beside
        ' c.htm.
        Assert.Contains("href=""css/_style.css""", c)
        ' Regex.Matches gives a MatchCollection; Cast(Of Object) turns it into the IEnumerable
        ' that Assert.Single counts.
        Assert.Single(Text.RegularExpressions.Regex.Matches(b, "class=""navigation""").Cast(Of Object)())
        Assert.Single(Text.RegularExpressions.Regex.Matches(b, "rel=""stylesheet""").Cast(Of Object)())
    End Sub

    <Fact>
    Public Sub Dir2Chm_CompilesThePagesAndRunsTheProjectPrograms()
        Dim folder As String = NewFolder()
        Dim help As String = Path.Combine(folder, "Help")
        ' b is written before a, so the check that "Page a" comes before "Page b" in the contents
        ' cannot pass just by creation order.
        WritePages(help, "b", "a")
        WritePages(Path.Combine(help, "part"), "c")
        Dim ran As String = Path.Combine(folder, "ran.txt")
        ' Script makes after.sh executable; the file it touches is the only proof that the stage
        ' program ran.
        Dim after As String = Script(Path.Combine(folder, "after.sh"), "touch """ & ran & """")
        ' The final True turns recursion on, which is how the subfolder "part" gets its own
        ' part.chm; the filter is empty, so the page pattern goes in as the tenth option and Start
        ' pads the eleventh with "".
        Dim run As EngineRun = New EngineRun(help, "", ProjectFile(folder, Sub(p) p.ProgramAfterBackHome = after), True) _
            .Start("Dir2Chm", "", "False", "", "My help", "", "", "0", "", "1033", "*.htm")
        Assert.Contains("Default topic=a.htm", File.ReadAllText(Path.Combine(help, "Help.hhp")))
        Dim contents As String = File.ReadAllText(Path.Combine(help, "Help.hhc"))
        Assert.True(contents.IndexOf("Page a") < contents.IndexOf("Page b"), contents)
        Assert.Contains("""Local"" value=""b.htm""", File.ReadAllText(Path.Combine(help, "Help.hhk")))
        ' The three names must all be among the compiled file's entries; other entries are
        ' allowed.
        Assert.Subset(New HashSet(Of String)(Entries(Path.Combine(help, "Help.chm"))), New HashSet(Of String)({"a.htm", "b.htm", "Help.hhc"}))
        Assert.True(File.Exists(ran), "ProgramAfterBackHome did not run")
        Assert.True(File.Exists(Path.Combine(help, "part", "part.chm")))
        Assert.False(Directory.Exists(Path.Combine(help, "_css", "_css")), "the walk went into the folder that the job made")
        ' The events are joined into the failure message, so a missing eventOk shows what was
        ' reported instead.
        Assert.True(run.Has("eventOk"), String.Join(vbLf, run.Events))
    End Sub

    <Fact>
    Public Sub Dir2Chm_RenamesAnUnsafeFolderAndBuildsEachKindOfHelp()
        Dim folder As String = NewFolder()
        WritePages(Path.Combine(folder, "My help"), "a")
        ' Unlike the other Dir2Chm runs here, option 7 is "2", and TypeCompiledHelp is HTML; with
        ' these, the asserts expect index.html, a .chm and a .hxs, all named after the renamed
        ' folder.
        Call New EngineRun(Path.Combine(folder, "My help"), "", ProjectFile(folder, Sub(p) p.TypeCompiledHelp = "HTML")) _
            .Start("Dir2Chm", "", "False", "", "", "", "", "2", "", "1033", "*.htm")
        ' The space in "My help" is expected to become an underscore, and the old folder to be
        ' gone.
        Dim help As String = Path.Combine(folder, "My_help")
        Assert.False(Directory.Exists(Path.Combine(folder, "My help")))
        Assert.Contains("<a href=""a.htm"">Page a</a>", File.ReadAllText(Path.Combine(help, "index.html")))
        Assert.Contains("a.htm", Entries(Path.Combine(help, "My_help.chm")))
        Assert.Contains("a.htm", Entries(Path.Combine(help, "My_help.hxs")))

        ' Run on the calling thread, the job's failure (the folder is gone) is reported too.
        Dim errors As Integer = BorlasRetail.Common.Logger.FixIt.countError
        ' Engine is used directly here, not through Start, so no handler collects events and only
        ' the error counter is checked.
        Call New EngineRun(Path.Combine(folder, "My help"), "", ProjectFile(folder)).Engine _
            .StartRecursionNoThread("Dir2Chm", "", "False", "", "", "", "", "2", "", "1033", "*.htm", "", False)
        Assert.Equal(errors + 1, BorlasRetail.Common.Logger.FixIt.countError)
    End Sub

    <Fact>
    Public Sub CreateChmCollection_MergesEveryHelpOfTheFolder()
        Dim folder As String = NewFolder()
        ' Empty .chm files are enough, because the asserts look only at their names in the
        ' generated project, contents and page.
        File.WriteAllText(Path.Combine(folder, "One.chm"), "")
        File.WriteAllText(Path.Combine(folder, "Two.chm"), "")
        Call New EngineRun(folder, "", ProjectFile(folder)).Start("CreateChmCollection", folder, "False", "", "All help", "", "", "", "", "1033")
        Dim hhp As String = File.ReadAllText(Path.Combine(folder, "CollectionMaster.hhp"))
        ' With vbCrLf between them, One.chm and Two.chm must come in that order, each on its own
        ' line, right after the section header.
        Assert.Contains("[MERGE FILES]" & vbCrLf & "One.chm" & vbCrLf & "Two.chm", hhp)
        Assert.Contains("Two.chm::/Two.hhc", File.ReadAllText(Path.Combine(folder, "CollectionMaster.hhc")))
        Dim master As String = Path.Combine(folder, "CollectionMaster.chm")
        Assert.Contains("CollectionMaster.htm", Entries(master))
        Assert.Contains("<li>Two.chm</li>", File.ReadAllText(Path.Combine(folder, "CollectionMaster.htm")))
    End Sub
End Class

Public Class DecompileTests
    <Fact>
    Public Sub ChmDecompile_UnpacksAndConvertsToHelp2()
        Dim folder As String = NewFolder()
        ' BuildChm runs Dir2Chm over pages a, b and c and returns folder\Help\Help.chm.
        Dim chm As String = BuildChm(folder, "Help")
        Dim project As String = ProjectFile(folder)
        Dim out As String = Path.Combine(folder, "out")
        ' The engine path here is the .chm file itself, not a folder; out is option 1 and "True"
        ' is option 11, and with it the asserts also expect Help.hxt.
        Call New EngineRun(chm, "", project).Start("ChmDecompile", out, "", "", "", "", "", "", "", "", "", "True")
        Assert.True(File.Exists(Path.Combine(out, "b.htm")))
        Assert.True(File.Exists(Path.Combine(out, "Help.hhc")))
        Assert.Contains("Url=""c.htm""", File.ReadAllText(Path.Combine(out, "Help.hxt")))
        Dim unpacked As String = Path.Combine(folder, "unpacked")
        Call New EngineRun(Path.Combine(out, "Help.hxs"), "", project).Start("ChmDecompile", unpacked)
        Assert.True(File.Exists(Path.Combine(unpacked, "c.htm")))
    End Sub

    <Fact>
    Public Sub Chm2Word_MergesThePagesInContentsOrder()
        Dim folder As String = NewFolder()
        Dim chm As String = BuildChm(folder, "Help")
        ' The folder holding this stylesheet is passed as option 3, and its text is expected
        ' verbatim in the merged page.
        File.WriteAllText(Path.Combine(folder, "_style.css"), "h1 { color: red }")
        Dim ran As String = Path.Combine(folder, "ran.txt")
        Dim after As String = Script(Path.Combine(folder, "after.sh"), "touch """ & ran & """")
        Call New EngineRun(chm, "", ProjectFile(folder, Sub(p) p.ProgramAfterDeCompile = after)).Start("Chm2Word", Path.Combine(folder, "out"), "", folder)
        Dim merged As String = File.ReadAllText(Path.Combine(folder, "out", "Help.htm"))
        Assert.Contains("h1 { color: red }", merged)
        ' Texts a, b and c must appear in that order, the contents order that BuildChm's Dir2Chm
        ' run produced.
        Assert.True(merged.IndexOf("Text a") < merged.IndexOf("Text b") AndAlso merged.IndexOf("Text b") < merged.IndexOf("Text c"), merged)
        Assert.True(File.Exists(ran), "ProgramAfterDeCompile did not run")
    End Sub

    <Fact>
    Public Sub Chm2Word_ReportsAHelpWithoutPages()
        Dim folder As String = NewFolder()
        Dim chm As String = Path.Combine(folder, "Empty.chm")
        ' The stub compilers pack a compiled help as a zip, so a zip holding only an empty
        ' Empty.hhc is a help with no pages.
        Using zip As Compression.ZipArchive = Compression.ZipFile.Open(chm, Compression.ZipArchiveMode.Create)
            zip.CreateEntry("Empty.hhc")
        End Using
        Dim run As EngineRun = New EngineRun(chm, "", ProjectFile(folder))
        run.Start("Chm2Word", Path.Combine(folder, "out"))
        Assert.True(run.Has("eventError: Errors in Chm2Html"))
        ' Both the event and DirRecError must carry the error, and DirRecError must match this
        ' text word for word.
        Assert.Equal("Errors in Chm2Html: html file was not builded!", run.Engine.DirRecError)
    End Sub
End Class
