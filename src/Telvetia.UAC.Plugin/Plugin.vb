''' <summary>
''' DO NOT derive your Options class from this class (for compatibility with UAC).
''' </summary>
Public MustInherit Class Options
    Public Overridable ReadOnly Property Registered() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable Function GetDescription() As String
        Return String.Empty
    End Function

    Public Overridable Function Change() As Boolean
        Return True
    End Function

    Public Overridable Function DoChangeAction(action As String) As Boolean
        Return False
    End Function

    Public Overridable Function ToXmlString() As String
        Return ""
    End Function

    Public Overridable Sub FromXmlString(xml As String)
    End Sub

    Protected Sub New()
    End Sub

    Public Overridable Function Register() As Boolean
        Return False
    End Function

    Protected Shared Function MakeSaveString(s As String) As String
        ' Order matters: pipes are doubled before braces are escaped, so the pipe added before
        ' a brace is not doubled again. For example, "a|b}" becomes "a||b|}".
        Return s.Replace("|", "||").Replace("}", "|}")
    End Function
End Class

''' <summary>
''' DO NOT derive your Info class from this class (for compatibility with UAC).
''' </summary>
Public MustInherit Class Info
    Public Overridable ReadOnly Property Icon() As System.Drawing.Icon
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property HelpURL() As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property Params() As PluginParameters
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property MenuItemTitle() As String
        Get
            Return "Plug-in"
        End Get
    End Property

    ''' <summary>
    ''' Specifies types of files that the plug-in processes. Array like
    ''' {"pdf", "doc"} (<c>""</c> means all files without extension). 
    ''' Return <b>null</b> to apply plug-in for all files.
    ''' </summary>
    Public Overridable ReadOnly Property ValidFiles() As String()
        Get
            Return Nothing
        End Get
    End Property

    Public MustOverride ReadOnly Property Id() As String
    Public MustOverride ReadOnly Property Title() As String

    Protected Sub New()
    End Sub
End Class

Public Class FolderSelector
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the folder chosen, or f when the dialog is cancelled. The folder dialog is used
    ''' directly, since Mono's FolderNameEditor has no browser.
    ''' </summary>
    Public Shared Function Show(f As String) As String
        Dim d As New System.Windows.Forms.FolderBrowserDialog With {.SelectedPath = f}
        If d.ShowDialog() = System.Windows.Forms.DialogResult.OK Then Return d.SelectedPath
        Return f
    End Function
End Class

Public Class AbortProcess
    Inherits Exception

    Public Sub New()
        MyBase.New("Abort message")
    End Sub
End Class

Public Class UAC
    Public Const AppRoot As String = "SOFTWARE\TelveTia\Universal Application Console"
    Public Const UACPath As String = "https://downloads.example/download/uacsetup.msi"


    Private Shared Function GetBinPath() As String
        Dim fd As String = String.Empty

        Dim regSoft As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(AppRoot, False)
        If Not IsNothing(regSoft) Then
            ' A missing "bin" value gives an empty string, which is treated the same as the
            ' console not being installed.
            fd = CType(regSoft.GetValue("bin", String.Empty), String)
            regSoft.Close()
        End If

        Return fd
    End Function


    Private Shared Sub InstallApp()
        Try
            Dim procStart As New System.Diagnostics.Process()
            procStart.StartInfo.FileName = UACPath
            ' Shell execution is needed so the address opens in its default handler rather
            ' than being run as an executable.
            procStart.StartInfo.UseShellExecute = True
            procStart.Start()
        Catch ex As Exception
            MsgBox("Exception during UAC installation:" & ControlChars.NewLine & ex.Message)
        End Try
    End Sub


    Public Shared Sub AppStart(PluginId As String)
        ' An empty command line sends only "-p " followed by the id.
        AppStart(PluginId, "")
    End Sub


    Public Shared Sub AppStart(PluginId As String, CmdLine As String)
        Dim fd As String = GetBinPath()
        If fd = "" Then
            Dim a As MsgBoxResult
            a = MsgBox("Universal Application Console is not installed." & ControlChars.NewLine & "This application is required by program." & ControlChars.NewLine & "Do you want install it now?", MsgBoxStyle.YesNo, "UAC is not installed")
            If a <> MsgBoxResult.Yes Then Exit Sub
            InstallApp()
            ' The installer is started through the shell and is not awaited, so the user
            ' confirms when setup has finished. Cancel stops here without starting the
            ' console.
            If MsgBox("Wait till application will be installed.", MsgBoxStyle.OkCancel) <> MsgBoxResult.Ok Then Exit Sub
            ' The registry is read again after installation. If the path is still empty, the
            ' exit below happens without a message.
            fd = GetBinPath()
        End If

        If fd = "" Then
            Exit Sub
        End If

        Try
            Dim procStart As New System.Diagnostics.Process()
            procStart.StartInfo.FileName = fd & "\UniversalConsole.exe"
            ' The caller's command line comes first and the plug-in id comes last. For
            ' example, "x.pdf" and "conv" give "x.pdf -p conv", and an empty CmdLine gives "-p
            ' conv".
            procStart.StartInfo.Arguments = IIf(CmdLine <> "", CmdLine & " ", "") & "-p " & PluginId
            procStart.StartInfo.UseShellExecute = True
            procStart.Start()
        Catch ex As Exception
            MsgBox("Exception during UAC running" & ControlChars.NewLine & ex.Message)
        End Try
    End Sub
End Class

''' <summary>
''' Base class for all plug-ins. If your plug-in needs custom options
''' you should redefine <c>GetOptionsInstance</c> function with your
''' specific type of format options Options-derived class object.
''' </summary>
''' <remarks>
''' PUT YOUR CODE into the <c>ProcessFile</c> function! <b>SETUP UAC
''' OPTIONS IN THE CONSTRUCTORS OF YOUR CLASS</b> (for all properties, i.e. 
''' IsValidFileForCreateFormat, MenuItemTitle, IconCaption, AllowMultiProcessing...)
''' This is important!
''' <example>
''' <c>
''' Public Sub New(_options As MyOptionsClass)
'''    MyBase.New(_options)
'''    AllowMultiProcessing = True
'''    ' ... some code here
''' End Sub
''' </c>
''' </example>
''' Use <c>Log</c> method to pass messages to UAC.
''' </remarks>
Public MustInherit Class Plugin
    Protected MustOverride Sub ProcessFile(file As String)

    Public Event PutLog(source As Object, category As String, message As String)

    Protected Overridable Sub OnLog(category As String, message As String)
    End Sub

    Protected Overridable Sub OnError(ex As Exception)
        Debug.WriteLine(ex.ToString())
    End Sub

    Private _Options As Options

    Public Property Options() As Options
        Get
            Return _Options
        End Get
        Set(opt As Options)
            ' The setter goes through SetOptions so overrides see every assignment, not only
            ' the one made in the constructor.
            SetOptions(opt)
        End Set
    End Property

    Public Overridable Sub ProcessFiles(files As String())
        ' If files is Nothing, this throws NullReferenceException. An empty array logs
        ' nothing.
        For Each file As String In files
            ' Each file is logged before it is processed, so a later error entry follows the
            ' name of the file that caused it.
            Log("file", file)

            Try
                ProcessFile(file)
            Catch ex As AbortProcess
                ' AbortProcess is the one exception that leaves the loop, so files after the
                ' current one are not processed.
                Throw ex
            Catch exc As Exception
                ' Any other exception is logged and passed to OnError, and processing goes on
                ' with the next file.
                Log("error", "exception during process: " & exc.ToString())
                OnError(exc)
            End Try
        Next
    End Sub

    Protected Sub Log(category As String, message As String)
        ' Event handlers run before the OnLog override.
        RaiseEvent PutLog(Me, category, message)
        OnLog(category, message)
    End Sub


    Protected Overridable Sub SetOptions(opt As Options)
        _Options = opt
    End Sub

    Public Sub New()
    End Sub


    Public Sub New(opt As Options)
        ' SetOptions is overridable and runs from the base constructor, so an override runs
        ' before the derived constructor body has set its own fields.
        SetOptions(opt)
    End Sub
End Class

Public Interface IPluginManager
    Function GetInfo() As Info
    Function CreateInstance(options As Options) As Plugin
    Function CreateOptionsInstance() As Options
End Interface

''' <summary>
''' Each value is a distinct bit, so values can be combined with Or and tested with And.
''' </summary>
<Flags()>
Public Enum PluginParameters
    ''' <summary>
    ''' Plugin processes files from <c>ValidFiles</c> list filtering.
    ''' </summary>
    ValidFilesOnly = 1
    ''' <summary>
    ''' Do not create and active plug-in object until at least one
    ''' file having valid extension will occur for processing.
    ''' </summary>
    RegistrationRequires = 2
    ''' <summary>
    ''' Plug-in wasn't being called by UAC if present.
    ''' </summary>
    LogAsResult = 4
    ''' <summary>
    ''' Plug-in has options of its own.
    ''' </summary>
    Options = 8
End Enum
