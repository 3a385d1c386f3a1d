Imports System.IO

Namespace HelpSoft.HtmlHelp
    ''' <summary>Merges the compiled help files of a folder into one collection, CollectionMaster.chm.</summary>
    Public Class Collection
        ''' <summary>
        ''' Shared, so one handler added to the class hears every file written by
        ''' CreateChmCollection on any instance.
        ''' </summary>
        Public Shared Event RecursionProcessed1(ByVal message As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As Common.EventType)
        Private Const Master As String = "CollectionMaster"
        Private ReadOnly m_title, m_lang As String

        Public Sub New(ByVal folder As String, ByVal title As String, ByVal lang As String, ByVal project As OneClickHelp.Configuration.PropertyGrid)
            m_title = title
            m_lang = lang
        End Sub

        ''' <summary>Writes and compiles CollectionMaster.hhp, merging every other .chm of folder, with its contents and title page.</summary>
        Public Sub CreateChmCollection(ByVal folder As String)
            ' Only the folder's own top level is read, and the master is left out so a rerun
            ' doesn't merge the last collection into itself. For example, B.chm, a.chm and
            ' CollectionMaster.chm give "B.chm", "a.chm", since ordinal order puts capitals first.
            Dim chms As List(Of String) = Directory.GetFiles(folder, "*.chm").Select(Function(f) Path.GetFileName(f)) _
                .Where(Function(f) Not f.Equals(Master & ".chm", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
            Save(Path.Combine(folder, Master & ".htm"), HelpWare.ListPage(m_title, chms))
            ' Each part's contents are merged by name: "a.chm" gives value "a.chm::/a.hhc", so
            ' each .chm is expected to hold a contents file named after it.
            Save(Path.Combine(folder, Master & ".hhc"), HelpWare.Sitemap(chms.Select(Function(c) _
                HelpWare.Param("Merge", c & "::/" & Path.ChangeExtension(c, ".hhc")))))
            ' The empty index file makes "Index file=" end with "=", so ProjectText drops it.
            ' [FILES] lists only the title page, and the [MERGE FILES] section is added after.
            Save(Path.Combine(folder, Master & ".hhp"), HelpWare.ProjectText(Master & ".chm", Master & ".hhc", "", Master & ".htm", _
                m_title, m_lang, {Master & ".htm"}) & vbCrLf & "[MERGE FILES]" & vbCrLf & String.Join(vbCrLf, chms) & vbCrLf)
            ' CompileChm first deletes any old CollectionMaster.chm and sets errMessage when
            ' hhc.exe makes none.
            Call New HelpWare().CompileChm(Path.Combine(folder, Master & ".hhp"))
        End Sub

        Private Shared Sub Save(ByVal target As String, ByVal text As String)
            File.WriteAllText(target, text)
            RaiseEvent RecursionProcessed1(target, "1", 0, Common.EventType.file)
        End Sub
    End Class
End Namespace
