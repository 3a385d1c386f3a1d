Imports System.IO
Imports System.Text.RegularExpressions
Imports BorlasRetail.Common.IO

Namespace HelpSoft.HtmlHelp
    ''' <summary>What the help classes share: their event types, the project folder and page helpers.</summary>
    Public Class Common
        ''' <summary>DirectoryEngine reads forwarded events by number, so these keep its EventType's numbers.</summary>
        Public Enum EventType
            [file]
            eventError = 11
        End Enum

        ''' <summary>The project folder of the last HelpWare made for a project.</summary>
        Public Shared m_projectPath As String

        Friend Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ''' <summary>The .htm and .html pages under root that filter accepts, outside _css, as relative paths in name order.</summary>
        Friend Shared Function Pages(ByVal root As String, ByVal filter As String, ByVal recursive As Boolean) As List(Of String)
            Return Directory.GetFiles(root, "*.htm*", If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)) _
                .Where(Function(f) {".htm", ".html"}.Contains(Path.GetExtension(f).ToLower()) AndAlso FilesAndDir.AcceptFile(f, filter, filter <> "", " ")) _
                .Select(Function(f) f.Substring(root.Length).TrimStart("\"c, "/"c).Replace("\"c, "/"c)) _
                .Where(Function(f) Not f.StartsWith("_css/")).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
        End Function

        ''' <summary>The text of the page's title tag, else its file name.</summary>
        Friend Shared Function Title(ByVal page As String) As String
            Dim m As Match = Regex.Match(File.ReadAllText(page), "<title>(.*?)</title>", Options)
            Return If(m.Success AndAlso m.Groups(1).Value.Trim() <> "", m.Groups(1).Value.Trim(), Path.GetFileNameWithoutExtension(page))
        End Function

        ''' <summary>The link from a page in folder to file.</summary>
        Friend Shared Function Relative(ByVal folder As String, ByVal file As String) As String
            Dim from() As String = Path.GetFullPath(folder).Replace("\"c, "/"c).TrimEnd("/"c).Split("/"c)
            Dim [to]() As String = Path.GetFullPath(file).Replace("\"c, "/"c).Split("/"c)
            Dim i As Integer = 0
            While i < from.Length AndAlso i < [to].Length - 1 AndAlso from(i) = [to](i)
                i += 1
            End While
            Return String.Concat(Enumerable.Repeat("../", from.Length - i)) & String.Join("/", [to].Skip(i))
        End Function
    End Class
End Namespace
