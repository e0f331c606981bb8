' Exposes a plugin to the host plugin framework. The manager returns one cached description
' object, a new options object per call, and plugin instances built from the options passed in.
' The nested description class supplies fixed identity text, the accepted file patterns and an
' icon read from an embedded resource.
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing
Imports Telvetia.UAC.Plugin

Public Class WordXMLPluginManager
    Implements Telvetia.UAC.Plugin.IPluginManager

    Public Class PluginInfo
        Inherits Telvetia.UAC.Plugin.Info

        ''' <summary>
        ''' Shared across every PluginInfo instance, so the icon is built only once per process.
        ''' </summary>
        Private Shared _Icon As Icon

        Public Overrides ReadOnly Property HelpURL() As String
            Get
               Return "http://www.telvetia.com/help/w2xfset.htm"
            End Get
        End Property

        Public Overrides ReadOnly Property Icon() As Icon
            Get
                ' The resource stream is opened on every read, even after the icon is cached; the
                ' Finally block closes it whether or not loading succeeds.
                Dim s As Stream = Me.GetType().Assembly.GetManifestResourceStream("Telvetia.Word2XML.w2x.ico")
                Try
                    If IsNothing(_Icon) Then
                        _Icon = New Icon(s)
                    End If
                    Return _Icon
                Finally
                    s.Close()
                End Try
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As String
            Get
                Return "Telvetia.Word2XML"
            End Get
        End Property

        Public Overrides ReadOnly Property Params() As Telvetia.UAC.Plugin.PluginParameters
            Get
                Return Telvetia.UAC.Plugin.PluginParameters.Options
            End Get
        End Property

        Public Overrides ReadOnly Property Title() As String
            Get
                Return "W2XML 2.5 (Trial)"
            End Get
        End Property

        Public Overrides ReadOnly Property ValidFiles() As String()
            Get
                ' The "*.htm*" pattern matches both .htm and .html files.
                Return New String() {"*.doc", "*.rtf", "*.htm*", "*.asp*", "*.jsp", "*.raw.xml"}
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemTitle() As String
            Get
                ' The ampersand marks the following letter as the menu access key.
                Return "W2&XML"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Created lazily, so every GetInfo call returns this same instance.
    ''' </summary>
    Private _Info As PluginInfo

    Public Function GetInfo() As Telvetia.UAC.Plugin.Info Implements Telvetia.UAC.Plugin.IPluginManager.GetInfo
        If IsNothing(_Info) Then
            _Info = New PluginInfo()
        End If
        Return _Info
    End Function
    Public Function CreateOptionsInstance() As Telvetia.UAC.Plugin.Options Implements Telvetia.UAC.Plugin.IPluginManager.CreateOptionsInstance
        Return New WordXMLOptions
    End Function

    ''' <summary>
    ''' Each call creates a new plugin and hands it the options object unchanged.
    ''' </summary>
    Public Function CreateInstance(ByVal options As Telvetia.UAC.Plugin.Options) As Telvetia.UAC.Plugin.Plugin Implements Telvetia.UAC.Plugin.IPluginManager.CreateInstance
        Return New WordXMLPlugin(options)
    End Function
End Class
