' Lets the host discover and build the Replace plugin: GetInfo gives its identity and titles,
' CreateOptionsInstance a fresh ReplaceOptions, and CreateInstance a Plugin bound to given
' options. The Info object is created on first request and reused afterwards.
Imports Telvetia.UAC.Plugin

Public Class PluginManager
    Implements IPluginManager
    Private _Info As ReplaceInfo

    ''' <summary>
    ''' Fixed identifier and captions the host shows for this plugin.
    ''' </summary>
    Public Class ReplaceInfo
        Inherits Telvetia.UAC.Plugin.Info
        Public Overrides ReadOnly Property Id() As String
            Get
                Return "UAC.Replace"
            End Get
        End Property

        Public Overrides ReadOnly Property Title() As String
            Get
                Return "Replace"
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemTitle() As String
            Get
                Return "Replace"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpURL() As String
            Get
                Return "http://help.example/replacefset.htm"
            End Get
        End Property
    End Class


    Public Function GetInfo() As Info Implements IPluginManager.GetInfo
        If IsNothing(_Info) Then
            _Info = New ReplaceInfo
        End If
        Return _Info
    End Function

    Public Function CreateOptionsInstance() As Options Implements IPluginManager.CreateOptionsInstance
        Return New ReplaceOptions
    End Function

    ''' <summary>
    ''' The options passed should be a ReplaceOptions, since Plugin.ProcessFile casts them to that
    ''' type.
    ''' </summary>
    Public Function CreateInstance(ByVal opt As Telvetia.UAC.Plugin.Options) As Telvetia.UAC.Plugin.Plugin Implements IPluginManager.CreateInstance
        Return New Plugin(opt)
    End Function
End Class
