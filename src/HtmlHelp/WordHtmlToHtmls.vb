Imports System.IO
Imports System.Text.RegularExpressions
Imports BorlasRetail.Common.IO

Namespace HelpSoft.HtmlHelp
    ''' <summary>Cuts the HTML that Word saved into one page for each heading.</summary>
    Public Class WordHtmlToHtmls
        Public Shared Event RecursionProcessed1(ByVal message As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As Common.EventType)
        ''' <summary>The problems of the last Split.</summary>
        Public Shared Bugs As String = ""
        Private ReadOnly m_projectPath, m_regexFile, m_fileFolder As String

        Public Sub New(ByVal projectPath As String, ByVal regexFile As String, _
        ByVal project As OneClickHelp.Configuration.PropertyGrid, ByVal fileFolder As String)
            m_projectPath = projectPath
            m_regexFile = regexFile
            m_fileFolder = fileFolder
        End Sub

        ''' <summary>
        ''' Applies the rules of the rules file (a line: pattern, a tab, replacement), then writes a page
        ''' for each h1..hN (N = numberHeaders) to projectPath\folderName, named in reading order, with
        ''' the source's head and the heading as its title. The source's "name_files" folder is copied
        ''' beside the pages as fileFolder ("" keeps its name), and the pages point at it.
        ''' </summary>
        Public Sub Split(ByVal htmlFileName As String, ByVal numberHeaders As Byte, ByVal folderName As String)
            Bugs = ""
            Dim html As String = File.ReadAllText(htmlFileName)
            If File.Exists(m_regexFile) Then
                For Each rule As String In File.ReadAllLines(m_regexFile).Where(Function(l) l <> "")
                    Dim parts() As String = rule.Split(ControlChars.Tab)
                    Try
                        html = Regex.Replace(html, parts(0), If(parts.Length > 1, parts(1), ""), Common.Options)
                    Catch ex As ArgumentException
                        Report("A rule of " & m_regexFile & " is not valid: " & rule & " (" & ex.Message & ")")
                    End Try
                Next
            End If
            Dim name As String = Path.GetFileNameWithoutExtension(htmlFileName)
            Dim files As String = If(m_fileFolder = "", name & "_files", m_fileFolder)
            Dim pagesDir As String = If(String.IsNullOrEmpty(folderName), m_projectPath, Path.Combine(m_projectPath, folderName))
            Dim source As String = Path.Combine(Path.GetDirectoryName(htmlFileName), name & "_files")
            If Directory.Exists(source) Then FilesAndDir.CopyDirRecurse(source, Path.Combine(pagesDir, files), ".*", True)
            Directory.CreateDirectory(pagesDir)

            Dim head As String = Regex.Match(html, "<head[\s>].*?</head>", Common.Options).Value
            If Not Regex.IsMatch(head, "<title>", RegexOptions.IgnoreCase) Then head = "<head><title></title></head>"
            Dim body As Match = Regex.Match(html, "<body[^>]*>(.*)</body>", Common.Options)
            Dim count As Integer = 0
            For Each part As String In Regex.Split(If(body.Success, body.Groups(1).Value, html), "(?=<h[1-" & numberHeaders & "][\s>])", RegexOptions.IgnoreCase)
                If Regex.Replace(part, "<[^>]*>|&nbsp;|\s", "") = "" AndAlso Not part.Contains("<img") Then Continue For
                Dim heading As Match = Regex.Match(part, "^<h\d[^>]*>(.*?)</h\d>", Common.Options)
                Dim title As String = If(heading.Success, Regex.Replace(heading.Groups(1).Value, "<[^>]*>", "").Trim(), name)
                count += 1
                Dim page As String = Path.Combine(pagesDir, count.ToString("0000") & ".htm")
                File.WriteAllText(page, "<html>" & Regex.Replace(head, "<title>.*?</title>", "<title>" & title.Replace("$", "$$") & "</title>", Common.Options) & _
                    vbCrLf & "<body>" & part.Replace(name & "_files/", files & "/") & "</body></html>")
                RaiseEvent RecursionProcessed1(page, count.ToString(), 0, Common.EventType.file)
            Next
        End Sub

        Private Sub Report(ByVal problem As String)
            Bugs &= problem & vbCrLf
            RaiseEvent RecursionProcessed1(problem, "0", 0, Common.EventType.eventError)
        End Sub
    End Class
End Namespace
