' The program's entry point. ParseArguments first turns the command line into module-level fields.
' Main then loads or creates a Workspace and applies the log file, plug-in id and extra files.
' With the run switch it processes the files without any UI and returns. Otherwise it shows the
' App form modally and offers to reopen it if it throws.
Imports System.Windows.Forms

Module StartApp
    ''' <summary>
    ''' Stays Nothing until an "a" switch appears. Main uses Nothing to skip adding extra files.
    ''' </summary>
    Private extrafiles As ArrayList
    Private workspaceFileName As String = String.Empty
    Private logfileName As String = String.Empty
    Private logfile As Boolean = False
    Private runIt As Boolean = False
    Private pluginId As String = String.Empty

    ''' <summary>
    ''' Either '-' or '/' marks a switch, and an empty string is never one.
    ''' </summary>
    Public Function IsSwitch(ByVal s As String) As Boolean
        If s.Length > 0 AndAlso ((s.Chars(0) = "-"c) Or (s.Chars(0) = "/"c)) Then Return True
        Return False
    End Function

    Sub ParseArguments(ByVal args() As String)
        Dim i As Integer = 0
        If args.Length = 0 Then Exit Sub
        ' Only the first argument can be the workspace path. Later arguments that no switch
        ' consumes are ignored.
        If Not IsSwitch(args(i)) Then
            workspaceFileName = args(i)
            i += 1
        End If
        While i < args.Length
            ' Only two-character switches match, case-insensitively: "-R" and "/r" work, but
            ' "-run" is skipped.
            If IsSwitch(args(i)) AndAlso args(i).Length = 2 Then
                Select Case args(i).ToLower.Chars(1)
                    Case "r"c
                        runIt = True
                    Case "p"c
                        ' The next argument is taken as the plug-in id even if it looks like a
                        ' switch. A trailing "-p" alone does nothing.
                        If args.Length > i + 1 Then
                            i += 1
                            pluginId = args(i)
                        End If
                    Case "l"c
                        logfile = True
                        ' The log file name is optional. The next argument is consumed only when
                        ' it is not a switch.
                        If args.Length > i + 1 Then
                            If Not IsSwitch(args(i + 1)) Then
                                i += 1
                                logfileName = args(i)
                            End If
                        End If
                    Case "a"c
                        If IsNothing(extrafiles) Then extrafiles = New ArrayList
                        ' Collects every following non-switch argument. For "-a x.txt y.txt -r",
                        ' two files are added, and "-r" is left for the outer loop.
                        While args.Length > i + 1
                            If IsSwitch(args(i + 1)) Then Exit While
                            i += 1
                            extrafiles.Add(args(i))
                        End While
                End Select
            End If
            ' Moves past the switch, or past the last value it consumed.
            i += 1
        End While
    End Sub
    <STAThread()> _
    Sub Main(ByVal args() As String)
        Dim doc As Workspace
        ParseArguments(args)
        If workspaceFileName <> "" Then
            doc = Workspace.LoadFromFile(workspaceFileName)
        Else
            doc = New Workspace
        End If
        If logfile Then
            If logfileName = "" Then
                If workspaceFileName <> "" Then
                    ' The directory is dropped, so a workspace "C:\w\proj.uac" gives
                    ' "proj_log.htm" in the current directory.
                    logfileName = System.IO.Path.GetFileNameWithoutExtension(workspaceFileName) & "_log.htm"
                Else
                    logfileName = String.Format("{0}uaclog-{1:yyyyMMddHHmmss}.htm", System.IO.Path.GetTempPath, DateTime.Now)
                End If
            End If
            doc.LogFileName = logfileName
        End If
        ' Applied after the workspace is loaded or created.
        If pluginId <> "" Then doc.SetPluginById(pluginId)
        If Not IsNothing(extrafiles) Then
            ' Add extra files
            For Each item As String In extrafiles
                doc.Files.Add(item)
            Next
        End If
        If runIt Then
            ' In run mode every file in the workspace is processed and the program exits without
            ' showing a window.
            doc.ProcessFiles(doc.Files.GetNames)
            Exit Sub
        End If
        Dim mainForm As New App
        mainForm.SetWorkspace(doc)

        Dim retry As Boolean
        ' If ShowDialog throws, the user chooses whether to reopen the same form with the same
        ' workspace. Answering No ends Main.
        Do
            retry = False
            Try
                mainForm.ShowDialog()
            Catch e As System.Exception
                retry = (MessageBox.Show(Messages.getString("errAppFail", e.Message), "Error", MessageBoxButtons.YesNo) = DialogResult.Yes)
            End Try
        Loop Until Not retry
    End Sub

End Module
