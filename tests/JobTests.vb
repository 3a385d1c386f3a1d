Imports System.IO
Imports System.Text.RegularExpressions

' Each job runs through the engine as the tool's window runs it: a new engine, StartRecursion on a
' worker thread, the engine's message boxes closed by the example's watcher.
Public Class WordTests
    <Fact>
    Public Sub Word2Html_ConvertsEveryDocumentOfTheFolder()
        Dim folder As String = NewFolder()
        WriteDocx(Path.Combine(folder, "First.docx"), False, "Heading1|One", "|First text")
        WriteDocx(Path.Combine(folder, "Second.docx"), False, "Heading2|Two", "|Second text")
        ' Old.doc is written like the others, but the filter given to EngineRun is "*.docx", so it
        ' must not turn into Old.htm while both .docx files become .htm pages beside their source.
        WriteDocx(Path.Combine(folder, "Old.doc"), False, "|Not asked for")
        Dim run As EngineRun = New EngineRun(folder, "*.docx", ProjectFile(folder)).Start("Word2Html", "False", "False")
        Assert.False(File.Exists(Path.Combine(folder, "Old.htm")), "a document that the filter refuses was converted")
        ' The engine's event list is joined into the failure message, so a missing "eventOk" shows
        ' what the run reported instead.
        Assert.True(run.Has("eventOk"), String.Join(vbLf, run.Events))
        Assert.Contains("<h1>One</h1>", File.ReadAllText(Path.Combine(folder, "First.htm")))
        Assert.Contains("<h2>Two</h2>", File.ReadAllText(Path.Combine(folder, "Second.htm")))
        Assert.Contains("<p>Second text</p>", File.ReadAllText(Path.Combine(folder, "Second.htm")))
    End Sub

    <Fact>
    Public Sub Word2Chm_BuildsTheHelpThenRefusesTheLicence()
        Dim folder As String = NewFolder()
        Dim docx As String = Path.Combine(folder, "Guide.docx")
        WriteDocx(docx, True, "Heading1|Intro", "|Hello", "Heading2|Part A", "|picture", "Heading3|Deep", "Heading1|End")
        ' The document has headings at levels 1, 2, 3 and 1 again, and the asserts below expect
        ' exactly three pages, numbered in order.
        Dim run As EngineRun = New EngineRun(docx, "", ProjectFile(folder)).Start("Word2Chm", "", "False", "", "Guide", "", "2", "0", "OneClickHelp", "1033", "*.htm")
        Dim project As String = Path.Combine(folder, "Guide_Word2Help")
        Dim pages() As String = {"0001.htm", "0002.htm", "0003.htm"}
        Assert.Equal(pages, Directory.GetFiles(project, "*.htm").Select(AddressOf Path.GetFileName).OrderBy(Function(p) p))
        Dim partA As String = File.ReadAllText(Path.Combine(project, "0002.htm"))
        Assert.Contains("<title>Part A</title>", partA)
        ' The Heading3 "Deep" gets no page of its own; it must appear inside page 0002, under Part
        ' A.
        Assert.Contains("<h3>Deep</h3>", partA)
        ' The picture path is read from the first img src of page 0002 and must exist relative to
        ' the project folder.
        Dim picture As String = Regex.Match(partA, "<img src=""([^""]+)""").Groups(1).Value
        Assert.True(File.Exists(Path.Combine(project, picture)), picture)
        Assert.True(File.Exists(Path.Combine(project, "_css", "logo.png")))
        Assert.True(File.Exists(Path.Combine(project, "_css", "header.htm")))
        ' With these arguments the written stylesheet must hold no h3 rule; the next test shows
        ' that the arguments "5" and "OneClickHelp" give one that does.
        Assert.DoesNotContain("h3", File.ReadAllText(Path.Combine(project, "_css", "_style.css")))
        ' Each page must be an entry of Guide.chm, while the chm may hold more entries than the
        ' pages.
        Assert.Subset(New HashSet(Of String)(Entries(Path.Combine(project, "Guide.chm"))), New HashSet(Of String)(pages))
        ' The pages and the chm are already written when the licence is refused, so the run ends
        ' with errors although its output exists.
        Assert.True(run.Has("licenseIsNotValid"))
        Assert.True(run.Has("thread finished with errors"))
    End Sub

    <Fact>
    Public Sub Word2Chm_WritesTheChosenStylesheet()
        Dim folder As String = NewFolder()
        Dim docx As String = Path.Combine(folder, "Guide.docx")
        WriteDocx(docx, False, "Heading1|Intro", "|Hello")
        Call New EngineRun(docx, "", ProjectFile(folder)).Start("Word2Chm", "", "False", "", "", "", "1", "5", "OneClickHelp", "1033", "*.htm")
        Assert.Contains("h3", File.ReadAllText(Path.Combine(folder, "Guide_Word2Help", "_css", "_style.css")))
        ' The first run's project folder is deleted, so the second assert cannot see the
        ' stylesheet left behind by the first run.
        Directory.Delete(Path.Combine(folder, "Guide_Word2Help"), True)
        Call New EngineRun(docx, "", ProjectFile(folder)).Start("Word2Chm", "", "False", "", "", "", "1", "0", "Word", "1033", "*.htm")
        Assert.False(File.Exists(Path.Combine(folder, "Guide_Word2Help", "_css", "_style.css")))
    End Sub

    <Fact>
    Public Sub Word2Chm_StopsOnTheSizeLimitAndOnAFailedSplit()
        Dim folder As String = NewFolder()
        Dim html As String = Path.Combine(folder, "Big.htm")
        ' A single paragraph of 30000 characters under one heading; the run must stop with an
        ' "ERROR!" message box before any project folder is made.
        File.WriteAllText(html, "<html><body><h1>Big</h1><p>" & New String("x"c, 30000) & "</p></body></html>")
        Dim run As EngineRun = New EngineRun(html, "", ProjectFile(folder)).Start("Word2Chm", "", "False", "", "", "", "1", "0", "Word", "1033", "*.htm")
        Assert.Contains("ERROR!", EngineRun.MessageBoxes)
        Assert.False(Directory.Exists(Path.Combine(folder, "Big_Word2Help")))

        ' Regex.lst beside the test binaries is edited in place; its text is kept and written back
        ' in Finally, so later runs do not inherit the broken rule even when this run throws.
        Dim rules As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Regex.lst")
        Dim shipped As String = File.ReadAllText(rules)
        ' "(broken" leaves a group unclosed, so it cannot compile as a .NET regular expression.
        File.AppendAllText(rules, "(broken" & vbTab & vbLf)
        Try
            File.WriteAllText(html, "<html><body><h1>Small</h1></body></html>")
            run = New EngineRun(html, "", ProjectFile(folder)).Start("Word2Chm", "", "False", "", "", "", "1", "0", "Word", "1033", "*.htm")
        Finally
            File.WriteAllText(rules, shipped)
        End Try
        Assert.True(run.Has("eventError: A rule of"))
        Assert.True(run.Has("thread finished with errors"))
        ' The failing rule stops the run after page 0001 has been written but before any chm is
        ' built.
        Assert.True(File.Exists(Path.Combine(folder, "Big_Word2Help", "0001.htm")))
        Assert.False(File.Exists(Path.Combine(folder, "Big_Word2Help", "Big.chm")))
    End Sub

    <Fact>
    Public Sub Stop_KillsTheStageProgramAndEndsTheRun()
        Dim folder As String = NewFolder()
        Dim docx As String = Path.Combine(folder, "Guide.docx")
        File.WriteAllText(docx, "not read")
        Dim slow As String = Script(Path.Combine(folder, "slow.sh"), "exec sleep 120")
        ' The project runs slow.sh before the Word2Html stage; with exec, sleep replaces the
        ' shell, so the process to end is sleep itself.
        Dim run As New EngineRun(docx, "", ProjectFile(folder, Sub(p) p.ProgramBeforeWord2Html = slow))
        Dim stopped As Boolean
        ' The stopper polls the events every 50 ms until the external program is logged, then
        ' calls StopRecursion from its own thread while run.Start blocks this one.
        Dim stopper As New Threading.Thread(
            Sub()
                While Not run.Has("Start of external programm")
                    Threading.Thread.Sleep(50)
                End While
                Threading.Thread.Sleep(500) ' the program has started by now
                stopped = run.Engine.StopRecursion()
            End Sub)
        stopper.Start()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        run.Start("Word2Chm", "", "False", "", "", "", "1", "0", "Word", "1033", "*.htm")
        stopper.Join()
        Assert.True(stopped)
        ' sleep 120 would hold the run for two minutes, so finishing within 60 seconds shows the
        ' program was ended rather than awaited.
        Assert.True(watch.Elapsed.TotalSeconds < 60, "the stage program was not killed")
        Assert.True(run.Has("thread finished with errors"))
        Assert.False(Directory.Exists(Path.Combine(folder, "Guide_Word2Help")))
    End Sub
End Class
