Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports BorlasRetail.Common

Namespace HelpSoft.HtmlHelp
    ''' <summary>Writes help projects, runs the help compilers on them and takes compiled help apart.</summary>
    Public Class HelpWare
        ''' <summary>
        ''' Shared, so it reports the files of every instance and of the shared methods alike.
        ''' </summary>
        Public Shared Event RecursionProcessed1(ByVal message As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As Common.EventType)
        ''' <summary>The problem of the last compile, "" when it made its file.</summary>
        Public Shared errMessage As String = ""
        ' The help project's own files, which are not listed among its files.
        Private Shared ReadOnly ProjectExtensions() As String = {".chm", ".hxs", ".hhp", ".hhc", ".hhk", ".hxc", ".hxf", ".hxt"}
        ''' <summary>
        ''' The contents and index names are settled once, here, so every later step uses the same
        ''' file names.
        ''' </summary>
        Private ReadOnly m_projectPath, m_chmFileName, m_contentsFile, m_indexFile As String
        Private ReadOnly m_title, m_lang, m_filter, m_startPages As String
        Private ReadOnly m_project As OneClickHelp.Configuration.PropertyGrid

        ''' <summary>
        ''' It leaves every field empty, so only CompileChm and CompileHxs, which read no field, fit
        ''' an instance made this way.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>"" contents or index file: chmFileName.hhc and chmFileName.hhk.</summary>
        Public Sub New(ByVal projectPath As String, ByVal chmFileName As String, ByVal contentsFile As String, _
        ByVal indexFile As String, ByVal title As String, ByVal lang As String, ByVal filter As String, _
        ByVal startPages As String, ByVal project As OneClickHelp.Configuration.PropertyGrid)
            m_projectPath = projectPath
            m_chmFileName = chmFileName
            ' For example, chmFileName "Guide" with contentsFile "" gives "Guide.hhc", and
            ' likewise "Guide.hhk" below.
            m_contentsFile = If(contentsFile = "", chmFileName & ".hhc", contentsFile)
            m_indexFile = If(indexFile = "", chmFileName & ".hhk", indexFile)
            m_title = title
            m_lang = lang
            m_filter = filter
            m_startPages = startPages
            m_project = project
            ' A shared field, so the project folder of the instance made last is the one Common
            ' holds.
            Common.m_projectPath = projectPath
        End Sub

        ''' <summary>
        ''' Writes the .hhp, .hhc and .hhk of the pages under the project folder (index.html too when the
        ''' project's TypeCompiledHelp is "HTML"); for chmHxs 1 and 2 also the Help 2 project, compiled.
        ''' </summary>
        Public Sub BuildChmFiles(ByVal chmHxs As Byte)
            ' The pages are relative paths with "/" in ordinal order. This order is the order of
            ' the contents file and of the Help 2 table of contents.
            Dim pages As List(Of String) = Common.Pages(m_projectPath, m_filter, True)
            ' titles(i) belongs to pages(i); the indexed Selects below rely on this.
            Dim titles As List(Of String) = pages.Select(Function(p) Common.Title(Path.Combine(m_projectPath, p))).ToList()
            ' The comparison is exact and case-sensitive.
            If m_project.TypeCompiledHelp = "HTML" Then
                ' It is written before ProjectFiles reads the folder, so index.html is listed in
                ' [FILES]. It is not in pages, which was read earlier.
                Save(Path.Combine(m_projectPath, "index.html"), ListPage(m_title, pages.Select(Function(p, i) "<a href=""" & p & """>" & titles(i) & "</a>")))
            End If
            ' With no start page and no pages, FirstOrDefault gives Nothing. "Default topic=" then
            ' ends with "=", and ProjectText drops it.
            Save(Path.Combine(m_projectPath, m_chmFileName & ".hhp"), ProjectText(m_chmFileName & ".chm", m_contentsFile, m_indexFile, _
                If(m_startPages <> "", m_startPages, pages.FirstOrDefault()), m_title, m_lang, ProjectFiles(m_projectPath)))
            Dim entries As List(Of String) = pages.Select(Function(p, i) Param("Name", titles(i)) & Param("Local", p)).ToList()
            Save(Path.Combine(m_projectPath, m_contentsFile), Sitemap(entries))
            ' Each entry starts with its Name param, so sorting whole entries orders the index by
            ' encoded title, ignoring case. The contents keep path order.
            Save(Path.Combine(m_projectPath, m_indexFile), Sitemap(entries.OrderBy(Function(e) e, StringComparer.CurrentCultureIgnoreCase)))
            ' Any other value writes only the CHM project. The .chm itself is not compiled here.
            If chmHxs = 1 OrElse chmHxs = 2 Then
                WriteHelp2(m_projectPath, m_chmFileName, m_title, m_lang, pages, titles)
                ' The .hxc is read from the project folder, and the .hxs is written there too.
                CompileHxs(Path.Combine(m_projectPath, m_chmFileName & ".hxc"), m_projectPath)
            End If
        End Sub

        ''' <summary>Runs hhc.exe on the project; errMessage tells when no .chm came of it.</summary>
        Public Sub CompileChm(ByVal hhp As String)
            ' The expected output shares the .hhp's folder and name, as in the projects this class
            ' writes.
            Compile("hhc.exe", Quote(hhp), Path.ChangeExtension(hhp, ".chm"))
        End Sub

        ''' <summary>Runs hxcomp.exe on the Help 2 project to make name.hxs in outDir.</summary>
        Public Sub CompileHxs(ByVal hxc As String, ByVal outDir As String)
            ' For example, "C:\p\Guide.hxc" with outDir "C:\p" gives "C:\p\Guide.hxs".
            Dim hxs As String = Path.Combine(outDir, Path.GetFileNameWithoutExtension(hxc) & ".hxs")
            Compile("hxcomp.exe", "-p " & Quote(hxc) & " -o " & Quote(hxs), hxs)
        End Sub

        Private Shared Sub Compile(ByVal compiler As String, ByVal arguments As String, ByVal target As String)
            ' The old output is removed first, so finding the file afterwards shows that this run
            ' made it. The exit code is not read.
            If File.Exists(target) Then File.Delete(target)
            ' Blocks until the compiler exits.
            Call New Shell.Utils().StartAppAndWait(compiler, arguments, Constants.WindowStyle.Hide, False)
            If File.Exists(target) Then
                RaiseEvent RecursionProcessed1(target, "1", 0, Common.EventType.file)
            Else
                ' The message names the compiler and the file it didn't make.
                errMessage = compiler & " did not make " & target
                RaiseEvent RecursionProcessed1(errMessage, "0", 0, Common.EventType.eventError)
            End If
        End Sub

        ''' <summary>Unpacks a .chm (hh.exe -decompile) or an .hxs (hxcomp.exe) into outDir.</summary>
        Public Shared Sub DeCompile(ByVal helpFile As String, ByVal outDir As String)
            ' The case of the extension is ignored. Any extension but .hxs goes to hh.exe.
            If Path.GetExtension(helpFile).ToLower() = ".hxs" Then
                Call New Shell.Utils().StartAppAndWait("hxcomp.exe", "-u " & Quote(helpFile) & " -d " & Quote(outDir), Constants.WindowStyle.Hide, False)
            Else
                ' hh.exe takes the output folder before the help file.
                Call New Shell.Utils().StartAppAndWait("hh.exe", "-decompile " & Quote(outDir) & " " & Quote(helpFile), Constants.WindowStyle.Hide, False)
            End If
            ' Raised whatever the unpacking did.
            RaiseEvent RecursionProcessed1(outDir, "1", 0, Common.EventType.file)
        End Sub

        ''' <summary>Writes the Help 2 project name.hxc, with its .hxf and .hxt, for the help unpacked in outDir.</summary>
        Public Shared Sub ConversionChmFile(ByVal chmFile As String, ByVal outDir As String)
            ' The "" filter makes AcceptFile accept every page.
            Dim pages As List(Of String) = Common.Pages(outDir, "", True)
            Dim name As String = Path.GetFileNameWithoutExtension(chmFile)
            ' The file name serves as both project name and title. The language is "", so LangId
            ' is empty.
            WriteHelp2(outDir, name, name, "", pages, pages.Select(Function(p) Common.Title(Path.Combine(outDir, p))).ToList())
        End Sub

        ''' <summary>
        ''' Merges the pages unpacked in outDir, in the order of its contents file, into outDir\name.htm
        ''' with cssPath's _style.css inside. Returns its path, or "" when no page was found.
        ''' </summary>
        Public Shared Function Chm2Word(ByVal helpFile As String, ByVal outDir As String, ByVal cssPath As String) As String
            Dim name As String = Path.GetFileNameWithoutExtension(helpFile)
            ' The contents file is looked for by the help file's name, .hhc before .hxt. For
            ' example, Guide.chm gives outDir\Guide.hhc. If neither exists, "" comes back with no
            ' event.
            Dim contents As String = {".hhc", ".hxt"}.Select(Function(e) Path.Combine(outDir, name & e)).FirstOrDefault(AddressOf File.Exists)
            If contents Is Nothing Then Return ""
            Dim body As New System.Text.StringBuilder
            ' One pattern reads both forms: the .hhc's name="Local" value="..." and the .hxt's
            ' Url="...".
            For Each m As Match In Regex.Matches(File.ReadAllText(contents), "(?:""Local"" value|Url)=""([^""]+)""")
                ' This undoes Param's encoding, so "a&amp;b.htm" becomes "a&b.htm".
                Dim page As String = Path.Combine(outDir, WebUtility.HtmlDecode(m.Groups(1).Value))
                ' Listed pages that are missing are skipped. A page listed twice is appended
                ' twice.
                If Not File.Exists(page) Then Continue For
                Dim html As String = File.ReadAllText(page)
                ' With Singleline, the greedy group runs from the first body tag to the last
                ' </body>.
                Dim bodyMatch As Match = Regex.Match(html, "<body[^>]*>(.*)</body>", Common.Options)
                ' A page with no body tags is appended whole.
                body.AppendLine(If(bodyMatch.Success, bodyMatch.Groups(1).Value, html))
            Next
            ' "" also when the contents file lists no page that exists.
            If body.Length = 0 Then Return ""
            Dim css As String = Path.Combine(cssPath, "_style.css")
            Dim result As String = Path.Combine(outDir, name & ".htm")
            ' The style sheet is copied inline, so the one file needs nothing beside it.
            File.WriteAllText(result, "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""><title>" & name & "</title>" & _
                If(File.Exists(css), "<style type=""text/css"">" & File.ReadAllText(css) & "</style>", "") & "</head>" & vbCrLf & "<body>" & body.ToString() & "</body></html>")
            RaiseEvent RecursionProcessed1(result, "1", 0, Common.EventType.file)
            Return result
        End Function

        ''' <summary>Renames the last folder of path so that what isn't a letter, digit, "_", "-" or "." becomes "_"; returns the new path.</summary>
        Public Shared Function GetHtmlSafeLastFolderName(ByVal path As String) As String
            ' Trailing separators are trimmed first, so the last segment is the folder's name.
            Dim folder As String = path.TrimEnd("\"c, "/"c)
            ' The +1 makes this the length of the parent part with its separator, or 0 when there
            ' is none. For example, "C:\docs\My Help\" gives 8 and then "C:\docs\My_Help".
            Dim parent As Integer = folder.LastIndexOfAny({"\"c, "/"c}) + 1
            ' \p{L} keeps letters of any script, so only symbols and spaces change.
            Dim safe As String = folder.Substring(0, parent) & Regex.Replace(folder.Substring(parent), "[^\p{L}\p{Nd}_.-]", "_")
            ' When the name is unchanged, nothing moves and no event is raised; the path comes
            ' back as given, trailing separator included.
            If safe = folder Then Return path
            ' Directory.Move throws if a folder of the new name already exists.
            Directory.Move(folder, safe)
            ' countFolders 1 marks this as a folder event.
            RaiseEvent RecursionProcessed1(safe, "0", 1, Common.EventType.file)
            Return safe
        End Function

        Private Shared Function Quote(ByVal text As String) As String
            ' Quotes already inside text are not escaped.
            Return """" & text & """"
        End Function

        ''' <summary>Every file under folder but the help project's own, as relative paths.</summary>
        Private Shared Function ProjectFiles(ByVal folder As String) As List(Of String)
            ' Paths use "\", unlike the "/" of Common.Pages. Everything else under the folder is
            ' listed, index.html and _css included.
            Return Directory.GetFiles(folder, "*", SearchOption.AllDirectories) _
                .Where(Function(f) Not ProjectExtensions.Contains(Path.GetExtension(f).ToLower())) _
                .Select(Function(f) f.Substring(folder.Length).TrimStart("\"c, "/"c).Replace("/"c, "\"c)).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
        End Function

        Friend Shared Function ProjectText(ByVal compiledFile As String, ByVal contentsFile As String, ByVal indexFile As String, _
        ByVal defaultTopic As String, ByVal title As String, ByVal lang As String, ByVal files As IEnumerable(Of String)) As String
            ' An option with an empty value ends with "=" and is left out below.
            Dim options() As String = {"Compiled file=" & compiledFile, "Contents file=" & contentsFile, "Index file=" & indexFile, _
                "Default topic=" & defaultTopic, "Title=" & title, "Language=" & lang}
            Return "[OPTIONS]" & vbCrLf & String.Join(vbCrLf, options.Where(Function(o) Not o.EndsWith("="))) & vbCrLf & vbCrLf & _
                "[FILES]" & vbCrLf & String.Join(vbCrLf, files) & vbCrLf
        End Function

        Friend Shared Function Param(ByVal name As String, ByVal value As String) As String
            ' Only the value is HTML-encoded.
            Return "<param name=""" & name & """ value=""" & WebUtility.HtmlEncode(value) & """>"
        End Function

        ''' <summary>A contents or index file with an entry for each set of params.</summary>
        Friend Shared Function Sitemap(ByVal entries As IEnumerable(Of String)) As String
            ' The list is flat: every entry is one item at the same level.
            Return "<HTML><BODY><UL>" & vbCrLf & String.Concat(entries.Select(Function(e) "<LI><OBJECT type=""text/sitemap"">" & e & "</OBJECT>" & vbCrLf)) & "</UL></BODY></HTML>"
        End Function

        Friend Shared Function ListPage(ByVal title As String, ByVal links As IEnumerable(Of String)) As String
            ' The title and links are put in as given. BuildChmFiles passes anchors, and
            ' Collection passes plain file names.
            Return "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""><title>" & title & "</title></head>" & vbCrLf & _
                "<body><h1>" & title & "</h1><ul>" & String.Concat(links.Select(Function(l) "<li>" & l & "</li>" & vbCrLf)) & "</ul></body></html>"
        End Function

        ''' <summary>The Help 2 project: name.hxc, name.hxf (every file of the folder) and name.hxt (the pages).</summary>
        Private Shared Sub WriteHelp2(ByVal folder As String, ByVal name As String, ByVal title As String, ByVal lang As String, _
        ByVal pages As List(Of String), ByVal titles As List(Of String))
            ' The nodes follow pages, so the table of contents has the same order as the .hhc.
            Save(Path.Combine(folder, name & ".hxt"), New XElement("HelpTOC", New XAttribute("DTDVersion", "1.0"), _
                pages.Select(Function(p, i) New XElement("HelpTOCNode", New XAttribute("Title", titles(i)), New XAttribute("Url", p)))).ToString())
            ' The .hxt is excluded by ProjectFiles, so it is added by name. It was written just
            ' above.
            Save(Path.Combine(folder, name & ".hxf"), New XElement("HelpFileList", New XAttribute("DTDVersion", "1.0"), _
                ProjectFiles(folder).Concat({name & ".hxt"}).Select(Function(f) New XElement("File", New XAttribute("Url", f)))).ToString())
            ' Written last; it names the .hxf and .hxt files made above.
            Save(Path.Combine(folder, name & ".hxc"), New XElement("HelpCollection", New XAttribute("DTDVersion", "1.0"), _
                New XAttribute("LangId", lang), New XAttribute("Title", title), _
                New XElement("CompilerOptions", New XAttribute("CompileResult", "Hxs"), New XElement("IncludeFile", New XAttribute("File", name & ".hxf"))), _
                New XElement("TOCDef", New XAttribute("File", name & ".hxt"))).ToString())
        End Sub

        Private Shared Sub Save(ByVal target As String, ByVal text As String)
            File.WriteAllText(target, text)
            ' Each written file raises one event counted "1".
            RaiseEvent RecursionProcessed1(target, "1", 0, Common.EventType.file)
        End Sub
    End Class
End Namespace
