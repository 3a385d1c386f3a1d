' A plain stand-in for Microsoft Word, which can't be run here: it opens a .docx with
' System.IO.Compression and saves it as HTML (paragraphs, Heading1..9 as h1..h9, pictures into
' "<name>_files", and for wdFormatHTML the first header part as "<name>_files\header.htm").
Imports System.IO
Imports System.IO.Compression
Imports System.Net

Namespace Microsoft.Office.Interop.Word
    Public Class Application
        Public Property Visible As Boolean
        Public Property ActiveDocument As Document
        Public ReadOnly Property Documents As Documents

        Public Sub New()
            Documents = New Documents(Me)
        End Sub

        ''' <summary>
        ''' Only ActiveDocument is cleared here; Word's Quit closes the Word application itself.
        ''' </summary>
        Public Sub Quit()
            ActiveDocument = Nothing
        End Sub
    End Class

    Public Class Documents
        Private ReadOnly m_application As Application

        Public Sub New(ByVal application As Application)
            m_application = application
        End Sub

        ''' <summary>
        ''' The ReadOnly argument is ignored here; Word honours it and opens the document read-only.
        ''' </summary>
        Public Function Open(ByVal FileName As Object, Optional ByVal [ReadOnly] As Object = False) As Document
            m_application.ActiveDocument = New Document(CStr(FileName))
            Return m_application.ActiveDocument
        End Function
    End Class

    Public Class Document
        Private Const wdFormatHTML As Integer = 8
        Private Shared ReadOnly w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Private ReadOnly m_fileName As String

        Public Sub New(ByVal fileName As String)
            m_fileName = fileName
        End Sub

        ''' <summary>
        ''' Any FileFormat gives an HTML page here and the options are ignored; Word saves in the
        ''' format that FileFormat names.
        ''' </summary>
        Public Sub SaveAs(ByVal FileName As Object, ByVal FileFormat As Object, ByVal ParamArray options() As Object)
            Dim target As String = CStr(FileName)
            Dim name As String = Path.GetFileNameWithoutExtension(target)
            Dim filesDir As String = Path.Combine(Path.GetDirectoryName(target), name & "_files")
            Using zip As ZipArchive = ZipFile.OpenRead(m_fileName)
                File.WriteAllText(target, Page(name, Body(zip, "word/document.xml", filesDir, name & "_files/")))
                Dim header As ZipArchiveEntry = zip.Entries.Where(Function(e) e.FullName Like "word/header*.xml").OrderBy(Function(e) e.FullName).FirstOrDefault()
                If CInt(FileFormat) = wdFormatHTML AndAlso header IsNot Nothing Then
                    Directory.CreateDirectory(filesDir)
                    File.WriteAllText(Path.Combine(filesDir, "header.htm"), Page(name, Body(zip, header.FullName, filesDir, "")))
                End If
            End Using
        End Sub

        Private Shared Function Page(ByVal title As String, ByVal body As String) As String
            Return "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""><title>" & _
                WebUtility.HtmlEncode(title) & "</title></head>" & vbCrLf & "<body>" & vbCrLf & body & "</body></html>"
        End Function

        ''' <summary>The part's paragraphs as HTML; its pictures are copied into filesDir and linked through prefix.</summary>
        Private Shared Function Body(ByVal zip As ZipArchive, ByVal part As String, ByVal filesDir As String, ByVal prefix As String) As String
            Dim relsEntry As ZipArchiveEntry = zip.GetEntry("word/_rels/" & part.Substring(5) & ".rels")
            Dim rels As New Dictionary(Of String, String)
            If relsEntry IsNot Nothing Then
                For Each r As XElement In XDocument.Load(relsEntry.Open()).Root.Elements()
                    rels(CStr(r.Attribute("Id"))) = CStr(r.Attribute("Target"))
                Next
            End If
            Dim html As New System.Text.StringBuilder
            For Each p As XElement In XDocument.Load(zip.GetEntry(part).Open()).Descendants(w + "p")
                Dim style As String = p.Descendants(w + "pStyle").Select(Function(s) CStr(s.Attribute(w + "val"))).FirstOrDefault()
                Dim tag As String = If(style Like "Heading#", "h" & style.Substring(7), "p")
                Dim inner As New System.Text.StringBuilder
                For Each el As XElement In p.Descendants()
                    If el.Name = w + "t" Then inner.Append(WebUtility.HtmlEncode(el.Value))
                    If el.Name.LocalName = "blip" Then
                        Dim media As String = rels(el.Attributes().First(Function(a) a.Name.LocalName = "embed").Value)
                        Directory.CreateDirectory(filesDir)
                        zip.GetEntry("word/" & media).ExtractToFile(Path.Combine(filesDir, Path.GetFileName(media)), True)
                        inner.Append("<img src=""" & prefix & Path.GetFileName(media) & """>")
                    End If
                Next
                html.AppendFormat("<{0}>{1}</{0}>", tag, inner).AppendLine()
            Next
            Return html.ToString()
        End Function
    End Class
End Namespace
