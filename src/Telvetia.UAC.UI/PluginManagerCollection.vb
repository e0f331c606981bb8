Imports Microsoft.Win32
Imports System.Reflection
Imports Telvetia.UAC.Plugin

''' <summary>
''' The installed plug-ins, keyed by GetInfo().Id: every public IPluginManager class of the
''' assemblies named by the values of the registry's Extensions key, and the console's own
''' External Command. Built once, on first use.
''' </summary>
Public Class PluginManagerCollection
    Inherits DictionaryBase

    Private Shared _CurrentCollection As PluginManagerCollection

    Public Shared ReadOnly Property CurrentCollection() As PluginManagerCollection
        Get
            If IsNothing(_CurrentCollection) Then
                _CurrentCollection = New PluginManagerCollection
                _CurrentCollection.LoadInstalled()
            End If
            Return _CurrentCollection
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal id As String) As IPluginManager
        Get
            Return CType(Dictionary(id), IPluginManager)
        End Get
    End Property

    Public Function Contains(ByVal id As String) As Boolean
        Return Dictionary.Contains(id)
    End Function

    Private Sub Add(ByVal m As IPluginManager)
        Dictionary(m.GetInfo().Id) = m
    End Sub

    Private Sub LoadInstalled()
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(Telvetia.UAC.Plugin.UAC.AppRoot & "\Extensions", False)
        If Not IsNothing(key) Then
            For Each name As String In key.GetValueNames()
                Try
                    Dim asm As [Assembly] = [Assembly].LoadFrom(CStr(key.GetValue(name)))
                    For Each t As Type In asm.GetExportedTypes()
                        If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IPluginManager).IsAssignableFrom(t) _
                            AndAlso Not IsNothing(t.GetConstructor(Type.EmptyTypes)) Then
                            Add(CType(Activator.CreateInstance(t), IPluginManager))
                        End If
                    Next
                Catch ex As Exception
                    ' A plug-in that cannot be loaded is left out; the others stay usable.
                    Trace.WriteLine("Plug-in " & name & " not loaded: " & ex.Message)
                End Try
            Next
            key.Close()
        End If
        Add(New ExternalCommand)
    End Sub
End Class
