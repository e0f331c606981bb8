' Entry point: if Class1.GetT returns False it calls Class1.SiteT and stops; otherwise it hands
' startup to UAC.AppStart with the application name.
Imports CompoundDocument
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Configuration.ConfigurationSettings
Imports System.Reflection

Module StartModule

    <STAThread()> _
    Sub Main()

        If Not Class1.GetT() Then
            Class1.SiteT()
            Exit Sub
        End If
        
        Telvetia.UAC.Plugin.UAC.AppStart("Telvetia.Word2XML")

    End Sub

End Module
