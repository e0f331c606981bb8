' Stand-in for the console's installer (uacsetup.msi): registers a built console and its plug-ins.
' Usage: Installer.exe <folder of UniversalConsole.exe> [<name>=<plug-in assembly> ...] [<file> ...]
' Writes HKLM\SOFTWARE\TelveTia\Universal Application Console: "bin" = the folder, and one value per
' plug-in under Extensions; each other file named (the COM stand-ins) is copied into the folder.
' Under Mono, MONO_REGISTRY_PATH says where the registry is kept.
Imports Microsoft.Win32

Module Installer
    Sub Main(ByVal args() As String)
        Dim bin As String = IO.Path.GetFullPath(args(0))
        Dim root As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\TelveTia\Universal Application Console")
        root.SetValue("bin", bin)
        Dim ext As RegistryKey = root.CreateSubKey("Extensions")
        For i As Integer = 1 To args.Length - 1
            Dim eq As Integer = args(i).IndexOf("="c)
            If eq > 0 Then
                ext.SetValue(args(i).Substring(0, eq), IO.Path.GetFullPath(args(i).Substring(eq + 1)))
            Else
                IO.File.Copy(args(i), IO.Path.Combine(bin, IO.Path.GetFileName(args(i))), True)
            End If
        Next
        ext.Close()
        root.Close()
        Console.WriteLine("Installed: " & bin)
    End Sub
End Module
