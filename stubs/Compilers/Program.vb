' Stand-in for the help compilers, which can't be had: one program built as hhc.exe, hh.exe and
' hxcomp.exe, its name choosing the tool. A compiled help file here is a zip of its pages.
'   hhc x.hhp                  packs the files of [FILES] with the contents and index files into the compiled file
'   hh -decompile dir x.chm    unpacks
'   hxcomp -p x.hxc -o x.hxs   packs the files that x.hxf lists
'   hxcomp -u x.hxs -d dir     unpacks
Imports System.IO
Imports System.IO.Compression

Module Program
    Function Main(ByVal args() As String) As Integer
        Select Case Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location).ToLower()
            Case "hhc"
                Return Hhc(args(0))
            Case "hh"
                Unpack(args(2), args(1))
            Case Else
                If args(0) = "-p" Then
                    Dim hxf As String = Path.ChangeExtension(args(1), ".hxf")
                    Return Pack(Path.GetDirectoryName(hxf), XDocument.Load(hxf).Descendants("File").Select(Function(f) CStr(f.Attribute("Url"))), args(3))
                End If
                Unpack(args(1), args(3))
        End Select
        Return 0
    End Function

    Private Function Hhc(ByVal hhp As String) As Integer
        Dim section As String = "", compiled As String = "", files As New List(Of String)
        For Each line As String In File.ReadAllLines(hhp).Select(Function(l) l.Trim()).Where(Function(l) l <> "")
            If line.StartsWith("[") Then
                section = line.ToUpper()
            ElseIf section = "[FILES]" Then
                files.Add(line)
            ElseIf section = "[OPTIONS]" AndAlso line.Contains("=") Then
                Dim value As String = line.Substring(line.IndexOf("="c) + 1)
                Select Case line.Substring(0, line.IndexOf("="c)).ToLower()
                    Case "compiled file" : compiled = value
                    Case "contents file", "index file" : files.Add(value)
                End Select
            End If
        Next
        Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(hhp))
        Return Pack(dir, files, Path.Combine(dir, compiled))
    End Function

    Private Function Pack(ByVal dir As String, ByVal files As IEnumerable(Of String), ByVal target As String) As Integer
        If File.Exists(target) Then File.Delete(target)
        Using zip As ZipArchive = ZipFile.Open(target, ZipArchiveMode.Create)
            For Each name As String In files.Select(Function(f) f.Replace("\"c, "/"c)).Distinct()
                If File.Exists(Path.Combine(dir, name)) Then
                    zip.CreateEntryFromFile(Path.Combine(dir, name), name)
                Else
                    Console.Error.WriteLine("Warning: " & name & " is missing")
                End If
            Next
        End Using
        Console.WriteLine("Compiled " & target)
        Return 0
    End Function

    Private Sub Unpack(ByVal source As String, ByVal dir As String)
        Using zip As ZipArchive = ZipFile.OpenRead(source)
            For Each entry As ZipArchiveEntry In zip.Entries
                Dim target As String = Path.Combine(dir, entry.FullName)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                entry.ExtractToFile(target, True)
            Next
        End Using
    End Sub
End Module
