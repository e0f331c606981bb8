Imports System.IO
Imports Telvetia.UAC.Plugin
Imports Telvetia.UAC.Replace
Imports Xunit

Public Class ReplaceTests
    ''' <summary>
    ''' Find and replacement text are XML-escaped so characters such as &lt; or &amp; survive.
    ''' Booleans are lowercased because ToString gives True or False.
    ''' </summary>
    Private Shared Function Opts(mode As String, find As String, repl As String, ignoreCase As Boolean, Optional backup As Boolean = False) As String
        Return String.Format("<OptionsData><Mode>{0}</Mode><Find>{1}</Find><Replace>{2}</Replace><IgnoreCase>{3}</IgnoreCase><BackupFiles>{4}</BackupFiles></OptionsData>",
                             mode, Security.SecurityElement.Escape(find), Security.SecurityElement.Escape(repl), ignoreCase.ToString().ToLower(), backup.ToString().ToLower())
    End Function

    Private Shared Function ReplaceIn(text As String, optionsXml As String) As String
        Dim f As String = WriteFile(NewFolder(), "a.txt", text)
        Dim run As New PluginRun(New PluginManager(), optionsXml)
        run.Run(f)
        ' A single file entry means the run logged no error.
        Assert.Equal("file", run.Categories())
        Return File.ReadAllText(f)
    End Function

    ''' <summary>
    ''' SimpleMode takes both texts literally: the dot matches only a dot, and $x is not a group
    ''' reference. Without ignore case, A.b stays as it is, and ab never matches because it lacks
    ''' the dot.
    ''' </summary>
    <Theory>
    <InlineData("SimpleMode", "a.B", "$x", False, "a.B A.b ab $x", "$x A.b ab $x")>
    <InlineData("SimpleMode", "a.B", "$x", True, "a.B A.b ab", "$x $x ab")>
    <InlineData("WildcardMode", "f?o*.", "[$0]", False, "fxoab. x" & vbLf & "Fxo.", "[$0] x" & vbLf & "Fxo.")>
    <InlineData("WildcardMode", "f?o*.", "X", True, "fxoab." & vbLf & "Fxo." & vbLf & "fo.", "X" & vbLf & "X" & vbLf & "fo.")>
    <InlineData("RegExpression", "(\d+)-(\d+)", "$2-$1", False, "12-34 A-1", "34-12 A-1")>
    <InlineData("RegExpression", "ab+", "X", True, "ABB ab a", "X X a")>
    Public Sub ReplacesInEachMode(mode As String, find As String, repl As String, ignoreCase As Boolean, text As String, expected As String)
        ' In WildcardMode, ? stands for exactly one character and * for a run, so fo. stays
        ' because nothing sits between f and o. The expected output also shows each line matched
        ' separately. RegExpression substitutes groups, so 12-34 with $2-$1 gives 34-12.
        Assert.Equal(expected, ReplaceIn(text, Opts(mode, find, repl, ignoreCase)))
    End Sub

    <Fact>
    Public Sub BackupReplacesAnOlderBakAndEmptyFindLeavesTheFile()
        Dim d As String = NewFolder()
        Dim f As String = WriteFile(d, "b.txt", "one two")
        ' An older .bak is present so the test can show it is overwritten with the text from
        ' before the replacement.
        File.WriteAllText(f & ".bak", "old backup")
        Call New PluginRun(New PluginManager(), Opts("SimpleMode", "two", "2", False, True)).Run(f)
        Assert.Equal("one 2", File.ReadAllText(f))
        Assert.Equal("one two", File.ReadAllText(f & ".bak"))

        ' With an empty find, the file must not be rewritten: the write time stays the same and no
        ' backup is created.
        Dim time As DateTime = File.GetLastWriteTimeUtc(f)
        File.Delete(f & ".bak")
        Call New PluginRun(New PluginManager(), Opts("SimpleMode", "", "x", False, True)).Run(f)
        Assert.Equal("one 2", File.ReadAllText(f))
        Assert.Equal(time, File.GetLastWriteTimeUtc(f))
        Assert.False(File.Exists(f & ".bak"))
    End Sub

    <Fact>
    Public Sub InvalidRegexIsLoggedAfterItsFileAndTheNextFileIsProcessed()
        Dim d As String = NewFolder()
        Dim f1 As String = WriteFile(d, "1.txt", "abc")
        Dim f2 As String = WriteFile(d, "2.txt", "abc")
        ' The pattern (b has an unclosed group. Each file is expected to log its file entry, then
        ' an error naming ArgumentException, and the run still moves on to the second file.
        Dim run As New PluginRun(New PluginManager(), Opts("RegExpression", "(b", "x", False))
        run.Run(f1, f2)
        Assert.Equal("file,error,file,error", run.Categories())
        Assert.Equal(f1, run.Entries(0)(1))
        Assert.Contains("ArgumentException", run.Entries(1)(1))

        run = New PluginRun(New PluginManager(), Opts("RegExpression", "b", "x", False))
        ' Throwing AbortProcess from a log handler when f1 is announced must end the whole run.
        ' f2, processed first, is changed, while 3.txt, queued after f1, is left untouched.
        AddHandler run.Plugin.PutLog, Sub(s, c, m) If m = f1 Then Throw New AbortProcess()
        Assert.Throws(Of AbortProcess)(Sub() run.Run(f2, f1, WriteFile(d, "3.txt", "abc")))
        Assert.Equal("axc", File.ReadAllText(f2))
        Assert.Equal("abc", File.ReadAllText(Path.Combine(d, "3.txt")))
    End Sub

    <Fact>
    Public Sub OptionsRoundTripAndDescribeTheirLinks()
        Dim opt As Options = New PluginManager().CreateOptionsInstance()
        opt.FromXmlString(Opts("WildcardMode", "a|b}", "", True, False))
        Dim again As Options = New PluginManager().CreateOptionsInstance()
        again.FromXmlString(opt.ToXmlString())
        Assert.Equal(opt.ToXmlString(), again.ToXmlString())
        Assert.StartsWith("<OptionsData", again.ToXmlString())

        Dim d As String = again.GetDescription()
        ' The bar and the brace in the find text each get a leading bar. An empty replacement
        ' shows as (none), and a false backup flag adds no backup text.
        Assert.Contains("{a||b|}|find}", d)
        Assert.Contains("{(none)|replace}", d)
        Assert.Contains("Ignore case", d)
        Assert.DoesNotContain("backup", d)
        Assert.Contains("{options|options}", d)
        Assert.False(again.DoChangeAction("unknown"))
    End Sub
End Class
