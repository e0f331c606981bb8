Imports System.IO
Imports System.Reflection
Imports Telvetia.UAC.Plugin
Imports Telvetia.UAC.UI
Imports Xunit

''' <summary>A plug-in of the tests: logs one entry of each category, and accepts some file patterns.</summary>
Public Class LoggingManager
    Implements IPluginManager
    ''' <summary>
    ''' Copied into each Info that GetInfo builds and returned as its ValidFiles; tests that ignore
    ''' file patterns leave it Nothing.
    ''' </summary>
    Public Patterns As String()

    Private Class LoggingInfo
        Inherits Info
        Public Patterns As String()
        Public Overrides ReadOnly Property Id As String = "Test.Logging"
        Public Overrides ReadOnly Property Title As String = "Logging"
        Public Overrides ReadOnly Property ValidFiles As String()
            Get
                Return Patterns
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Its ProcessFile writes one entry of each category the log test checks, whatever the file
    ''' holds: a "link" to the name plus .xml, a plain "info" line and a two-line "warn".
    ''' </summary>
    Private Class LoggingPlugin
        Inherits Telvetia.UAC.Plugin.Plugin
        Protected Overrides Sub ProcessFile(file As String)
            Log("link", file & ".xml")
            Log("info", "plain")
            Log("warn", "careful" & vbCr & "second line")
        End Sub
    End Class

    Public Function GetInfo() As Info Implements IPluginManager.GetInfo
        Return New LoggingInfo With {.Patterns = Patterns}
    End Function
    Public Function CreateInstance(options As Options) As Telvetia.UAC.Plugin.Plugin Implements IPluginManager.CreateInstance
        Return New LoggingPlugin()
    End Function
    Public Function CreateOptionsInstance() As Options Implements IPluginManager.CreateOptionsInstance
        Return Nothing
    End Function
End Class

Public Class ConsoleTests
    ''' <summary>
    ''' Replace options: simple mode, "red" to "blue", case-sensitive, no backups; the batch test
    ''' turns "red green" into "blue green".
    ''' </summary>
    Public Const ReplaceRedBlue As String = "<OptionsData><Mode>SimpleMode</Mode><Find>red</Find><Replace>blue</Replace><IgnoreCase>false</IgnoreCase><BackupFiles>false</BackupFiles></OptionsData>"

    ''' <summary>The Replace options' XML as the plug-in writes it.</summary>
    Private Shared Function ReplaceXml(xml As String) As String
        ' A fresh Replace options object reads the literal and writes it back, so assertions
        ' compare with the plug-in's own serialization, not the literal text.
        Dim o As Options = New Telvetia.UAC.Replace.PluginManager().CreateOptionsInstance()
        o.FromXmlString(xml)
        Return o.ToXmlString()
    End Function

    Private Shared ReadOnly StartAppType As Type = GetType(Workspace).Assembly.GetType("Telvetia.UAC.UI.StartApp")

    ''' <summary>Runs StartApp.ParseArguments from a fresh state and returns its fields.</summary>
    Private Shared Function Parse(ParamArray args As String()) As Dictionary(Of String, Object)
        ' ParseArguments works on StartApp's static fields, so each is reset first: strings to "",
        ' booleans to False and others to Nothing, which keeps one parse from leaking into the
        ' next.
        Dim fields As FieldInfo() = StartAppType.GetFields(BindingFlags.NonPublic Or BindingFlags.Static)
        For Each f As FieldInfo In fields
            f.SetValue(Nothing, If(f.FieldType Is GetType(String), CObj(""), If(f.FieldType Is GetType(Boolean), CObj(False), Nothing)))
        Next
        StartAppType.GetMethod("ParseArguments", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {args})
        Return fields.ToDictionary(Function(f) f.Name, Function(f) f.GetValue(Nothing))
    End Function

    <Fact>
    Public Sub BatchRunProcessesTheFilesAndWritesTheLog()
        Dim d As String = NewFolder()
        WriteFile(d, "a.txt", "red green")
        WriteFile(d, "b.txt", "green red")
        ' The workspace lists no files and makes UAC.Replace active with the red-to-blue options,
        ' so the files come only from -a.
        WriteFile(d, "ws.uac", "<workspace><files /><plugins active=""UAC.Replace""><plugin id=""UAC.Replace"">" & ReplaceRedBlue & "</plugin></plugins></workspace>")
        Dim cwd As String = Environment.CurrentDirectory
        Try
            ' Main resolves ws.uac, a.txt and run.htm against the current directory, which the
            ' Finally restores even if Main throws.
            Environment.CurrentDirectory = d
            Parse()
            StartAppType.GetMethod("Main", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {New String() {"ws.uac", "-p", "UAC.Replace", "-a", "a.txt", "b.txt", "-r", "-l", "run.htm"}})
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        Assert.Equal("blue green", File.ReadAllText(Path.Combine(d, "a.txt")))
        Assert.Equal("green blue", File.ReadAllText(Path.Combine(d, "b.txt")))
        Dim log As String = File.ReadAllText(Path.Combine(d, "run.htm"))
        Assert.Contains("<h2 class=file>a.txt</h2>", log)
        Assert.Contains("<h2 class=file>b.txt</h2>", log)
        Assert.EndsWith("</body></html>", log.TrimEnd())
    End Sub

    <Fact>
    Public Sub ParseArgumentsReadsSwitches()
        ' Traced: -P matches case-insensitively and takes the next token, -x, as the id; -l
        ' followed by a switch sets logfile with no name; -a collects a and b, /zz stops
        ' collecting so c is dropped, -A resumes with d; -r sets runIt.
        Dim r = Parse("ws.uac", "-P", "-x", "-l", "-a", "a", "b", "/zz", "c", "-A", "d", "-r")
        Assert.Equal("ws.uac", r("workspaceFileName"))
        Assert.Equal("-x", r("pluginId"))
        Assert.True(CBool(r("logfile")))
        Assert.Equal("", r("logfileName"))
        Assert.Equal({"a", "b", "d"}, CType(r("extrafiles"), ArrayList).ToArray())
        Assert.True(CBool(r("runIt")))

        ' Here -l takes my.htm, ws.uac in a later position is not taken as the workspace, and a
        ' trailing -p with nothing after it leaves pluginId empty.
        r = Parse("-l", "my.htm", "ws.uac", "-p")
        Assert.Equal("", r("workspaceFileName"))
        Assert.Equal("my.htm", r("logfileName"))
        Assert.Equal("", r("pluginId"))
        Assert.False(CBool(r("runIt")))
    End Sub

    <Fact>
    Public Sub WorkspaceSaveThenLoadKeepsFilesPluginAndOptions()
        Dim ws As New Workspace()
        ws.Files.Add("one.txt")
        ws.Files.Add("two.doc")
        ' SetPluginById both stores the Replace options and makes Replace the active plug-in, as
        ' the reloaded PluginManager shows.
        ws.SetPluginById("UAC.Replace")
        ws("UAC.Replace").FromXmlString(ReplaceRedBlue)
        Dim ec As New ExternalCommand()
        Dim ecOptions As Options = ec.CreateOptionsInstance()
        ec.SetOptions(ecOptions, "echo <%1> & more", True)
        ws("UAC.Command") = ecOptions
        Assert.True(ws.Modified)
        Dim file As String = Path.Combine(NewFolder(), "ws.uac")
        Assert.True(ws.Save(file))
        Assert.False(ws.Modified)

        ' The reload rebuilds the file list, the active plug-in and each plug-in's options,
        ' remembers the path and starts unmodified.
        Dim back As Workspace = Workspace.LoadFromFile(file)
        Assert.Equal({"one.txt", "two.doc"}, back.Files.GetNames())
        Assert.Equal("UAC.Replace", back.PluginManager.GetInfo().Id)
        Assert.Equal(ReplaceXml(ReplaceRedBlue), back.GetCurrentOptions().ToXmlString())
        Assert.Equal(ecOptions.ToXmlString(), back("UAC.Command").ToXmlString())
        Assert.False(back.Modified)
        Assert.Equal(file, back.Path)
    End Sub

    <Fact>
    Public Sub LoadDropsUnknownPluginsAndRefusesBrokenFiles()
        Dim d As String = NewFolder()
        ' The active id names an uninstalled plug-in: its options are dropped and nothing is
        ' active, while the Replace options and the file still load.
        Dim file As String = WriteFile(d, "ws.uac", "<workspace><files><file name=""x.txt"" /></files><plugins active=""No.Such"">" &
            "<plugin id=""No.Such""><any /></plugin><plugin id=""UAC.Replace"">" & ReplaceRedBlue & "</plugin></plugins></workspace>")
        Dim ws As Workspace = Workspace.LoadFromFile(file)
        Assert.Null(ws("No.Such"))
        Assert.Null(ws.PluginManager)
        Assert.Equal(ReplaceXml(ReplaceRedBlue), ws("UAC.Replace").ToXmlString())
        Assert.Equal({"x.txt"}, ws.Files.GetNames())

        ' Malformed XML and a missing file both give Nothing rather than an exception.
        Assert.Null(Workspace.LoadFromFile(WriteFile(d, "broken.uac", "<workspace><files>")))
        Assert.Null(Workspace.LoadFromFile(Path.Combine(d, "missing.uac")))
    End Sub

    <Fact>
    Public Sub InstalledPluginsAreListed()
        ' The collection is built on first use and then shared, so it holds the registered
        ' plug-ins plus ExternalCommand.
        Dim c As PluginManagerCollection = PluginManagerCollection.CurrentCollection
        Assert.True(c.Contains("UAC.Replace"))
        Assert.Equal("Replace", c("UAC.Replace").GetInfo().Title)
        Assert.IsType(Of ExternalCommand)(c("UAC.Command"))
        Dim ids As New List(Of String)
        For Each e As DictionaryEntry In c
            ids.Add(CStr(e.Key))
            Assert.Equal(CStr(e.Key), CType(e.Value, IPluginManager).GetInfo().Id)
        Next
        Assert.Contains("UAC.Replace", ids)
    End Sub

    <Fact>
    Public Sub ValidFilesPatternsAreWildcards()
        Dim ws As New Workspace()
        ws.PluginManager = New LoggingManager With {.Patterns = {"*.txt", "r?port"}}
        ' Patterns match case-insensitively and anywhere in the name: *.txt accepts notes.txt.bak
        ' and r?port accepts report.doc, while rport fails because ? needs one character.
        Assert.True(ws.ValidateFileName("A.TXT"))
        Assert.True(ws.ValidateFileName("notes.txt.bak"))
        Assert.True(ws.ValidateFileName("report.doc"))
        Assert.False(ws.ValidateFileName("rport.doc"))
        Assert.False(ws.ValidateFileNames({"a.txt", "a.doc"}))
        ws.PluginManager = New LoggingManager With {.Patterns = {"["}}
        ' A pattern that cannot be parsed, such as "[", leaves every name accepted.
        Assert.True(ws.ValidateFileName("anything"))
    End Sub

    <Fact>
    Public Sub LogWritesEachCategoryAndRemovesTheTemporaryLog()
        Dim ws As New Workspace()
        ws.PluginManager = New LoggingManager()
        Dim statuses As New List(Of String)
        ' Each status arrives as file|text: first with an empty text, then one per log entry,
        ' carrying only the first line of a message.
        AddHandler ws.FileStatus, Sub(s, f, st) statuses.Add(f & "|" & st)
        ws.ProcessFiles({"f1"})
        Dim temp As String = ws.LastLogFile
        ' With no LogFileName the log goes to uac_log.htm in the temp folder, and LastLogFile
        ' reports that path.
        Assert.Equal(Path.Combine(Path.GetTempPath(), "uac_log.htm"), temp)
        Dim log As String = File.ReadAllText(temp)
        ' The break between h2 and pre is expected as Environment.NewLine: vbCrLf stays whole
        ' unless NewLine is Lf, in which case its Cr is dropped.
        Assert.Contains("<h2 class=file>f1</h2>" & vbCrLf.Substring(If(Environment.NewLine = vbLf, 1, 0)) & "<pre>", log)
        Assert.Contains("<a href=""f1.xml"">f1.xml</a>", log)
        Assert.Contains(Environment.NewLine & "plain" & Environment.NewLine, log)
        Assert.Contains("warn: careful", log)
        Assert.Contains("</pre>", log)
        Assert.Equal({"f1|", "f1|f1.xml", "f1|plain", "f1|careful"}, statuses)

        ws.LogFileName = Path.Combine(NewFolder(), "mine.htm")
        ws.ProcessFiles({"f2"})
        ' Setting LogFileName sends the next run there, deletes the earlier temporary log and
        ' clears LastLogFile.
        Assert.False(File.Exists(temp))
        Assert.Equal("", ws.LastLogFile)
        Assert.Contains("<h2 class=file>f2</h2>", File.ReadAllText(ws.LogFileName))
    End Sub

    <Fact>
    Public Sub FilesOverTwoGigabytesAreListedAndSortBySize()
        Dim d As String = NewFolder()
        Dim big As String = Path.Combine(d, "big.bin")
        Using fs As New FileStream(big, FileMode.Create)
            ' 3L << 30 is 3,221,225,472 bytes, above Int32.MaxValue, so listing and sorting must
            ' use 64-bit sizes.
            fs.SetLength(3L << 30)
        End Using
        Try
            Using app As New App()
                app.Show()
                ' The form is shown first so its controls exist; AddFiles and the click handler
                ' are private and called by reflection, and the click is on column 1, the size
                ' column.
                GetType(App).GetMethod("AddFiles", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, {New String() {big, WriteFile(d, "small.txt", "x")}})
                GetType(App).GetMethod("ListView1_ColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, {Nothing, New Windows.Forms.ColumnClickEventArgs(1)})
                Assert.Equal("small.txt", app.ListView1.Items(0).Text)
                ' Sorting by size puts small.txt first, and the big file shows its full byte
                ' count.
                Assert.Equal(CStr(3L << 30), app.ListView1.Items(1).SubItems(1).Text)
            End Using
        Finally
            File.Delete(big)
        End Try
    End Sub
End Class
