' Stand-in for the console's installer (uacsetup.msi): registers a built console and its plug-ins.
' Usage: Installer.exe <folder of UniversalConsole.exe> [<name>=<plug-in assembly> ...] [<file> ...]
' Writes HKLM\SOFTWARE\TelveTia\Universal Application Console: "bin" = the folder, and one value per
' plug-in under Extensions; each other file named (the COM stand-ins, registered for the whole machine
' on Windows) is copied into the folder and beside each plug-in, where Mono's CreateObject finds it
' whichever program runs the plug-in.
' Under Mono, MONO_REGISTRY_PATH says where the registry is kept.
Imports Microsoft.Win32

Module Installer
    Sub Main(ByVal args() As String)
        Dim bin As String = IO.Path.GetFullPath(args(0))
        Dim root As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\TelveTia\Universal Application Console")
        root.SetValue("bin", bin)
        Dim ext As RegistryKey = root.CreateSubKey("Extensions")
        Dim folders As New ArrayList From {bin}
        For i As Integer = 1 To args.Length - 1
            Dim eq As Integer = args(i).IndexOf("="c)
            If eq > 0 Then
                Dim plugin As String = IO.Path.GetFullPath(args(i).Substring(eq + 1))
                ext.SetValue(args(i).Substring(0, eq), plugin)
                folders.Add(IO.Path.GetDirectoryName(plugin))
            Else
                For Each folder As String In folders
                    IO.File.Copy(args(i), IO.Path.Combine(folder, IO.Path.GetFileName(args(i))), True)
                Next
            End If
        Next
        ext.Close()
        root.Close()
        Console.WriteLine("Installed: " & bin)
    End Sub
End Module
