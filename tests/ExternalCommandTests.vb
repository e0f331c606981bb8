Imports System.IO
Imports Telvetia.UAC.Plugin
Imports Telvetia.UAC.UI
Imports Xunit

Public Class ExternalCommandTests
    ''' <summary>Runs the External Command through the console's workspace and returns the log.</summary>
    Private Shared Function RunCommand(cmd As String, capture As Boolean, ParamArray files As String()) As String
        Dim ec As New ExternalCommand()
        Dim o As Options = ec.CreateOptionsInstance()
        ec.SetOptions(o, cmd, capture)
        Dim ws As New Workspace()
        ws.PluginManager = ec
        ' The workspace keeps options per plug-in, keyed by the plug-in's id, so ProcessFiles uses
        ' the options set just above.
        ws(ec.GetInfo().Id) = o
        ws.LogFileName = Path.Combine(NewFolder(), "log.htm")
        ws.ProcessFiles(files)
        Return File.ReadAllText(ws.LogFileName)
    End Function

    <Fact>
    Public Sub RunsTheCommandLineForEachFile()
        Dim d As String = NewFolder()
        Dim spaced As String = WriteFile(d, "a b.txt", "1" & vbLf & "2" & vbLf)
        Dim percent As String = WriteFile(d, "50%.txt", "x" & vbLf)
        ' The space and the percent sign in the paths check that %1 is replaced by the whole path
        ' as one argument. wc prints each line count, 2 and 1 here, followed by the path.
        Dim log As String = RunCommand("wc -l %1", True, spaced, percent)
        Assert.Contains("output: 2 " & spaced, log)
        Assert.Contains("output: 1 " & percent, log)
        Assert.DoesNotContain("error", log)

        ' The quotes are expected to stop the angle brackets from acting as redirection. The caret
        ' is expected to be dropped, so the ampersand prints literally.
        log = RunCommand("echo ""<%1>"" x^&y", True, percent)
        Assert.Contains("output: <" & percent & "> x&y", log)

        Dim missing As String = Path.Combine(d, "missing.txt")
        ' There is no %1 here, yet the expected error still names the file, so the path reaches
        ' the command anyway. With capture off, standard output is not logged but the error line
        ' is.
        log = RunCommand("wc -l", False, spaced, missing)
        Assert.DoesNotContain("output:", log)
        Assert.Contains("error: wc: " & missing, log)
        ' The error entry has to appear after the heading of the file that caused it.
        Assert.True(log.IndexOf("error") > log.IndexOf("<h2 class=file>" & missing))
    End Sub

    <Fact>
    Public Sub OptionsRoundTripAndLinks()
        Dim ec As New ExternalCommand()
        Dim o As Options = ec.CreateOptionsInstance()
        ec.SetOptions(o, "tool ""a|b}"" %1", True)
        Dim back As Options = ec.CreateOptionsInstance()
        back.FromXmlString(o.ToXmlString())
        Assert.Equal(o.ToXmlString(), back.ToXmlString())
        ' Description links take the form {text|action}. A bar or closing brace inside the text
        ' gets a leading bar, so a|b} becomes a||b|}.
        Assert.Contains("{tool ""a||b|}"" %1|cmd}", back.GetDescription())
        Assert.Contains("{on|offlog}", back.GetDescription())
        ' DoChangeAction returns True for a known action and flips the capture flag, and the
        ' change shows in both the link and the XML.
        Assert.True(back.DoChangeAction("offlog"))
        Assert.Contains("{off|onlog}", back.GetDescription())
        Assert.Contains("<capturelog>False</capturelog>", back.ToXmlString())
        Assert.True(back.DoChangeAction("onlog"))
        Assert.Contains("{on|offlog}", back.GetDescription())
        Assert.False(back.DoChangeAction("unknown"))
        Assert.Contains("{(press here to enter)|cmd}", ec.CreateOptionsInstance().GetDescription())
    End Sub

    <Fact>
    Public Sub PluginInfoShowsThePluginsData()
        Using f As New PluginInfo()
            f.PopulateFromManager(New Telvetia.UAC.Replace.PluginManager())
            Assert.Contains("Replace", f.Label1.Text)
            Assert.Contains("Id: UAC.Replace", f.Label1.Text)
            Assert.Contains("Valid files: all files", f.Label1.Text)
            Assert.Contains("http://help.example/replacefset.htm", f.Label1.Text)
        End Using
    End Sub
End Class
