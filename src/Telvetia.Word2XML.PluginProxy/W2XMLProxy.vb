' Loads a Word-to-XML plugin manager by reflection from an assembly path kept in the machine
' registry, then uses it to convert one file at a time into an XML file in the output folder named
' by the plugin options. The options come from the manager and are cached in a private field. They
' are filled lazily from a per-user, per-assembly isolated storage file. ModifyOptions writes them
' back to that file, and SetOptionsFromXML replaces the cache. The constructor must succeed first,
' because every other member relies on the manager it creates. Log lines raised by the plugin
' during a conversion are gathered into one string and shown in a dialog or carried in
' W2XmlProxyException.
Imports Telvetia.UAC.Plugin
Imports Telvetia.Word2XML
Imports Microsoft.Win32
Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Windows.Forms

Public Class W2XmlProxyException
    Inherits System.Exception

    ''' <summary>
    ''' Holds the plugin log text gathered during the failed conversion; SetOptionsFromXML passes an
    ''' empty string.
    ''' </summary>
    Public logmessage As String

    Public Sub New(ByVal msg As String, ByVal innerexception As Exception, ByVal logmsg As String)
        MyBase.New(msg, innerexception)
        logmessage = logmsg
    End Sub
End Class

Public Class W2XmlProxy


    Private mgr As IPluginManager

    Private opt As Options

    ''' <summary>
    ''' Reset at the start of each ImportFile call and appended to by the PutLog handler.
    ''' </summary>
    Private logmsgs As String

    Private Const configName As String = "w2xml.config"

    Private Sub PutLogEventHandler(ByVal source As System.Object, ByVal category As String, ByVal message As String)
        ' Each message becomes its own line; source and category are ignored.
        logmsgs += message + vbNewLine
    End Sub

    Public Function ImportFile(ByVal filename As String) As String
        Return ImportFile(filename, True, False)
    End Function

    Public Function ImportFile(ByVal filename As String, ByVal showDialogs As Boolean) As String
        Return ImportFile(filename, showDialogs, False)
    End Function

    ''' <summary>
    ''' Returns the output path, or Nothing when the user declines to overwrite or an error was
    ''' shown in a dialog; without dialogs, errors are rethrown wrapped.
    ''' </summary>
    Public Function ImportFile(ByVal filename As String, ByVal showDialogs As Boolean, ByVal overwrite As Boolean) As String
        Dim p As Telvetia.UAC.Plugin.Plugin

        Dim optionsXml As XmlDocument

        Dim optPath As String

        logmsgs = String.Empty

        Try
            optionsXml = New XmlDocument()

            ' The options are serialized and reparsed so that the output folder can be read as the
            ' OutputPath child of the root element, whatever the root is named.
            optionsXml.LoadXml(Me.GetOptions().ToXmlString())

            optPath = optionsXml.SelectSingleNode("/*/OutputPath").InnerText

            Dim f As String = Path.GetFileName(filename)

            ' For example, "C:\in\report.docx" gives "report.xml", which is then combined with
            ' OutputPath into something like "D:\out\report.xml"; the source folder is dropped.
            Dim outpath As String = Path.ChangeExtension(f, ".xml")

            Dim outfilepath As String

            outfilepath = Path.Combine(optPath, outpath)

            If File.Exists(outfilepath) Then
                If showDialogs Then
                    Dim result As DialogResult = MessageBox.Show("File " & outfilepath & " already exists. Do you want overwrite?", "Warning", MessageBoxButtons.YesNo)
                    If result <> Windows.Forms.DialogResult.Yes Then Return Nothing
                Else
                    If Not overwrite Then
                        Throw New Exception(String.Format("File {0} already exists", outfilepath))
                    End If
                End If

                ' Deleting first means the existence check after ProcessFiles can only pass for a
                ' newly written file.
                File.Delete(outfilepath)
            End If

            ' A fresh plugin instance is made on each call from the current cached options.
            p = mgr.CreateInstance(Me.GetOptions())

            AddHandler p.PutLog, AddressOf PutLogEventHandler

            p.ProcessFiles(New String() {filename})

            RemoveHandler p.PutLog, AddressOf PutLogEventHandler

            ' The file's presence is the only test of success used here.
            If Not File.Exists(outfilepath) Then
                Throw New Exception("Output file was not created")
            End If

            Return outfilepath
        Catch ex As Exception
            If showDialogs Then
                MessageBox.Show("Error during converting of: " & ex.Message & vbNewLine & logmsgs, "Error")
            Else
                Throw New W2XmlProxyException("Error during converting of: " & filename, ex, logmsgs)
            End If
        End Try

        Return Nothing
    End Function

    Public Sub ModifyOptions()
        opt = GetOptions()
        If opt.Change Then
            Dim buffer As String = opt.ToXmlString

            ' Uses the same user-and-assembly scope as GetOptions, so this is the file it later
            ' reads.
            Dim store As IsolatedStorage.IsolatedStorageFile = _
                IsolatedStorage.IsolatedStorageFile.GetStore( _
                               IsolatedStorage.IsolatedStorageScope.User Or _
                               IsolatedStorage.IsolatedStorageScope.Assembly, _
                               Nothing, Nothing)

            Dim writer As New StreamWriter( _
                       New IsolatedStorage.IsolatedStorageFileStream( _
                       configName, FileMode.Create, store))
            Try
                writer.Write(buffer)
            Finally
                writer.Close()
                store.Close()
            End Try
        End If
    End Sub

    Public Sub RunW2Xml()
        Telvetia.UAC.Plugin.UAC.AppStart("Telvetia.Word2XML")
    End Sub

    Public ReadOnly Property IsRegistered() As Boolean
        Get
            Return Me.GetOptions.Registered
        End Get
    End Property

    Public Sub New()
        ' Opens the key read-only; its UAC.Word2XML value holds the plugin assembly path, and a
        ' missing key or value makes construction fail.
        Dim localKey As RegistryKey = _
               Registry.LocalMachine.OpenSubKey( _
                   Telvetia.UAC.Plugin.UAC.AppRoot & "\Extensions", False)

        Dim pluginPath As String
        pluginPath = CStr(localKey.GetValue("UAC.Word2XML"))
        localKey.Close()

        Dim asm As Assembly

        asm = Assembly.LoadFrom(pluginPath)

        Dim pluginType As System.Type

        ' The type name must match exactly, and GetType returns Nothing when it is not found.
        pluginType = asm.GetType("TelveTia.Word2XML.WordXMLPluginManager")

        Dim cinfo As ConstructorInfo

        ' The manager type needs a public parameterless constructor.
        cinfo = pluginType.GetConstructor(System.Type.EmptyTypes)

        mgr = CType(cinfo.Invoke(New Object() {}), IPluginManager)

    End Sub

    Private Function GetOptions() As Options
        ' Built once; later calls return the same object until SetOptionsFromXML replaces it.
        If IsNothing(opt) Then
            ' The manager's defaults stay in effect whenever the saved file is missing or
            ' unreadable.
            opt = mgr.CreateOptionsInstance
            Dim storage As IsolatedStorage.IsolatedStorageFile = Nothing
            Try
                storage = IsolatedStorage.IsolatedStorageFile.GetStore( _
                    IsolatedStorage.IsolatedStorageScope.User Or _
                    IsolatedStorage.IsolatedStorageScope.Assembly, _
                    Nothing, Nothing)

                Dim reader As New StreamReader( _
                            New IsolatedStorage.IsolatedStorageFileStream( _
                            configName, FileMode.Open, storage))

                Dim buffer As String

                Try
                    buffer = reader.ReadToEnd
                Finally
                    reader.Close()
                End Try

                opt.FromXmlString(buffer)
            Catch ex As Exception
                ' Any failure, including a first run with no saved file, is only traced.
                Trace.WriteLine("Caution : Option Not Found...possible invalid options")
            Finally
                If storage IsNot Nothing Then storage.Close()
            End Try
        End If

        Return opt
    End Function

    Public Sub SetOptionsFromXML(fragment As String)
        Try
            ' This replaces the cached options without writing them to isolated storage, and
            ' only once the fragment has been read.
            Dim fromFragment As Options = mgr.CreateOptionsInstance
            fromFragment.FromXmlString(fragment)
            opt = fromFragment
        Catch ex As Exception
            ' The log text is empty because no plugin ran.
            Throw New W2XmlProxyException("Impossible to set options", ex, String.Empty)
        End Try
    End Sub

End Class
