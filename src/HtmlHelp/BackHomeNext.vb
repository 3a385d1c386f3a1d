Imports System.IO
Imports System.Text.RegularExpressions

Namespace HelpSoft.HtmlHelp
    ''' <summary>Puts a bar of Back, Home and Next links on the pages of a folder.</summary>
    Public Class BackHomeNext
        Implements IDisposable
        Public Shared Event RecursionProcessed1(ByVal message As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As Common.EventType)
        ' What a run adds stands between these marks, so that the next run replaces it.
        Private Const MarkStart As String = "<!--BackHomeNext-->"
        Private Const MarkEnd As String = "<!--/BackHomeNext-->"
        Private ReadOnly m_isInternalNavigation As Boolean
        Private ReadOnly m_project As OneClickHelp.Configuration.PropertyGrid

        Public Sub New(ByVal isInternalNavigation As Boolean, ByVal project As OneClickHelp.Configuration.PropertyGrid, ByVal fileFolder As String)
            m_isInternalNavigation = isInternalNavigation
            m_project = project
        End Sub

        ''' <summary>
        ''' Each page of path\folderName that filter accepts, in name order, gets the bar and a link to
        ''' cssPath\_style.css when that file exists. With internal navigation the bar goes at the top
        ''' when the project's HeaderOn is set and at the bottom when FooterOn is; else at the top.
        ''' </summary>
        Public Sub BackHomeNextMain(ByVal path As String, ByVal cssPath As String, ByVal folderName As String, ByVal filter As String)
            Dim folder As String = If(String.IsNullOrEmpty(folderName), path, IO.Path.Combine(path, folderName))
            Dim pages As List(Of String) = Common.Pages(folder, filter, False)
            Dim css As String = IO.Path.Combine(cssPath, "_style.css")
            For i As Integer = 0 To pages.Count - 1
                Dim page As String = IO.Path.Combine(folder, pages(i))
                Dim html As String = Regex.Replace(File.ReadAllText(page), MarkStart & ".*?" & MarkEnd, "", Common.Options)
                Dim bar As String = MarkStart & "<div class=""navigation"">" & Link("Back", pages, i - 1) & " | " & _
                    Link("Home", pages, 0) & " | " & Link("Next", pages, i + 1) & "</div>" & MarkEnd
                If File.Exists(css) Then html = Regex.Replace(html, "</head>", MarkStart & "<link rel=""stylesheet"" type=""text/css"" href=""" & _
                    Common.Relative(folder, css) & """>" & MarkEnd & "</head>", RegexOptions.IgnoreCase)
                If Not m_isInternalNavigation OrElse m_project.HeaderOn Then html = Regex.Replace(html, "<body[^>]*>", "$0" & bar, RegexOptions.IgnoreCase)
                If m_isInternalNavigation AndAlso m_project.FooterOn Then html = Regex.Replace(html, "</body>", bar & "$0", RegexOptions.IgnoreCase)
                File.WriteAllText(page, html)
                RaiseEvent RecursionProcessed1(page, (i + 1).ToString(), 0, Common.EventType.file)
            Next
        End Sub

        Private Shared Function Link(ByVal text As String, ByVal pages As List(Of String), ByVal index As Integer) As String
            If index < 0 OrElse index >= pages.Count Then Return text
            Return "<a href=""" & IO.Path.GetFileName(pages(index)) & """>" & text & "</a>"
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
