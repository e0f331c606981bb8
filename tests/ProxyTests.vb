Imports System.IO
Imports Microsoft.Win32
Imports Telvetia.Word2XML.PluginProxy
Imports Xunit

Public Class ProxyTests
    ''' <summary>
    ''' The options XML is built by concatenation, so the folder path goes in unescaped.
    ''' </summary>
    Private Shared Function Proxy(outFolder As String) As W2XmlProxy
        Dim p As New W2XmlProxy()
        p.SetOptionsFromXML("<WordXMLOptionsData><OutputPath>" & outFolder & "</OutputPath></WordXMLOptionsData>")
        Return p
    End Function

    <Fact>
    Public Sub ImportFileConvertsAndOverwritesOnlyWhenAsked()
        Dim d As String = NewFolder()
        Dim page As String = WriteFile(d, "page.htm", "<html><body><p>One</p></body></html>")
        Dim out As String = Path.Combine(d, "out")
        Dim p As W2XmlProxy = Proxy(out)
        ' The two-argument call writes an .xml named after the input into the output folder and
        ' returns that path.
        Dim xml As String = p.ImportFile(page, False)
        Assert.Equal(Path.Combine(out, "page.xml"), xml)
        Assert.Contains("<p>One</p>", File.ReadAllText(xml))

        File.WriteAllText(page, "<html><body><p>Two</p></body></html>")
        ' A False third argument refuses to replace an existing output. The refusal arrives
        ' wrapped in W2XmlProxyException, and the earlier output stays unchanged.
        Dim ex As W2XmlProxyException = Assert.Throws(Of W2XmlProxyException)(Function() p.ImportFile(page, False, False))
        Assert.Contains("already exists", ex.InnerException.Message)
        Assert.Contains("<p>One</p>", File.ReadAllText(xml))
        Assert.Equal(xml, p.ImportFile(page, False, True))
        Assert.Contains("<p>Two</p>", File.ReadAllText(xml))
    End Sub

    <Fact>
    Public Sub FailedConversionCarriesThePluginLog()
        Dim d As String = NewFolder()
        Dim missing As String = Path.Combine(d, "missing.htm")
        ' A missing input produces no output. The exception's log starts with the input path on
        ' its own line, followed by the plug-in's exception entry.
        Dim ex As W2XmlProxyException = Assert.Throws(Of W2XmlProxyException)(Function() Proxy(d).ImportFile(missing, False, True))
        Assert.Equal("Output file was not created", ex.InnerException.Message)
        Assert.StartsWith(missing & vbNewLine & "exception during process: System.IO.FileNotFoundException", ex.logmessage)
    End Sub

    <Fact>
    Public Sub BadOptionsAreRefused()
        ' Truncated options XML must be refused with the proxy's own exception type.
        Assert.Throws(Of W2XmlProxyException)(Sub() Call New W2XmlProxy().SetOptionsFromXML("<WordXMLOptionsData><OutputPath>"))
        Assert.True(New W2XmlProxy().IsRegistered)
    End Sub

    <Fact>
    Public Sub AppStartRunsTheRegisteredConsole()
        Dim d As String = NewFolder()
        ' A shell script saved under the console's expected name records the arguments it
        ' receives, so the test can see what AppStart passed. chmod makes the script runnable.
        Dim console As String = WriteFile(d, "UniversalConsole.exe", "#!/bin/sh" & vbLf & "echo ""$@"" > """ & d & "/args.txt""" & vbLf)
        Process.Start("chmod", "+x """ & console & """").WaitForExit()
        ' The previous bin value is read first so the Finally block can put it back.
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(Telvetia.UAC.Plugin.UAC.AppRoot)
        Dim bin As Object = key.GetValue("bin")
        Try
            key.SetValue("bin", d)
            Telvetia.UAC.Plugin.UAC.AppStart("Some.Id", "x.txt")
            Dim args As String = Path.Combine(d, "args.txt")
            ' AppStart can return before the script has written, so the file is polled up to 50
            ' times at 100 ms, about five seconds in all.
            For i As Integer = 1 To 50
                If File.Exists(args) AndAlso File.ReadAllText(args) <> "" Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' The expected order is the file name first, then -p and the plug-in id.
            Assert.Equal("x.txt -p Some.Id", File.ReadAllText(args).Trim())
        Finally
            key.SetValue("bin", bin)
            key.Close()
        End Try
    End Sub
End Class
