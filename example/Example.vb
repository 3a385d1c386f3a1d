''' <summary>
''' The start: runs one program of the engine on a file or folder, as the tool's window does, and
''' prints each event. Ctrl+C stops the run. Having no one to click them, it closes the engine's
''' message boxes and prints their captions.
''' Example program path filter recursion projectFile [option1 ... option11]
''' </summary>
Public Module Example
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 5 Then
            Console.WriteLine("Example <program> <path> <filter> <recursion> <projectFile> [option1 ... option11]")
            Return 1
        End If
        Dim options(10) As String
        For i As Integer = 0 To 10
            options(i) = If(args.Length > i + 5, args(i + 5), "")
        Next
        Dim engine As New DirectoryEngine(args(1), args(2), args(2) <> "", CBool(args(3)), args(4))
        engine.Strings = New StringsEn
        AddHandler DirectoryEngine.RecursionProcessed1, _
            Sub(message As String, countFiles As String, countFolders As Integer, type As DirectoryEngine.EventType) _
                Console.WriteLine(type.ToString() & ": " & message)
        AddHandler Console.CancelKeyPress, Sub(sender As Object, e As ConsoleCancelEventArgs)
                                               e.Cancel = True
                                               engine.StopRecursion()
                                           End Sub
        CloseMessageBoxes(Sub(caption As String) Console.WriteLine("message box: " & caption))
        engine.StartRecursion(args(0), options(0), options(1), options(2), options(3), options(4), options(5), _
            options(6), options(7), options(8), options(9), options(10))
        Return 0
    End Function

    ''' <summary>Closes, from a background thread, each message box that opens, and tells its caption.</summary>
    Public Sub CloseMessageBoxes(ByVal closed As Action(Of String))
        Dim watcher As New Threading.Thread(
            Sub()
                Do
                    Threading.Thread.Sleep(100)
                    Try
                        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().FullName.Contains("MessageBox")).ToList()
                            closed(box.Text)
                            box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
                        Next
                    Catch ex As InvalidOperationException
                        ' The list of forms changed while it was read: read it again.
                    End Try
                Loop
            End Sub)
        watcher.IsBackground = True
        watcher.Start()
    End Sub
End Module
