Imports Telvetia.Word2XML.PluginProxy

Module Program
    ''' <summary>Converts the file named on the command line and prints the XML file's path.</summary>
    Sub Main(args As String())
        Try
            Console.WriteLine(New W2XmlProxy().ImportFile(args(0), False, True))
        Catch ex As W2XmlProxyException
            Console.WriteLine(ex.Message & ": " & ex.InnerException.Message)
            Console.WriteLine(ex.logmessage)
        End Try
    End Sub
End Module
