' Answers, with xdotool under Xvfb, the dialogs that the code under test opens. Tests share one
' display, so they do not run in parallel.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Dialogs
    ''' <summary>
    ''' For each reply, one after another: waits up to 20 seconds for a visible window with that
    ''' title, types the text and presses the key. The task's result tells whether every window came.
    ''' </summary>
    Public Function Answer(ParamArray replies As (Title As String, Text As String, Key As String)()) As Task(Of Boolean)
        Return Task.Run(Function()
                            For Each reply In replies
                                Dim window As String = Nothing
                                Dim waited As Stopwatch = Stopwatch.StartNew
                                Dim search As String = "search --onlyvisible --name ""^" & reply.Title & "$"""
                                Do While window Is Nothing AndAlso waited.Elapsed.TotalSeconds < 20
                                    Threading.Thread.Sleep(100)
                                    window = Xdotool(search).Split(CChar(vbLf)).FirstOrDefault(Function(w) w <> "")
                                Loop
                                If window Is Nothing Then Return False
                                ' A window that has just appeared may not take keys yet.
                                Threading.Thread.Sleep(500)
                                Xdotool("windowactivate --sync " & window)
                                If reply.Text <> "" Then Xdotool("type --delay 20 """ & reply.Text & """")
                                Xdotool("key " & reply.Key)
                                ' Waits a while for the window to go, so that the next reply does not find it.
                                For i As Integer = 1 To 50
                                    If Not Xdotool(search).Contains(window) Then Exit For
                                    Threading.Thread.Sleep(100)
                                Next
                            Next
                            Return True
                        End Function)
    End Function

    Private Function Xdotool(arguments As String) As String
        Using proc As Process = Process.Start(New ProcessStartInfo("timeout", "20 xdotool " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = proc.StandardOutput.ReadToEnd
            proc.WaitForExit()
            Return output.Trim
        End Using
    End Function
End Module
