' Supplies the fixed metadata the plugin host reads for the external-command plugin: a constant
' identifier, a display title and a menu caption whose ampersand marks C as the access key.
Imports Telvetia.UAC.Plugin

Partial Public Class ExternalCommand

    Friend Class ECInfo
        Inherits Telvetia.UAC.Plugin.Info


        Public Sub New()
            MyBase.New()
        End Sub
        Public Overrides ReadOnly Property Id() As String
            Get
                Return "UAC.Command"
            End Get
        End Property

        Public Overrides ReadOnly Property Title() As String
            Get
                Return "External Command"
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemTitle() As String
            Get
                Return "&Command"
            End Get
        End Property
    End Class
End Class
