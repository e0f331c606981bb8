' Runs the configured command once for each file through the command interpreter named by COMSPEC.
' The file path is either appended to the template or substituted for each %1, quoted according to
' cmd.exe's rules. Standard output and standard error are drained on two helper threads while the
' process runs. Afterwards, any error text is always logged, and output is logged only when the
' options enable capture.
Imports Telvetia.UAC.Plugin
Imports System.IO
Imports System.Threading

Partial Public Class ExternalCommand
    Friend Class ECPlugin
        Inherits Telvetia.UAC.Plugin.Plugin

        Private Shared Sub Run(ByVal line As String, ByRef output As String, ByRef errors As String)

            Dim proc As System.Diagnostics.Process = New System.Diagnostics.Process

            proc.StartInfo.FileName = System.Environment.GetEnvironmentVariable("COMSPEC")
            ' /c makes the interpreter run the line and then exit, which lets WaitForExit return.
            proc.StartInfo.Arguments = "/c " + line
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.RedirectStandardError = True
            proc.StartInfo.RedirectStandardInput = True
            proc.StartInfo.RedirectStandardOutput = True
            proc.StartInfo.CreateNoWindow = True
            Try
                proc.Start()

                ' Closing stdin right away means a command that asks for input sees end of input
                ' instead of waiting.
                proc.StandardInput.Close()
                Dim stderr As StreamReader = proc.StandardError
                Dim stdout As StreamReader = proc.StandardOutput

                ''''''''''''''''
                ' BIG. MAJOR NOTE
                ' It is possible that the OS IO buffer is full

                ' so we must read stdout & stderr asynchronously

                Dim reader2 As New ThreadReader
                Dim thread2 As New Thread(AddressOf reader2.Read)
                ' The reader field is assigned before Start, so Read never sees it unset.
                reader2.reader = stdout
                thread2.Start()

                Dim reader1 As New ThreadReader
                Dim thread1 As New Thread(AddressOf reader1.Read)
                reader1.reader = stderr
                thread1.Start()
                ' Make sure that the process terminates
                proc.WaitForExit()
                Dim itry As Integer
                ' After the process exits, the readers get up to 10 × 100 ms, about one second, to
                ' finish. A reader still running after that is aborted, and its result stays
                ' Nothing.
                itry = 10
                While (((thread2.IsAlive) Or (thread1.IsAlive)) And itry > 0)
                    Thread.Sleep(100)
                    itry -= 1
                End While
                If thread2.IsAlive Then thread2.Abort()
                If thread1.IsAlive Then thread1.Abort()

                output = reader2.result

                errors = reader1.result
            Catch ex As Exception
                Throw ex
            Finally
                ' Close releases the process handle whether or not the run succeeded.
                proc.Close()
            End Try

        End Sub

        Protected Overrides Sub ProcessFile(ByVal file As String)
            Dim cmd As String
            Dim opts As ECOptions
            ' Options is narrowed to ECOptions, so an options object of another type would fail
            ' here.
            opts = MyBase.Options
            Dim errs As String
            Dim t As String = opts.cmd
            ' These characters make cmd.exe split or interpret an unquoted argument, so a path
            ' containing any of them is wrapped in quotes.
            Dim special() As Char = " &|<>^(),;=%".ToCharArray()
            Dim i As Integer = t.IndexOf("%1")
            If i < 0 Then
                ' Example: with the template "notepad", C:\a.txt gives notepad C:\a.txt, while
                ' C:\My Docs\a.txt gives notepad "C:\My Docs\a.txt".
                cmd = t + " " & IIf(file.IndexOfAny(special) < 0, file, """" + EscapeInQuotes(file) + """")
            Else
                ' Substitute every %1, following the quoting state of cmd.exe
                Dim sb As New System.Text.StringBuilder
                ' This flag tracks whether the scan is inside a double-quoted span of the
                ' template; there the path is inserted without quotes of its own, because the
                ' template already supplies them.
                Dim quoted As Boolean = False
                Dim k As Integer = 0
                While k < t.Length
                    Dim c As Char = t(k)
                    ' Example: the template copy "%1" D:\x with the file C:\50%\a b.txt becomes
                    ' copy "C:\50"^%"\a b.txt" D:\x.
                    If c = "%"c AndAlso k + 1 < t.Length AndAlso t(k + 1) = "1"c Then
                        If quoted Then
                            sb.Append(EscapeInQuotes(file))
                        ElseIf file.IndexOfAny(special) < 0 Then
                            sb.Append(file)
                        Else
                            sb.Append("""" + EscapeInQuotes(file) + """")
                        End If
                        k += 2
                        Continue While
                    End If
                    If c = """"c Then
                        quoted = Not quoted
                    ElseIf c = "^"c AndAlso Not quoted AndAlso k + 1 < t.Length Then
                        sb.Append(c)
                        sb.Append(t(k + 1))
                        k += 2
                        Continue While
                    End If
                    sb.Append(c)
                    k += 1
                End While
                cmd = sb.ToString()
            End If
            Dim result As String
            Run(cmd, result, errs)
            ' VB string comparison treats Nothing as equal to "", so an aborted reader's Nothing
            ' result is simply not logged.
            If errs <> "" Then
                Log("error", errs)
            End If
            If opts.capturelog And result <> "" Then
                Log("output", result)
            End If
        End Sub
        ' Text placed inside a quoted region of a cmd.exe line; a percent sign
        ' is emitted outside the quotes with a caret so it is not expanded
        Private Shared Function EscapeInQuotes(ByVal value As String) As String
            ' Example: 50% becomes 50"^%", which closes the quotes, escapes the percent sign and
            ' reopens the quotes.
            Return value.Replace("%", """^%""")
        End Function
        ''' <summary>
        ''' One instance serves each stream: the worker thread writes result, and Run reads it only
        ''' after the thread has ended or been aborted.
        ''' </summary>
        Private Class ThreadReader
            Public result As String
            Public reader As StreamReader
            Public Sub Read()
                result = reader.ReadToEnd()
            End Sub
        End Class
        Public Sub New(ByVal opt As Options)
            MyBase.New(opt)

        End Sub
    End Class
End Class
