' Implements the plugin-manager contract for external commands: it returns one shared ECInfo,
' creates empty ECOptions, and creates ECPlugin instances bound to a given options object.
' SetOptions fills those options directly.
Imports Telvetia.UAC.Plugin

Partial Public Class ExternalCommand
    Implements Telvetia.UAC.Plugin.IPluginManager

    Private _info As New ECInfo


    Public Function CreateInstance(ByVal opt As Options) As Telvetia.UAC.Plugin.Plugin Implements Telvetia.UAC.Plugin.IPluginManager.CreateInstance
        Return New ECPlugin(opt)
    End Function

    Public Function CreateOptionsInstance() As Options Implements Telvetia.UAC.Plugin.IPluginManager.CreateOptionsInstance
        Return New ECOptions
    End Function

    Friend Sub SetOptions(ByVal opt As Options, ByVal cmd As String, ByVal capture As Boolean)
        ' The conversion requires an ECOptions, such as the one CreateOptionsInstance returns.
        Dim x As ECOptions = opt
        x.cmd = cmd
        x.capturelog = capture
    End Sub


    Public Function GetInfo() As Info Implements Telvetia.UAC.Plugin.IPluginManager.GetInfo


        Return _info
    End Function


End Class
