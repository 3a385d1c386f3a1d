' Stand-in for the BorlasRetail.Common library, which can't be had: the members that the engine calls,
' written from its calls, doing the real work with the .NET Framework.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace BorlasRetail.Common
    Public Class Common
        Public Shared applDomain As AppDomain = AppDomain.CurrentDomain
    End Class

    Public Class Constants
        Public Enum MessageType
            [Error]
        End Enum
        Public Enum WindowStyle
            Hide
            NormalFocus
        End Enum
    End Class
End Namespace

Namespace BorlasRetail.Common.Logger
    Public Class FixIt
        Public Shared countError As Integer
        Public Shared Function ErrorDetails(ByVal ex As Exception) As String
            Return ex.ToString()
        End Function
    End Class

    Public Class Wrapper
        Public Shared appConfigFile As String = ""
        ''' <summary>Shows, counts and logs an error, each when its flag is set. The log lies beside appConfigFile.</summary>
        Public Shared Sub ShowError(ByVal message As String, ByVal type As Constants.MessageType, _
        ByVal showMessage As Boolean, ByVal countError As Boolean, ByVal writeLog As Boolean)
            If showMessage Then MsgBox(message, MsgBoxStyle.Critical, type.ToString())
            If countError Then FixIt.countError += 1
            If writeLog Then
                Dim log As String = Path.Combine(Common.applDomain.BaseDirectory, "errors.log")
                If Not String.IsNullOrEmpty(appConfigFile) Then log = Path.ChangeExtension(appConfigFile, ".log")
                File.AppendAllText(log, Now.ToString("s") & " " & message & Environment.NewLine)
            End If
        End Sub
    End Class
End Namespace

Namespace BorlasRetail.Common.Shell
    Public Class Utils
        Private m_process As Process

        Private Shared Function Info(ByVal path As String, ByVal arguments As String, _
        ByVal style As Constants.WindowStyle, ByVal shellExecute As Boolean) As ProcessStartInfo
            Dim psi As New ProcessStartInfo(path, arguments)
            psi.UseShellExecute = shellExecute
            psi.CreateNoWindow = (style = Constants.WindowStyle.Hide)
            If psi.CreateNoWindow Then psi.WindowStyle = ProcessWindowStyle.Hidden
            Return psi
        End Function

        ''' <summary>Starts a program and waits for it; KillProcess ends it from another thread.</summary>
        Public Sub StartAppAndWait(ByVal path As String, ByVal arguments As String, _
        ByVal style As Constants.WindowStyle, ByVal reserved As Boolean)
            m_process = Process.Start(Info(path, arguments, style, False))
            m_process.WaitForExit()
        End Sub

        Public Sub KillProcess()
            If m_process IsNot Nothing AndAlso Not m_process.HasExited Then m_process.Kill()
        End Sub

        Public Shared Sub RunAppWait(ByVal path As String, ByVal arguments As String, _
        ByVal style As Constants.WindowStyle, ByVal reserved As Boolean)
            Dim p As Process = Process.Start(Info(path, arguments, style, True))
            If p IsNot Nothing Then p.WaitForExit()
        End Sub

        Public Shared Sub ExecuteFile(ByVal path As String, ByVal style As Constants.WindowStyle)
            Process.Start(Info(path, "", style, True))
        End Sub

        ''' <summary>Kills the processes of that name whose window title holds title.</summary>
        Public Shared Sub KillProcess(ByVal name As String, ByVal title As String, _
        ByVal timeoutMs As Integer, ByVal reserved As Boolean)
            For Each p As Process In Process.GetProcessesByName(name)
                If p.MainWindowTitle.Contains(title) Then
                    p.Kill()
                    p.WaitForExit(timeoutMs)
                End If
            Next
        End Sub

        Public Shared Sub ShowInWord(ByVal file As String)
            Dim word As New Microsoft.Office.Interop.Word.Application()
            word.Visible = True
            word.Documents.Open(file.Trim(""""c))
        End Sub
    End Class
End Namespace

Namespace BorlasRetail.Common.Api
    Public Class EnumWnd
        Public Function FindWindow(ByVal title As String) As IntPtr
            For Each p As Process In Process.GetProcesses()
                Try
                    If p.MainWindowTitle = title Then Return p.MainWindowHandle
                Catch ex As InvalidOperationException
                End Try
            Next
            Return IntPtr.Zero
        End Function
    End Class

    Public Class Helper
        ''' <summary>There are no short names here: the path is returned as it is.</summary>
        Public Function GetDosPath(ByVal path As String) As String
            Return path
        End Function
    End Class
End Namespace

Namespace BorlasRetail.Common.Helper
    Public Class Strings
        Private Const Russian As String = "абвгдеёжзийклмнопрстуфхцчшщъыьэюя"
        Private Shared ReadOnly Latin() As String = ("a b v g d e e zh z i y k l m n o p r s t u f kh ts ch sh shch - y - e yu ya").Split(" "c)

        ''' <summary>Russian letters to Latin ones (the hard and soft signs are dropped); spaces to "_" unless keepSpaces.</summary>
        Public Shared Function RusToLat(ByVal text As String, ByVal keepSpaces As Boolean) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In text
                Dim i As Integer = Russian.IndexOf(Char.ToLower(c))
                If i < 0 Then
                    sb.Append(If(c = " "c AndAlso Not keepSpaces, "_"c, c))
                Else
                    Dim lat As String = Latin(i).Trim("-"c)
                    If Char.IsUpper(c) AndAlso lat <> "" Then lat = Char.ToUpper(lat(0)) & lat.Substring(1)
                    sb.Append(lat)
                End If
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace

Namespace BorlasRetail.Common.Text
    Public Class HtmlHelper
        Public Enum HrefType
            attribute
        End Enum

        ''' <summary>For each match, its longest group without quotes, "&gt;" and what follows a space.</summary>
        Public Shared Function GetRefFromHtml(ByVal file As String, ByVal type As HrefType, ByVal pattern As String) As String()
            If Not System.IO.File.Exists(file) Then Return New String() {}
            Dim refs As New List(Of String)
            For Each m As Match In Regex.Matches(System.IO.File.ReadAllText(file), pattern, RegexOptions.IgnoreCase)
                Dim longest As String = ""
                For g As Integer = 1 To m.Groups.Count - 1
                    If m.Groups(g).Value.Length > longest.Length Then longest = m.Groups(g).Value
                Next
                refs.Add(longest.Replace("""", "").Replace("'", "").Replace(">", "").Trim().Split(" "c)(0))
            Next
            Return refs.ToArray()
        End Function
    End Class
End Namespace

Namespace BorlasRetail.Common.IO
    Public Class FilesAndDir
        Public Enum Codes
            ANSI
        End Enum

        ''' <summary>The parts of a file split by separator; none for a missing file.</summary>
        Public Shared Function FileToArray(ByVal file As String, ByVal separator As String, ByVal code As Codes) As String()
            If Not System.IO.File.Exists(file) Then Return New String() {}
            Return System.IO.File.ReadAllText(file, System.Text.Encoding.Default).Split(New String() {separator}, StringSplitOptions.None)
        End Function

        ''' <summary>Whether the file's name fits one of the masks; every file fits while filterOnOff is False.</summary>
        Public Shared Function AcceptFile(ByVal file As String, ByVal filter As String, ByVal filterOnOff As Boolean, ByVal separator As String) As Boolean
            If Not filterOnOff Then Return True
            Dim name As String = Path.GetFileName(file).ToLower()
            For Each mask As String In filter.ToLower().Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
                If name Like mask Then Return True
            Next
            Return False
        End Function

        Public Shared Sub GetFilesListRecursion(ByVal folder As String, ByVal list As ArrayList, ByVal recursion As Boolean, _
        ByVal pattern As String, ByVal excludeMask As String)
            If Not Directory.Exists(folder) Then Exit Sub
            For Each f As String In Directory.GetFiles(folder, pattern, If(recursion, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                If excludeMask = "" OrElse Not Path.GetFileName(f) Like excludeMask Then list.Add(f)
            Next
        End Sub

        Public Shared Function GetFileSize(ByVal file As String) As Long
            If Not System.IO.File.Exists(file) Then Return 0
            Return New FileInfo(file).Length
        End Function

        Public Shared Sub DeleteDir(ByVal folder As String, ByVal recursive As Boolean)
            If Directory.Exists(folder) Then Directory.Delete(folder, recursive)
        End Sub

        Public Shared Function CreateDir(ByVal folder As String, ByVal reserved As String) As Boolean
            Try
                Directory.CreateDirectory(folder)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Copies the files of source whose names fit the regular expression mask, with their subfolders.</summary>
        Public Shared Sub CopyDirRecurse(ByVal source As String, ByVal target As String, ByVal mask As String, ByVal overwrite As Boolean)
            For Each f As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                If Regex.IsMatch(Path.GetFileName(f), mask) Then CopyFile(f, Path.Combine(target, f.Substring(source.Length).TrimStart("\"c, "/"c)), overwrite)
            Next
        End Sub

        ''' <summary>False when the source is missing, or the target is there and overwrite is off.</summary>
        Public Shared Function CopyFile(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean) As Boolean
            If Not System.IO.File.Exists(source) OrElse (System.IO.File.Exists(target) AndAlso Not overwrite) Then Return False
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            System.IO.File.Copy(source, target, True)
            Return True
        End Function

        ''' <summary>The text of the assembly's resource whose name ends with name.</summary>
        Public Shared Function GetEmbeddedResource(ByVal assemblyFile As String, ByVal name As String, ByVal encoding As System.Text.Encoding) As Object
            Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(assemblyFile)
            Dim resource As String = asm.GetManifestResourceNames().First(Function(r) r.EndsWith(name))
            Using reader As New StreamReader(asm.GetManifestResourceStream(resource), If(encoding, System.Text.Encoding.UTF8))
                Return reader.ReadToEnd()
            End Using
        End Function

        Public Shared Sub WriteFile(ByVal file As String, ByVal text As String, ByVal reserved As String)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            System.IO.File.WriteAllText(file, text)
        End Sub

        Public Shared Sub FileDelete(ByVal file As String, ByVal reserved As String)
            If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
        End Sub

        Public Shared Sub AppendToFile(ByVal file As String, ByVal text As String)
            System.IO.File.AppendAllText(file, text)
        End Sub

        Public Shared Function FileToString(ByVal file As String, ByVal encoding As System.Text.Encoding) As String
            If Not System.IO.File.Exists(file) Then Return ""
            Return System.IO.File.ReadAllText(file, encoding)
        End Function
    End Class
End Namespace
