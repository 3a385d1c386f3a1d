Imports BorlasRetail.Common
Imports BorlasRetail.Common.IO
Imports System.IO
Imports System.Threading

Public Class DirectoryEngine
    Implements IDisposable
    Public Enum HtmlCodeStyle
        InlineStyles = 0
        InlineTags
        GlobalStyles
    End Enum
    ''' <summary>
    ''' The values come in ranges: file and folder, results from 10, thread from 100, license
    ''' from 200, Word start at 500. EventOccur passes another enum's value into this type, so
    ''' conversion is by number. Changing a value changes how forwarded events are read.
    ''' </summary>
    Enum EventType
        [file]
        folder
        eventOk = 10
        eventError
        eventInfo

        threadStart = 100
        threadStop
        licenseIsNotValid = 200
        ThreadLicenseStop
        eventStartWordApplication = 500
    End Enum

    Public Enum LanguageCodes
        CS
        Jscript
        VBNet
        Xml
    End Enum

    ''' <summary>
    ''' Worker created by StartRecursion. StopRecursion reads it, so before any threaded run
    ''' ClientThread is Nothing, IsAlive throws, and StopRecursion returns False.
    ''' </summary>
    Private ClientThread As Thread
    Private m_programName As String
    Private m_option1, m_option2, m_option3, m_option4 As String
    Private m_option5, m_option6, m_option7, m_option8 As String
    Private m_option9, m_option10, m_option11 As String
    Private m_thread As Boolean = False
    ''' <summary>
    ''' Error text for the whole run. RunDirectoryRecursion appends to it across all folders, and
    ''' Word2Html and HtmlNoWord overwrite it. The starting method reads it after the work ends and
    ''' then clears it, so the next run starts empty.
    ''' </summary>
    Private m_error As String
    ''' <summary>
    ''' Public error text set only when the Chm2Word branch gets no document back from the library.
    ''' </summary>
    Public DirRecError As String
    Private m_methodName As String
    ''' <summary>
    ''' Reassigned to each subfolder during recursion, so every nested RunDirectoryRecursion call
    ''' reads it as its own root.
    ''' </summary>
    Private m_folderPath As String
    ''' <summary>
    ''' Copy of the constructor's path, which the recursion does not overwrite.
    ''' </summary>
    Private _folderPath As String
    Private m_filter As String
    Private m_filterOnOff As Boolean
    Private m_recursion As Boolean
    ''' <summary>
    ''' fileName is set to each file that passes the filter, just before its program runs.
    ''' </summary>
    Private m_ThreadName, fileName As String
    Private m_expressions() As String
    Private m_ConfigFile, m_ProjectFile As String
    Private Loggers As New Logger.FixIt
    Private isLastFile As Boolean = False
    Private lastFile As String
    ' Object reference to the Microsoft Word.Application object.
    Private wordApp As Microsoft.Office.Interop.Word.Application
    ''' <summary>
    ''' Non-Nothing only while RunExternalProgram waits on a hook program, so StopRecursion can kill
    ''' that program before it aborts the thread.
    ''' </summary>
    Private process As Shell.Utils
    ''' <summary>
    ''' When False, Word2Html and HtmlNoWord refuse files whose GetFileSize result is above their
    ''' limits.
    ''' </summary>
    Private m_isLicensed As Boolean
    Private m_isConsoleMode As Boolean
    Private m_Message As String
    Private m_RuEn As String
    ''' <summary>
    ''' Message texts. Nothing in this class assigns Strings, so the caller must set it before a
    ''' run. Errors is created by StartRecursion but not by StartRecursionNoThread, so for no-thread
    ''' runs the caller sets it.
    ''' </summary>
    Public Strings As StringsEn
    Public Errors As ErrorsEn
    ''' <summary>
    ''' Project settings loaded by the constructor. They supply the hook program paths, header and
    ''' footer flags, start pages and compiled help type, and they are passed to every library
    ''' object made here.
    ''' </summary>
    Private Projects As OneClickHelp.Configuration.PropertyGrid
    Private objProject As OneClickHelp.Configuration.frmPropertyGrid
    Private AppConf As AppConfig.OneClickHelp.ApplicationConfig

    ''' <summary>
    ''' Integer format codes for Word's SaveAs. wdFormatHTML and wdFormatFilteredHTML pick the two
    ''' saves that Word2Html makes in turn.
    ''' </summary>
    Private Const wdPasteDefault As Integer = 0
    Private Const wdFormatEncodedText As Integer = 8
    Private Const wdFormatHTML As Integer = 8
    Private Const wdFormatFilteredHTML As Integer = 10
    Private Const wdFormatXML As Integer = 11
    Private Const wdWebView As Integer = 6

    ''' <summary>
    ''' Write-only switch that sets the size limits in Word2Html and HtmlNoWord.
    ''' </summary>
    Public WriteOnly Property isLicensed() As Boolean
        Set(ByVal value As Boolean)
            m_isLicensed = value
        End Set
    End Property
    Public WriteOnly Property isConsoleMode() As Boolean
        Set(ByVal value As Boolean)
            m_isConsoleMode = value
        End Set
    End Property
    Public WriteOnly Property RuEn() As String
        Set(ByVal value As String)
            m_RuEn = value
        End Set
    End Property

#Region "Constructor"
    ''' <summary>
    ''' Stores the starting path, filter and recursion choice. It then loads application settings
    ''' from configFile and project settings from projectFile; Projects comes from the loaded
    ''' property grid and is used by every later stage.
    ''' </summary>
    Public Sub New(ByVal folderPath As String, ByVal filter As String, _
    ByVal filterOnOff As Boolean, ByVal recursion As Boolean, ByVal projectFile As String, _
    Optional ByVal configFile As String = "")
        m_folderPath = folderPath
        _folderPath = folderPath
        m_filter = filter
        m_filterOnOff = filterOnOff
        m_recursion = recursion
        m_ConfigFile = configFile
        m_ProjectFile = projectFile
        AppConf = New AppConfig.OneClickHelp.ApplicationConfig(configFile)
        objProject = New OneClickHelp.Configuration.frmPropertyGrid(projectFile)
        Projects = objProject.Project
        isLastFile = False
    End Sub


#End Region

#Region "Events"
    ''' <summary>
    ''' The event is Shared. A subscriber receives events from every engine instance and from
    ''' the library classes forwarded through EventOccur.
    ''' </summary>
    Public Shared Event RecursionProcessed1(ByVal sourceName As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As EventType)
    ''' <summary>
    ''' Standard dispose pattern. Finalization is suppressed because Dispose(True) has already
    ''' detached this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The library events are Shared, so a handler left attached would keep this instance reachable
    ''' and would keep forwarding into it. All four subscriptions made by RunDirectoryRecursion,
    ''' Word2Help and Dir2Chm are removed here.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not AppConf Is Nothing Then AppConf = Nothing
        If Not Projects Is Nothing Then Projects = Nothing
        RemoveHandler HelpSoft.HtmlHelp.WordHtmlToHtmls.RecursionProcessed1, AddressOf EventOccur
        RemoveHandler HelpSoft.HtmlHelp.BackHomeNext.RecursionProcessed1, AddressOf EventOccur
        RemoveHandler HelpSoft.HtmlHelp.HelpWare.RecursionProcessed1, AddressOf EventOccur
        RemoveHandler HelpSoft.HtmlHelp.Collection.RecursionProcessed1, AddressOf EventOccur
    End Sub
#End Region

#Region "StartRecursion (WithThread)"
    ''' <summary>
    ''' Threaded entry point. It stores the arguments, starts RunDirectoryRecursion on ClientThread,
    ''' and does not return until the worker ends. It then reports m_error or the elapsed time
    ''' through RecursionProcessed1.
    ''' </summary>
    Public Sub StartRecursion(ByVal programName As String, _
                ByVal option1 As String, ByVal option2 As String, ByVal option3 As String, _
                ByVal option4 As String, ByVal option5 As String, _
                ByVal option6 As String, ByVal option7 As String, ByVal option8 As String, _
                ByVal option9 As String, ByVal option10 As String, ByVal option11 As String)
        m_programName = programName
        m_option1 = option1 : m_option2 = option2 : m_option3 = option3 : m_option4 = option4
        m_option5 = option5 : m_option6 = option6 : m_option7 = option7 : m_option8 = option8
        m_option9 = option9 : m_option10 = option10 : m_option11 = option11
        m_thread = True
        Dim dtNow As DateTime = Now
        ' A fresh error text set for each run. The application language is forced to English.
        Errors = New ErrorsEn
        AppConf.Language = "En"
        Try
            ' Resets the logger's shared error counter so the count covers only this run.
            Logger.FixIt.countError = 0
            ClientThread = New Thread(AddressOf RunDirectoryRecursion)
            ClientThread.Name = m_programName
            ' The thread starts before the threadStart event is raised, so the worker's first
            ' events may reach subscribers ahead of it.
            ClientThread.Start()
            RaiseEvent RecursionProcessed1(m_programName & " " & _
            Now.ToLongTimeString & " мс." & Now.Millisecond & _
            " starting... ", 0, 0, EventType.threadStart)
            ' Busy loop that keeps the UI responsive while blocking the caller. A UI handler may
            ' call StopRecursion from inside this loop.
            While ClientThread.IsAlive
                Application.DoEvents()
            End While
            ' The worker is already dead here, so Join returns at once.
            ClientThread.Join(200)
        Finally
            ' Quits a Word instance that the worker left running, for example after an abort
            ' interrupted Word2Html.
            If Not wordApp Is Nothing Then
                wordApp.Quit()
                wordApp = Nothing
            End If
            If Not process Is Nothing Then process = Nothing
            If m_error <> "" Then
                Logger.Wrapper.appConfigFile = m_ConfigFile
                ' Abort text is matched in both English and Russian. Aborts are shown with
                ' different ShowError flags from other failures.
                If (m_error.IndexOf("Thread was being aborted") >= 0) OrElse (m_error.IndexOf("System.Threading.ThreadAbortException") >= 0) OrElse m_error.IndexOf("Поток находился в процессе прерывания") >= 0 Then
                    Logger.Wrapper.ShowError(m_error, Constants.MessageType.Error, False, False, True)
                Else
                    Logger.Wrapper.ShowError(m_error, Constants.MessageType.Error, True, True, True)
                End If
                RaiseEvent RecursionProcessed1(m_programName & " " & _
                Now.ToLongTimeString & " мс." & Now.Millisecond & _
                " thread finished with errors ", 0, 0, _
                EventType.threadStop)
                ' A second threadStop event with empty text follows the one that carries the
                ' message.
                RaiseEvent RecursionProcessed1("", 0, 0, EventType.threadStop)
            Else
                ' Elapsed time drops zero hours and minutes. For example, 1h 2m 5s gives "1:2:5"
                ' and 0h 0m 7s gives "7", each followed by Strings.secounds.
                Dim t As TimeSpan = Now.Subtract(dtNow)
                Dim h As String
                If t.Hours = 0 Then
                    h = ""
                Else
                    h = t.Hours & ":"
                End If
                Dim m As String
                If t.Minutes = 0 Then
                    m = ""
                Else
                    m = t.Minutes & ":"
                End If

                RaiseEvent RecursionProcessed1(h & m & t.Seconds & Strings.secounds, 0, 0, EventType.eventOk)
            End If
            ' m_error is cleared so errors from this run do not show up in the next one.
            GC.Collect()
            m_error = String.Empty
        End Try
    End Sub
    ''' <summary>
    ''' Aborts a running worker and waits for it to unwind. It returns True when nothing was running
    ''' and False only when an exception occurs, such as ClientThread still being Nothing.
    ''' </summary>
    Public Function StopRecursion() As Boolean
        Try
            If ClientThread.IsAlive Then
                'http://www.codeproject.com/KB/threads/ThreadAbortException.aspx
                If Not process Is Nothing Then
                    process.KillProcess()
                    process = Nothing
                End If
                ClientThread.Abort()
                ' Blocks until the worker's Finally blocks, including Word2Html's Word shutdown,
                ' have run.
                ClientThread.Join()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region

#Region "StartRecursion (NoThread)"
    ''' <summary>
    ''' Runs the same work on the caller's thread with no message pumping, then shows any collected
    ''' error.
    ''' </summary>
    Public Sub StartRecursionNoThread(ByVal programName As String, ByVal option1 As String, _
                               ByVal option2 As String, ByVal option3 As String, _
                               ByVal option4 As String, ByVal option5 As String, _
                               ByVal option6 As String, ByVal option7 As String, _
                               ByVal option8 As String, ByVal option9 As String, _
                               ByVal option10 As String, ByVal option11 As String, ByVal thread As Boolean)
        m_programName = programName
        m_option1 = option1 : m_option2 = option2 : m_option3 = option3 : m_option4 = option4
        m_option5 = option5 : m_option6 = option6 : m_option7 = option7 : m_option8 = option8
        m_option9 = option9 : m_option10 = option10 : m_option11 = option11
        m_thread = False
        Try
            RunDirectoryRecursion()
            PostProcessing()
            ' Errors caught inside RunDirectoryRecursion arrive only through m_error, not as
            ' exceptions.
            If m_error <> "" Then Logger.Wrapper.ShowError(m_error, Constants.MessageType.Error, True, True, True)
            m_error = String.Empty
        Catch ex As Exception
            Logger.Wrapper.ShowError("Error in DirectoryRecursion.StartRecursion)" & vbCrLf & _
                    "details : " & vbCrLf & m_error & vbCrLf & _
                    Logger.FixIt.ErrorDetails(ex), Constants.MessageType.Error, False, False, True)
            m_error = String.Empty
        End Try

    End Sub
    Private Sub PostProcessing()
    End Sub
#End Region

#Region "RunRecursion"
    ''' <summary>
    ''' Processes one folder, or one file, then recurses into subfolders. It runs a per-file program
    ''' for each file that passes the filter, then a per-folder program chosen by m_programName.
    ''' Exceptions are turned into text in m_error.
    ''' </summary>
    Public Sub RunDirectoryRecursion()
        ' Re-read on every folder visit, including each recursive call.
        m_expressions = FilesAndDir.FileToArray(m_option1, vbCrLf, FilesAndDir.Codes.ANSI)
        Try
            Dim files() As String = New String() {}
            ' The subfolders are listed before this folder's program runs, so that a folder the
            ' program makes here (Dir2Chm's _css) is not walked too.
            Dim subdirs() As String = New String() {}
            ' A file path is treated as a one-element list, and recursion is turned off because
            ' there are no subfolders to walk.
            If File.Exists(m_folderPath) Then
                ReDim files(0)
                files(0) = m_folderPath
                m_recursion = False
            ElseIf Directory.Exists(m_folderPath) Then
                files = Directory.GetFiles(m_folderPath)
                subdirs = Directory.GetDirectories(m_folderPath)
            End If
            Dim i As Int16
            If Not files Is Nothing Then
                For i = 0 To files.GetUpperBound(0)
                    ' The filter is applied only when m_filterOnOff allows it. Files that fail it
                    ' run no per-file program.
                    If FilesAndDir.AcceptFile(files(i), m_filter, m_filterOnOff, " ") Then
                        fileName = files(i)
                        Dim isCreateD2hFolder As Boolean
                        Dim isReplaceByLatName As Boolean
                        Select Case m_programName
                            Case "Word2Html"
                                Try
                                    ' Options that fail CBool fall back to False. "True" gives
                                    ' True, while "abc" throws InvalidCastException and gives
                                    ' False.
                                    isCreateD2hFolder = CBool(m_option1)
                                Catch
                                    isCreateD2hFolder = False
                                End Try
                                Try
                                    isReplaceByLatName = CBool(m_option2)
                                Catch
                                    isReplaceByLatName = False
                                End Try
                                Word2Html(files(i), m_recursion, isCreateD2hFolder, isReplaceByLatName)
                            Case "Word2Chm", "{Word > Help}", "{tpWord2Help}", "{Word2Help}"
                                ' With a file path, that file is what files holds. With a folder
                                ' path, each accepted file in it is converted.
                                If File.Exists(m_folderPath) Then
                                    Word2Help(m_folderPath, m_option1, _
                                    m_option9, CByte(m_option6), _
                                    m_option5, m_option4, _
                                    m_option10, CByte(m_option7), CBool(m_option2), m_option8)

                                ElseIf Directory.Exists(m_folderPath) Then
                                    Word2Help(files(i), m_option1, _
                                     m_option9, CByte(m_option6), _
                                     m_option5, m_option4, _
                                     m_option10, CByte(m_option7), CBool(m_option2), m_option8)
                                End If
                        End Select
                    End If
                    ' The library's shared bug text is appended after every entry, whether it was
                    ' accepted or not.
                    If HelpSoft.HtmlHelp.WordHtmlToHtmls.Bugs <> "" Then
                        m_error &= HelpSoft.HtmlHelp.WordHtmlToHtmls.Bugs
                    End If
                Next
            End If
            ' The per-folder program runs once per visited folder, after that folder's files.
            Select Case m_programName
                Case "NextPrev", "tpNextPrevious", "{Навигация}"
                    Dim navigation As New HelpSoft.HtmlHelp.BackHomeNext(False, Projects, Projects.FileFolder)
                    ' Removing before adding keeps exactly one subscription, so repeated visits do
                    ' not forward each library event twice.
                    RemoveHandler HelpSoft.HtmlHelp.BackHomeNext.RecursionProcessed1, AddressOf EventOccur
                    AddHandler HelpSoft.HtmlHelp.BackHomeNext.RecursionProcessed1, AddressOf EventOccur
                    navigation.BackHomeNextMain(m_folderPath, m_option3, m_option5, m_filter)
                Case "CreateChmCollection", "tpCollection", "{Коллекция}", "{tpCollection}", "{Collection}"
                    Dim chmCollection As New HelpSoft.HtmlHelp.Collection(m_option1, m_option4, m_option9, Projects)
                    'Collection Help.
                    RemoveHandler HelpSoft.HtmlHelp.Collection.RecursionProcessed1, AddressOf EventOccur
                    AddHandler HelpSoft.HtmlHelp.Collection.RecursionProcessed1, AddressOf EventOccur
                    chmCollection.CreateChmCollection(m_option1)
                    ' When m_option2 is True, running hh viewers matching m_option4 are closed and
                    ' the new master collection is opened from m_option1.
                    If CBool(m_option2) Then
                        'kill all hh.exe processes
                        Shell.Utils.KillProcess("hh", m_option4, 2000, True)
                        Shell.Utils.RunAppWait(m_option1 & "\CollectionMaster.chm", "", Constants.WindowStyle.Hide, False)
                    End If
                    RunExternalProgram("ProgramAfterChmCompilation")
                    ' Ends the visit without reading the bug text or walking subfolders.
                    Exit Sub
                Case "Dir2Chm", "{Dir > Help}", "tpDirs2Help", "{tpDirs2Help}", "{Dir2Help}", "{Dirs2Help}"
                    ' Every alias is normalised to "Dir2Chm", the value Dir2Chm checks before it
                    ' resets _FolderName.txt.
                    m_programName = "Dir2Chm"
                    Dir2Chm(m_option4, m_folderPath, m_option9, m_option5, _
                        m_option3, CByte(m_option7), m_option10, CBool(m_option2), "", False)
                Case "ChmDecompile", "tpDeCompilation", "{Декомпиляция}", "{tpDeCompilation}", "{Decompilation}"
                    Dim help As New HelpSoft.HtmlHelp.HelpWare
                    RemoveHandler HelpSoft.HtmlHelp.HelpWare.RecursionProcessed1, AddressOf EventOccur
                    AddHandler HelpSoft.HtmlHelp.HelpWare.RecursionProcessed1, AddressOf EventOccur
                    Dim Ext As String
                    Ext = Path.GetExtension(m_folderPath)
                    ' Only .chm and .hxs are handled. For a .chm, m_option11 also converts it and
                    ' compiles an .hxs from the generated .hxc in m_option1.
                    Select Case Ext.ToLower
                        Case ".chm"
                            HelpSoft.HtmlHelp.HelpWare.DeCompile(m_folderPath, m_option1)
                            If CBool(m_option11) Then
                                HelpSoft.HtmlHelp.HelpWare.ConversionChmFile(m_folderPath, m_option1)
                                help.CompileHxs(m_option1 & "\" & _
                                Path.GetFileNameWithoutExtension(m_folderPath) _
                                & ".hxc", m_option1)
                            End If

                        Case ".hxs"
                            HelpSoft.HtmlHelp.HelpWare.DeCompile(m_folderPath, m_option1)
                    End Select
                Case "Chm2Word", "tpChm2Word", "{tpChm2Word}", "{Chm2Word}"
                    Dim help As New HelpSoft.HtmlHelp.HelpWare
                    RemoveHandler HelpSoft.HtmlHelp.HelpWare.RecursionProcessed1, AddressOf EventOccur
                    AddHandler HelpSoft.HtmlHelp.HelpWare.RecursionProcessed1, AddressOf EventOccur
                    Dim Ext As String
                    Ext = Path.GetExtension(m_folderPath).ToLower
                    Dim fileDoc As String
                    Select Case Ext
                        Case ".chm", ".hxs"
                            HelpSoft.HtmlHelp.HelpWare.DeCompile(m_folderPath, m_option1)
                            RunExternalProgram("AfterDeCompile")
                            ' The library returns the path of the built document, or an empty
                            ' string on failure.
                            fileDoc = HelpSoft.HtmlHelp.HelpWare.Chm2Word(m_folderPath, m_option1, m_option3)
                            If fileDoc = "" Then
                                RaiseEvent RecursionProcessed1("Errors in Chm2Html ", 0, 0, EventType.eventError)
                                DirRecError = "Errors in Chm2Html: html file was not builded!"
                            ElseIf File.Exists(fileDoc) Then
                                ' Quoted so that a path with spaces stays one argument when it is
                                ' passed to Word.
                                fileDoc = """" & fileDoc & """"
                                If Projects.IsOpenWordFile Then Shell.Utils.ShowInWord(fileDoc)
                            End If
                    End Select
            End Select
            If HelpSoft.HtmlHelp.WordHtmlToHtmls.Bugs <> "" Then
                m_error &= HelpSoft.HtmlHelp.WordHtmlToHtmls.Bugs
            End If
            ' Recursion needs both the recursion flag and a folder root. A single-file run ends
            ' here.
            If Not m_recursion Then Exit Try
            If Not Directory.Exists(m_folderPath) Then Exit Try

            ' Uses the list taken before this folder's programs ran. Each nested call reads its
            ' root from m_folderPath.
            For Each subdir As String In subdirs
                m_folderPath = subdir
                RunDirectoryRecursion()
            Next
        Catch ex As Exception
            m_error &= "Thread abort in DirectoryRecursion.RunDirectoryRecursion " & vbCrLf & _
            "details :" & vbCrLf & vbCrLf & Logger.FixIt.ErrorDetails(ex)
            Exit Sub
        End Try
    End Sub
#End Region

#Region "StartProgram"
    ''' <summary>
    ''' Starts an existing file only when its extension is exactly ".exe", and reports it as a file
    ''' event.
    ''' </summary>
    Private Sub StartProgram(ByVal programPath As String)
        If Not File.Exists(programPath) Or _
        (Path.GetExtension(programPath) <> ".exe") Then Exit Sub
        Shell.Utils.ExecuteFile(programPath, Constants.WindowStyle.Hide)
        RaiseEvent RecursionProcessed1(programPath, 0, 0, EventType.file)
    End Sub
#End Region

#Region "Word2Html"
    ''' <summary>
    ''' Converts one Word document, or every *.doc* file found under a path that is not a file, to
    ''' HTML with a hidden Word instance. It collects Word's supporting files into
    ''' projectPath_tmp_css and returns the .htm path of the last document. projectPath is ByRef, so
    ''' a folder name derived here goes back to Word2Help.
    ''' </summary>
    Protected Overridable Function Word2Html(ByVal wordFileName As String, _
    ByVal isRecursion As Boolean, ByVal isCreateD2hFolder As Boolean, _
    ByVal isReplaceByLatName As Boolean, Optional ByRef projectPath As String = "") As String
        'There are the processing of Word files
        If wordFileName Is Nothing Then Return Nothing
        If wordFileName = "" Then Return Nothing
        ' HTML input needs no Word step and goes to HtmlNoWord instead.
        If File.Exists(wordFileName) Then
            If (Path.GetExtension(wordFileName).ToLower = ".htm") OrElse _
                (Path.GetExtension(wordFileName).ToLower = ".html") Then
                Return HtmlNoWord(wordFileName, isRecursion, isCreateD2hFolder, isReplaceByLatName, projectPath)
            End If
        End If
        Dim fileList As New ArrayList
        ' A path that is not an existing file is searched as a folder. The "*.doc*" pattern
        ' matches both .doc and .docx.
        If Not File.Exists(wordFileName) Then
            FilesAndDir.GetFilesListRecursion(wordFileName, fileList, isRecursion, "*.doc*", "")
        Else
            fileList.Add(wordFileName)
        End If
        Dim i As Int16
        Try
            wordApp = New Microsoft.Office.Interop.Word.Application()
            wordApp.Visible = False
            RaiseEvent RecursionProcessed1("Running ProgramBeforeWord2Html...", 0, 0, EventType.eventStartWordApplication)

        Catch ex As Exception
            ' A Word start failure is rethrown with the Errors text, so Errors must be set by this
            ' point.
            Throw New Exception(Errors.Word2Html_2 & vbCrLf & _
            "Error in в DirectoryEngine.Word2Html: CreateWord Application" _
            & vbCrLf & ex.Message)
        End Try
        Try
            For i = 0 To fileList.Count - 1
                ' An unlicensed run over the size limit shows the message, stops the worker and
                ' returns Nothing. The Finally below still quits Word.
                If (FilesAndDir.GetFileSize(fileList(i)) > 524288) AndAlso (Not m_isLicensed) Then
                    MsgBox(Strings.WordOpened1, MsgBoxStyle.Critical, "ERROR!")
                    m_error = Strings.WordOpened1
                    StopRecursion()
                    Return Nothing
                End If
                wordApp.Documents.Open(fileList(i), [ReadOnly]:=True)
                ' For example, C:\Docs\A&B.doc gives C:\Docs\A&B.htm and the supporting folder
                ' C:\Docs\A&B_files. With transliteration, the file name first passes through
                ' RusToLat.
                Dim newName As String = Path.ChangeExtension(Path.GetFileName(fileList(i)), ".htm")
                If isReplaceByLatName Then
                    wordFileName = Path.GetDirectoryName(fileList(i)) & "\" & _
                    BorlasRetail.Common.Helper.Strings.RusToLat(newName, False)
                Else
                    wordFileName = Path.GetDirectoryName(fileList(i)) & "\" & newName
                End If
                Dim DirFilePath As String = Path.GetDirectoryName(wordFileName) & _
                    "\" & Path.GetFileNameWithoutExtension(wordFileName) & "_files"
                ' An old supporting folder is deleted so that stale files are not copied with the
                ' new ones.
                If Directory.Exists(DirFilePath) Then
                    FilesAndDir.DeleteDir(DirFilePath, True)
                End If
                If isCreateD2hFolder Then
                    'name D2H folder
                    If projectPath = "" Then
                        projectPath = Path.GetDirectoryName(wordFileName) & _
                        "\" & Path.GetFileNameWithoutExtension(wordFileName).Replace("&", "And") & "_Word2Help"
                    End If
                    'create Files directory
                    If Not FilesAndDir.CreateDir(projectPath, "") Then
                        Throw New Exception(Errors.Word2Html_1)
                    End If
                End If
                ' The first save is full HTML. Its supporting files are copied to the temporary
                ' folder before the filtered save overwrites the same .htm.
                wordApp.ActiveDocument.SaveAs(wordFileName, wdFormatHTML _
                 , False, "", True, "", False _
                     , False, False, False, False)

                If Directory.Exists(DirFilePath) Then
                    ' With an empty projectPath, the target becomes the relative folder
                    ' "_tmp_css".
                    FilesAndDir.CopyDirRecurse(DirFilePath, _
                     projectPath.Trim("\"c) & "_tmp_css", ".*", True)
                End If
                ' The folder is emptied so that the filtered save writes its own supporting files,
                ' which are then copied over the first set.
                If Directory.Exists(DirFilePath) Then
                    FilesAndDir.DeleteDir(DirFilePath, True)
                End If
                If Not wordApp Is Nothing Then
                    wordApp.ActiveDocument.SaveAs(wordFileName, _
                        wdFormatFilteredHTML _
                        , Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing _
                         , Type.Missing, Type.Missing, Type.Missing, Type.Missing _
                     , Type.Missing, Type.Missing, Type.Missing, Type.Missing)
                End If
                If Directory.Exists(DirFilePath) Then
                    FilesAndDir.CopyDirRecurse(DirFilePath, _
                     projectPath.Trim("\"c) & "_tmp_css", ".*", True)
                End If
                ' Supporting files that Word writes under a ".files" suffix are gathered too.
                DirFilePath = Path.GetDirectoryName(wordFileName) & _
                    "\" & Path.GetFileNameWithoutExtension(wordFileName) & ".files"
                If Directory.Exists(DirFilePath) Then
                    FilesAndDir.CopyDirRecurse(DirFilePath, _
                     projectPath.Trim("\"c) & "_tmp_css", ".*", True)
                End If
                If (FilesAndDir.GetFileSize(fileList(i)) > 524288) AndAlso (Not m_isLicensed) Then
                    m_error = Strings.WordOpened1
                    Return Nothing
                End If
            Next
            ' For a folder this is only the last document's path. With no documents found, the
            ' loop is skipped and the input path is returned unchanged.
            Return wordFileName
        Catch ex As Exception
            Throw New Exception("Error in DirectoryRecursion.Word2Html" & vbCrLf & _
            "details : " & vbCrLf & "wordFileName = " & wordFileName.ToString & vbCrLf & _
            vbCrLf & Logger.FixIt.ErrorDetails(ex))

        Finally
            ' Word is quitted on every exit path: normal, early Return or exception.
            If Not wordApp Is Nothing Then
                wordApp.Quit()
                wordApp = Nothing
            End If
        End Try
    End Function
#End Region

#Region "HtmlNoWord"
    ''' <summary>
    ''' Handles input that is already HTML. It applies the unlicensed size limit, creates the
    ''' project folder by the same naming rule as Word2Html, and returns the path unchanged.
    ''' </summary>
    Protected Overridable Function HtmlNoWord(ByVal htmlFileName As String, _
        ByVal isRecursion As Boolean, ByVal isCreateD2hFolder As Boolean, _
        ByVal isReplaceByLatName As Boolean, Optional ByRef projectPath As String = "") As String
        If File.Exists(htmlFileName) Then
            If (Path.GetExtension(htmlFileName) = ".htm") OrElse _
                (Path.GetExtension(htmlFileName).ToLower = ".html") Then
                If (FilesAndDir.GetFileSize(htmlFileName) > 24288) AndAlso _
                    (Not m_isLicensed) Then
                    MsgBox(Strings.WordOpened2, MsgBoxStyle.Critical, "ERROR!")
                    m_error = Strings.WordOpened1
                    StopRecursion()
                    Return Nothing
                End If
            End If
        End If

        ' Same default as Word2Html: <folder>\<name with "&" as "And">_Word2Help, filled into the
        ' caller's ByRef projectPath.
        If isCreateD2hFolder Then
            'name D2H folder
            If projectPath = "" Then
                projectPath = Path.GetDirectoryName(htmlFileName) & _
                "\" & Path.GetFileNameWithoutExtension(htmlFileName).Replace("&", "And") & "_Word2Help"
            End If
            'create Files directory
            If Not FilesAndDir.CreateDir(projectPath, "") Then
                Throw New Exception(Errors.Word2Html_1)
            End If
        End If
        Return htmlFileName
    End Function
#End Region

#Region "Word2Chm"
    ''' <summary>
    ''' Full document-to-help pipeline. It converts with Word2Html, splits the HTML into pages,
    ''' moves the header and its images into _css, applies the chosen stylesheet and builds with
    ''' Dir2Chm. Hook programs run between stages, and failures are rethrown with the arguments.
    ''' </summary>
    Protected Overridable Sub Word2Help(ByVal wordFileName As String, ByVal projectPath As String, _
                                        ByVal lang As String, ByVal numberHeaders As Byte, _
                                        ByVal folderName As String, ByVal title As String, _
                                        ByVal filter As String, ByVal chmHxs As Byte, _
                                        Optional ByVal isLoadHelp As Boolean = False, _
                                        Optional ByVal cssFile As String = "Word")
        ' Header or footer being on in the project settings becomes Dir2Chm's internal navigation
        ' flag.
        Dim isHeaderFooter As Boolean = Projects.HeaderOn
        If Not isHeaderFooter Then isHeaderFooter = Projects.FooterOn
        Try
            ' The hook runs before the existence check, so it runs even for a missing file.
            RunExternalProgram("ProgramBeforeWord2Html")
            If Not File.Exists(wordFileName) Then
                Throw New Exception(wordFileName & " Not exists!")
            End If

            ' Word is searched by window title because a document already open in Word blocks the
            ' conversion. The first check uses the title without the extension.
            Dim enumWindows As New Api.EnumWnd
            Dim hWndWord As IntPtr = enumWindows.FindWindow( _
                Path.GetFileNameWithoutExtension(wordFileName) & _
                " - Microsoft Word")
            If hWndWord.ToString <> "0" Then
                MsgBox(Strings.isKillWord, MsgBoxStyle.Critical, _
                        Path.GetFileName(wordFileName) & Strings.WordOpened)
                Exit Sub
            End If
            ' Other title forms are tried in turn: with the extension, in compatibility mode, and
            ' under the shorter "- Word" suffix. A match aborts the conversion with a message.
            hWndWord = enumWindows.FindWindow(Path.GetFileName(wordFileName) & _
                " - Microsoft Word")
            If hWndWord.ToString = "0" Then
                hWndWord = enumWindows.FindWindow( _
                    Path.GetFileNameWithoutExtension(wordFileName) & _
                    " [Compatibility Mode] - Microsoft Word")
            End If
            If hWndWord.ToString = "0" Then
                hWndWord = enumWindows.FindWindow( _
                Path.GetFileNameWithoutExtension(wordFileName) & " - Word")
            End If
            If hWndWord.ToString <> "0" Then
                MsgBox(Strings.isKillWord, MsgBoxStyle.Critical, _
                Path.GetFileName(wordFileName) & Strings.WordOpened)
                Exit Sub
            End If

            If title = "" Then
                title = Path.GetFileNameWithoutExtension(wordFileName)
            End If

            RaiseEvent RecursionProcessed1("Running Word2Html...", 0, 0, EventType.threadStart)
            ' Always creates the project folder and transliterates the name. projectPath comes
            ' back filled when it was empty.
            Dim htmlFileName As String = Word2Html(wordFileName, False, _
            True, True, projectPath)
            RaiseEvent RecursionProcessed1("Word2Html: " & Now.ToLongTimeString & " " & _
               "мс." & Now.Millisecond & " завершилась", 0, 0, EventType.eventInfo)

            RaiseEvent RecursionProcessed1("Running ProgramAfterWord2Html...", 0, 0, EventType.threadStart)
            RunExternalProgram("ProgramAfterWord2Html")

            RaiseEvent RecursionProcessed1("Running Html2Htmls...", 0, 0, EventType.threadStart)
            ' The page splitter reads its regular expressions from Regex.lst in the application
            ' base directory.
            With New HelpSoft.HtmlHelp.WordHtmlToHtmls(projectPath, Common.applDomain.BaseDirectory & "\Regex.lst", Projects, Projects.FileFolder)
                RemoveHandler HelpSoft.HtmlHelp.WordHtmlToHtmls.RecursionProcessed1, AddressOf EventOccur
                AddHandler HelpSoft.HtmlHelp.WordHtmlToHtmls.RecursionProcessed1, AddressOf EventOccur
                .Split(htmlFileName, numberHeaders, folderName)
                RaiseEvent RecursionProcessed1("    Html2Htmls: " & Now.ToLongTimeString & " " & _
                    "мс." & Now.Millisecond & " завершилась", 0, 0, EventType.eventInfo)
            End With


            RaiseEvent RecursionProcessed1("Running ProgramAfterHtml2Htmls...", 0, 0, EventType.threadStart)
            RunExternalProgram("ProgramAfterHtml2Htmls")

            'Копируем картинки из заголовка
            Dim headerRefs() As String
            ' Collects the URLs of CSS background images, src/background attributes and href
            ' attributes from the header page that Word saved with the document.
            headerRefs = BorlasRetail.Common.Text.HtmlHelper.GetRefFromHtml(projectPath & "_tmp_css\header.htm", _
                                BorlasRetail.Common.Text.HtmlHelper.HrefType.attribute, _
                                "background-image:\surl\('(.*?)'\)|\s(src|background)\s*=\s*(.*?(\n|""\s|'\s|>|\sheight=|\swidth=|\sstyle=|sborder=))|\s(href)\s*=\s*(.*?(\#|"".*?""|""\s|'\s|>|\sh|\sw))")
            Dim ii As Int32
            For ii = 0 To headerRefs.Length - 1
                ' Only .jpg, .gif and .png references are copied, and the extension match is
                ' case-sensitive.
                If (Path.GetExtension(headerRefs(ii)) = ".jpg") OrElse _
                    (Path.GetExtension(headerRefs(ii)) = ".gif") OrElse _
                    (Path.GetExtension(headerRefs(ii)) = ".png") Then
                    FilesAndDir.CopyFile(projectPath & "_tmp_css\" _
                    & Path.GetFileName(headerRefs(ii)), projectPath & "\_css\" _
                     & Path.GetFileName(headerRefs(ii)), False)
                End If
            Next
            FilesAndDir.CopyFile(projectPath & "_tmp_css\header.htm", projectPath & "\_css\header.htm", False)
            ' The temporary folder is deleted only after the header and its images are copied into
            ' _css.
            FilesAndDir.DeleteDir(projectPath & "_tmp_css", True)
            ' When the splitter reported bugs, the build is skipped. RunDirectoryRecursion picks
            ' the text up into m_error after this file.
            If HelpSoft.HtmlHelp.WordHtmlToHtmls.Bugs <> "" Then
                Exit Sub
            End If

            ' "Word" keeps Word's own styles. The two named built-in styles write an embedded
            ' stylesheet, and any other value is treated as a path to a CSS file to copy.
            Select Case cssFile
                Case "Word", "word"
                Case "OneClickHelp"
                    ' A chmHxs of 5 selects the H3 variant of the embedded stylesheet.
                    If chmHxs = 5 Then
                        Dim res As Object = FilesAndDir.GetEmbeddedResource(Reflection.Assembly.GetExecutingAssembly.Location, "_styleH3.css", Nothing)
                        FilesAndDir.WriteFile(projectPath & "\_css\_style.css", res.ToString, "")
                    Else
                        Dim res As Object = FilesAndDir.GetEmbeddedResource(Reflection.Assembly.GetExecutingAssembly.Location, "_style.css", Nothing)
                        FilesAndDir.WriteFile(projectPath & "\_css\_style.css", res.ToString, "")
                    End If

                Case "OneClickHelp & Navigation"
                    If chmHxs = 5 Then
                        Dim res As Object = FilesAndDir.GetEmbeddedResource(Reflection.Assembly.GetExecutingAssembly.Location, "_styleH3.css", Nothing)
                        FilesAndDir.WriteFile(projectPath & "\_css\_style.css", res.ToString, "")
                    Else
                        Dim res As Object = FilesAndDir.GetEmbeddedResource(Reflection.Assembly.GetExecutingAssembly.Location, "_style.css", Nothing)
                        FilesAndDir.WriteFile(projectPath & "\_css\_style.css", res.ToString, "")
                    End If
                    ' The navigation variant also saves the current settings back to the project
                    ' file.
                    Dim frmConf As New OneClickHelp.Configuration.frmPropertyGrid(m_ProjectFile)
                    frmConf.SaveConfiguration(Projects)
                    frmConf.Dispose()

                Case Else
                    If File.Exists(cssFile) Then
                        FilesAndDir.CopyFile(cssFile, projectPath & "\_css\_style.css", True)

                    End If

            End Select


            ' The help file takes the converted document's name, and the styles folder is the _css
            ' just filled.
            Dir2Chm(title, projectPath, lang, folderName, _
            projectPath & "\_css", chmHxs, filter, isLoadHelp, _
            Path.GetFileNameWithoutExtension(htmlFileName), _
            isHeaderFooter)
            FilesAndDir.FileDelete(projectPath & "\Regex.txt", "")
            Dim helpLicense As HelpSoft.HtmlHelp.License
            helpLicense = New HelpSoft.HtmlHelp.License
            helpLicense.IsShowReqLicense = False
            ' The license is checked after the build. When it is not valid, a licenseIsNotValid
            ' event is raised and the worker is stopped.
            If Not helpLicense.IsLicenseValid() Then
                MsgBox(helpLicense.licenseInfo, MsgBoxStyle.OkOnly, Nothing)
                RaiseEvent RecursionProcessed1("License is'n valid!", 0, 0, EventType.licenseIsNotValid)
                StopRecursion()
                Stop
            End If
            helpLicense = Nothing
        Catch ex As Exception
            Throw New Exception("Error in DirectoryRecursion.Word2Chm " & vbCrLf & _
            "details : " & vbCrLf & "wordFileName = " & _
            wordFileName.ToString & vbCrLf & _
            "projectPath  = " & projectPath.ToString & vbCrLf & _
            "lang  = " & lang.ToString & vbCrLf & _
            "numberHeaders  = " & numberHeaders.ToString & vbCrLf & _
            "folderName = " & folderName.ToString & vbCrLf & _
            vbCrLf & Logger.FixIt.ErrorDetails(ex))
        End Try
    End Sub
#End Region

#Region "RunExternalProgram"
    ''' <summary>
    ''' Runs the hook program that the project settings name for a stage and waits for it to finish.
    ''' An unknown stage name or a missing file runs nothing.
    ''' </summary>
    Private Sub RunExternalProgram(ByVal programName As String)
        process = New Shell.Utils
        Dim programPath As String = ""
        Try
            Select Case programName
                Case "ProgramBeforeWord2Html"
                    programPath = Projects.ProgramBeforeWord2Html
                Case "ProgramAfterWord2Html"
                    programPath = Projects.ProgramAfterWord2Html
                Case "ProgramAfterHtml2Htmls"
                    programPath = Projects.ProgramAfterHtml2Htmls
                Case "ProgramAfterBackHome"
                    programPath = Projects.ProgramAfterBackHome
                Case "ProgramAfterBuildChmFiles"
                    programPath = Projects.ProgramAfterBuildChmFiles
                Case "ProgramAfterChmCompilation"
                    programPath = Projects.ProgramAfterChmCompilation
                Case "AfterDeCompile"
                    programPath = Projects.ProgramAfterDeCompile
            End Select

            If (programPath Is Nothing) OrElse Not File.Exists(programPath) Then Exit Try
            RaiseEvent RecursionProcessed1("    Start of external programm: " & programPath & " " & _
            Now.ToLongTimeString & " мс." & Now.Millisecond, 0, 0, EventType.eventInfo)
            ' The field process holds the runner during the wait so that StopRecursion can kill
            ' the program.
            process.StartAppAndWait(programPath, "", Constants.WindowStyle.NormalFocus, False)
            RaiseEvent RecursionProcessed1("    End of external programm: " & programPath & " " & _
            Now.ToLongTimeString & " мс." & Now.Millisecond, 0, 0, EventType.eventInfo)

        Catch ex As Exception
            Throw New Exception("Eror in DirectoryRecursion.RunExternalProgram " & vbCrLf & _
            "details : " & vbCrLf & "programName = " & _
            programName.ToString & vbCrLf & _
            Logger.FixIt.ErrorDetails(ex))
        Finally
            ' Cleared on every exit so that StopRecursion does not try to kill a finished program.
            process = Nothing
        End Try
    End Sub
#End Region

#Region "Dir2Chm"
    ''' <summary>
    ''' Builds a help project from a folder of HTML pages. It adds navigation pages, writes the
    ''' project files, compiles when chmHxs is 0 or 2, and can open the result. The compiler's error
    ''' text is thrown only at the end, after the hooks and viewer have run.
    ''' </summary>
    Protected Overridable Sub Dir2Chm(ByVal title As String, ByVal projectPath As String, _
                                      ByVal lang As String, ByVal folderName As String, ByVal cssPath As String, _
                                      ByVal chmHxs As Byte, ByVal filter As String, _
                                      Optional ByVal isLoadHelp As Boolean = False, _
                                      Optional ByVal chmFileName As String = "", _
                                      Optional ByVal isInternalNavigation As Boolean = False)
        'Procedure builds html files with picture Back & Next from htm or html files in  folder
        Try
            If Not Directory.Exists(projectPath) Then
                Throw New Exception(projectPath & " Not exists!")
            End If
            ' From here on the path returned by the library is used in place of the one passed in.
            projectPath = HelpSoft.HtmlHelp.HelpWare.GetHtmlSafeLastFolderName(projectPath)
            ' A missing styles folder is replaced by <project>\_css, which is created.
            If Not Directory.Exists(cssPath) Then
                cssPath = projectPath & "\_css"
                FilesAndDir.CreateDir(cssPath, "")
            End If
            ' hh viewers whose title matches are closed before building, and again before the
            ' result is opened.
            Shell.Utils.KillProcess("hh", title, 2000, True)
            Dim helpware As New HelpSoft.HtmlHelp.BackHomeNext(isInternalNavigation, Projects, Projects.FileFolder)

            RemoveHandler HelpSoft.HtmlHelp.BackHomeNext.RecursionProcessed1, AddressOf EventOccur
            AddHandler HelpSoft.HtmlHelp.BackHomeNext.RecursionProcessed1, AddressOf EventOccur

            helpware.BackHomeNextMain(projectPath, cssPath, folderName, filter)
            RaiseEvent RecursionProcessed1("NextPrev: " & Now.ToLongTimeString & " ms." & Now.Millisecond & " finished", 0, 0, EventType.eventInfo)
            helpware.Dispose()
            helpware = Nothing
            RaiseEvent RecursionProcessed1("Running ProgramAfterBackHomeNext...", 0, 0, EventType.threadStart)
            RunExternalProgram("ProgramAfterBackHome")
            ' Title and help file name default to the project folder's last name.
            If title = "" Then
                title = Path.GetFileNameWithoutExtension(projectPath)
            End If
            If chmFileName = "" Then
                chmFileName = Path.GetFileNameWithoutExtension(projectPath)
            End If

            Dim help As New HelpSoft.HtmlHelp.HelpWare(projectPath, chmFileName, "", "", _
                                                        title, lang, filter, Projects.startPages, Projects)

            RemoveHandler HelpSoft.HtmlHelp.HelpWare.RecursionProcessed1, AddressOf EventOccur
            AddHandler HelpSoft.HtmlHelp.HelpWare.RecursionProcessed1, AddressOf EventOccur

            ' Only a Dir2Chm run starts _FolderName.txt fresh. Word2Help runs keep appending to
            ' it.
            If m_programName = "Dir2Chm" Then
                FilesAndDir.FileDelete(HelpSoft.HtmlHelp.Common.m_projectPath & "\_FolderName.txt", "")
            End If

            ' Appends the text that FileToString reads from folderName as UTF-8.
            FilesAndDir.AppendToFile(HelpSoft.HtmlHelp.Common.m_projectPath & "\_FolderName.txt", FilesAndDir.FileToString(folderName, System.Text.Encoding.UTF8) & vbCrLf)

            help.BuildChmFiles(chmHxs)
            RaiseEvent RecursionProcessed1("BuildChmFiles: " & Now.ToLongTimeString & " мс." & Now.Millisecond & " завершилась", 0, 0, EventType.eventInfo)

            RaiseEvent RecursionProcessed1("Running ProgramAfterBuildChmFiles...", 0, 0, EventType.eventInfo)
            RunExternalProgram("ProgramAfterBuildChmFiles")
            ' For HTML output with isLoadHelp, index.html is opened and the method returns before
            ' compiling. Without isLoadHelp, it continues to the compile step.
            If Projects.TypeCompiledHelp = "HTML" Then
                If isLoadHelp Then Shell.Utils.RunAppWait(projectPath & "\index.html", "", Constants.WindowStyle.Hide, False) : Exit Sub
            End If
            ' Cleared so the check at the end sees only errors from this compile.
            HelpSoft.HtmlHelp.HelpWare.errMessage = ""
            If chmHxs = 0 OrElse chmHxs = 2 Then
                help.CompileChm(projectPath & "\" & chmFileName & ".hhp")
            End If
            RaiseEvent RecursionProcessed1("ChmCompilation: " & Now.ToLongTimeString & " мс." & Now.Millisecond & " завершилась", 0, 0, EventType.eventInfo)
            help = Nothing
            RunExternalProgram("ProgramAfterChmCompilation")
            If isLoadHelp Then
                Shell.Utils.KillProcess("hh", title, 2000, True)
                Dim h As New Api.Helper
                ' Values 0, 1 and 2 open the .chm, the .hxs, or both, by short DOS path. Other
                ' values open nothing.
                Select Case chmHxs
                    Case 0 'chm
                        Shell.Utils.RunAppWait(h.GetDosPath(projectPath & "\" & chmFileName & ".chm"), "", Constants.WindowStyle.Hide, False)
                    Case 1 'Hxs
                        Shell.Utils.RunAppWait(h.GetDosPath(projectPath & "\" & chmFileName & ".hxs"), "", Constants.WindowStyle.Hide, False)
                    Case 2 'chm & hxs
                        Shell.Utils.RunAppWait(h.GetDosPath(projectPath & "\" & chmFileName & ".chm"), "", Constants.WindowStyle.Hide, False)
                        Shell.Utils.RunAppWait(h.GetDosPath(projectPath & "\" & chmFileName & ".hxs"), "", Constants.WindowStyle.Hide, False)
                End Select
            End If
            If HelpSoft.HtmlHelp.HelpWare.errMessage <> "" Then Throw New Exception(HelpSoft.HtmlHelp.HelpWare.errMessage)
        Catch ex As Exception
            Throw New Exception("Errors in DirectoryRecursion.Dir2Chm " & vbCrLf & _
            "details : " & vbCrLf & "title  = " & title.ToString & vbCrLf & _
            "projectPath = " & projectPath.ToString & vbCrLf & _
            "lang = " & lang.ToString & vbCrLf & _
            "folderName  = " & folderName.ToString & vbCrLf & _
            vbCrLf & Logger.FixIt.ErrorDetails(ex))
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Relays a library event as this class's RecursionProcessed1. It runs on the thread that
    ''' raised it, which in threaded runs is the worker, so subscribers that touch the UI must
    ''' marshal to the UI thread.
    ''' </summary>
    Private Sub EventOccur(ByVal message As String, ByVal countFiles As String, ByVal countFolders As Integer, ByVal type As HelpSoft.HtmlHelp.Common.EventType)
        RaiseEvent RecursionProcessed1(message, countFiles, countFolders, type)
    End Sub
End Class
