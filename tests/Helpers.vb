Imports System.IO
Imports Telvetia.UAC.Plugin

''' <summary>Runs a plug-in as the console does and collects its log.</summary>
Public Class PluginRun
    ''' <summary>
    ''' There is one entry per logged message, in the order the plug-in logged them. Element 0 is
    ''' the category and element 1 is the message text.
    ''' </summary>
    Public ReadOnly Entries As New List(Of String())
    Public ReadOnly Plugin As Telvetia.UAC.Plugin.Plugin

    Public Sub New(mgr As IPluginManager, optionsXml As String)
        Dim opt As Options = mgr.CreateOptionsInstance()
        ' Passing Nothing keeps the manager's default options.
        If optionsXml IsNot Nothing Then opt.FromXmlString(optionsXml)
        Plugin = mgr.CreateInstance(opt)
        AddHandler Plugin.PutLog, Sub(s, c, m) Entries.Add(New String() {c, m})
    End Sub

    ''' <summary>
    ''' Returns the same object, so a run can be built and started in one expression.
    ''' </summary>
    Public Function Run(ParamArray files As String()) As PluginRun
        Plugin.ProcessFiles(files)
        Return Me
    End Function

    ''' <summary>
    ''' Joins the categories with commas, for example file,error, so a test can check their order in
    ''' one comparison.
    ''' </summary>
    Public Function Categories() As String
        Return String.Join(",", Entries.Select(Function(e) e(0)))
    End Function
End Class

Public Module TestFiles
    ''' <summary>A new empty folder under the system's temporary folder.</summary>
    Public Function NewFolder() As String
        ' The GUID in N format is 32 hex digits with no hyphens, so each call yields a distinct
        ' folder. The folders are never removed.
        Dim d As String = Path.Combine(Path.GetTempPath(), "uactest", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Public Function WriteFile(folder As String, name As String, text As String) As String
        Dim f As String = Path.Combine(folder, name)
        File.WriteAllText(f, text)
        Return f
    End Function
End Module
