Imports System.IO
Imports System.IO.Compression
Imports DirectoryRecursionEngine.OneClickHelp.Configuration

''' <summary>Runs one program of the engine as the tool's window does and keeps what it reports.</summary>
Friend Class EngineRun
    ''' <summary>
    ''' Shared by all EngineRun instances, so captions from every run in the process collect here;
    ''' adds take a lock on the list.
    ''' </summary>
    Public Shared ReadOnly MessageBoxes As New List(Of String)
    ''' <summary>
    ''' Each run's own list of "type: message" strings, read by Has or joined into failure messages.
    ''' </summary>
    Public ReadOnly Events As New List(Of String)
    Public ReadOnly Engine As DirectoryEngine

    Shared Sub New()
        ' The shared constructor runs once, before the first EngineRun is used; the callback adds
        ' each caption it is given to MessageBoxes.
        Example.CloseMessageBoxes(Sub(caption As String)
                                      SyncLock MessageBoxes
                                          MessageBoxes.Add(caption)
                                      End SyncLock
                                  End Sub)
    End Sub

    Public Sub New(ByVal path As String, ByVal filter As String, ByVal projectFile As String, Optional ByVal recursion As Boolean = False)
        ' filter <> "" makes the third argument True only for a non-empty filter; recursion is
        ' False unless the caller asks for it.
        Engine = New DirectoryEngine(path, filter, filter <> "", recursion, projectFile)
        Engine.Strings = New StringsEn
    End Sub

    ''' <summary>Runs program with options 1 to 11 ("" for those not given), threaded as the window runs it.</summary>
    Public Function Start(ByVal program As String, ByVal ParamArray options() As String) As EngineRun
        ' all(10) has eleven slots, indexes 0 to 10: missing options become "" and any past the
        ' eleventh are dropped, so Start("X", "a") gives {"a", "", …, ""}.
        Dim all(10) As String
        For i As Integer = 0 To 10
            all(i) = If(i < options.Length, options(i), "")
        Next
        ' RecursionProcessed1 is a shared event, so the handler is attached only for this call and
        ' removed in Finally even if StartRecursion throws; otherwise later runs would also log
        ' into this run's Events.
        AddHandler DirectoryEngine.RecursionProcessed1, AddressOf Collect
        Try
            Engine.StartRecursion(program, all(0), all(1), all(2), all(3), all(4), all(5), all(6), all(7), all(8), all(9), all(10))
        Finally
            RemoveHandler DirectoryEngine.RecursionProcessed1, AddressOf Collect
        End Try
        ' Returning Me lets a test chain Start onto New EngineRun(...) and keep the run.
        Return Me
    End Function

    ''' <summary>
    ''' countFiles and countFolders are dropped; the entry is the enum name and the message, as in
    ''' "eventError: Errors in Chm2Html…".
    ''' </summary>
    Private Sub Collect(ByVal message As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As DirectoryEngine.EventType)
        ' Collect and Has both lock Events, so an add from the event never overlaps a read in Has.
        SyncLock Events
            Events.Add(type.ToString() & ": " & message)
        End SyncLock
    End Sub

    Public Function Has(ByVal text As String) As Boolean
        SyncLock Events
            ' A substring match, so Has("eventOk") is true for any event whose text contains it.
            Return Events.Any(Function(e) e.Contains(text))
        End SyncLock
    End Function
End Class

Friend Module Files
    Public Function NewFolder() As String
        ' A GUID in "N" format (32 hex digits, no dashes) gives each call its own folder under the
        ' temp path.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "engine-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A project file with the settings that configure sets.</summary>
    Public Function ProjectFile(ByVal folder As String, Optional ByVal configure As Action(Of PropertyGrid) = Nothing) As String
        Dim file As String = Path.Combine(folder, "project.xml")
        ' The form is built on the file path, configure edits its Project, and SaveConfiguration
        ' writes it to project.xml in folder.
        Dim form As New frmPropertyGrid(file)
        If configure IsNot Nothing Then configure(form.Project)
        form.SaveConfiguration(form.Project)
        Return file
    End Function

    ''' <summary>A stage program: a shell script with the exec bit.</summary>
    Public Function Script(ByVal file As String, ByVal commands As String) As String
        ' vbLf line ends keep the "#!/bin/sh" line free of a carriage return, and chmod is awaited
        ' so the file is executable before it is returned.
        IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & commands & vbLf)
        Process.Start("chmod", "+x """ & file & """").WaitForExit()
        Return file
    End Function

    ''' <summary>Pages a.htm, b.htm, ... titled "Page a", ...</summary>
    Public Sub WritePages(ByVal folder As String, ByVal ParamArray names() As String)
        Directory.CreateDirectory(folder)
        For Each name As String In names
            ' Each page's title "Page x" and body "Text x" are the strings the tests look for in
            ' contents files and merged output.
            IO.File.WriteAllText(Path.Combine(folder, name & ".htm"), "<html><head><title>Page " & name & "</title></head><body><p>Text " & name & "</p></body></html>")
        Next
    End Sub

    ''' <summary>A help built by Dir2Chm from pages a, b and c of folder\name.</summary>
    Public Function BuildChm(ByVal folder As String, ByVal name As String) As String
        WritePages(Path.Combine(folder, name), "a", "b", "c")
        ' The help is expected to be named after its folder, so for name "Help" the path is
        ' folder\Help\Help.chm.
        Call New EngineRun(Path.Combine(folder, name), "", ProjectFile(folder)).Start("Dir2Chm", "", "False", "", "", "", "", "0", "", "1033", "*.htm")
        Return Path.Combine(folder, name, name & ".chm")
    End Function

    ''' <summary>
    ''' The prefixes w, a and r used by Paragraph; the Word stub finds w elements by namespace but
    ''' blip and embed by local name only.
    ''' </summary>
    Private Const W As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""

    ''' <summary>A .docx of paragraphs "style|text" ("" style for a plain one; "|picture" for a picture), with a header with a picture when header is set.</summary>
    Public Sub WriteDocx(ByVal file As String, ByVal header As Boolean, ByVal ParamArray paragraphs() As String)
        Using zip As ZipArchive = ZipFile.Open(file, ZipArchiveMode.Create)
            ' The body and its rels share the id rId1, so every picture paragraph in the body
            ' points at media/image1.png.
            Part(zip, "word/document.xml", "<w:document " & W & "><w:body>" & String.Concat(paragraphs.Select(AddressOf Paragraph)) & "</w:body></w:document>")
            Part(zip, "word/_rels/document.xml.rels", Relations("media/image1.png"))
            Part(zip, "word/media/image1.png", "picture")
            If header Then
                ' The header reuses rId1, but its own rels file points to media/logo.png, so the
                ' Word stub, which looks up word/_rels/header1.xml.rels for this part, copies
                ' logo.png for the header.
                Part(zip, "word/header1.xml", "<w:hdr " & W & ">" & Paragraph("|picture") & "</w:hdr>")
                Part(zip, "word/_rels/header1.xml.rels", Relations("media/logo.png"))
                Part(zip, "word/media/logo.png", "logo")
            End If
        End Using
    End Sub

    Private Function Paragraph(ByVal spec As String) As String
        ' Splitting on "|" gives style and text: "Heading1|Title" makes a Heading1 paragraph
        ' reading Title, and "|picture" makes a plain paragraph with the rId1 picture.
        Dim parts() As String = spec.Split("|"c)
        Return "<w:p>" & If(parts(0) = "", "", "<w:pPr><w:pStyle w:val=""" & parts(0) & """/></w:pPr>") & _
            If(parts(1) = "picture", "<w:r><w:drawing><a:blip r:embed=""rId1""/></w:drawing></w:r>", "<w:r><w:t>" & parts(1) & "</w:t></w:r>") & "</w:p>"
    End Function

    Private Function Relations(ByVal target As String) As String
        Return "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Target=""" & target & """/></Relationships>"
    End Function

    Private Sub Part(ByVal zip As ZipArchive, ByVal name As String, ByVal text As String)
        ' Disposing the writer flushes it and closes the entry stream; in Create mode a ZipArchive
        ' allows only one entry stream open at a time.
        Using writer As New StreamWriter(zip.CreateEntry(name).Open())
            writer.Write(text)
        End Using
    End Sub

    Public Function Entries(ByVal help As String) As List(Of String)
        Using zip As ZipArchive = ZipFile.OpenRead(help)
            ' ToList runs inside the Using block, so the names are read before the archive is
            ' disposed.
            Return zip.Entries.Select(Function(e) e.FullName).ToList()
        End Using
    End Function
End Module
