' Holds a project made of a list of file paths, an options object per plug-in id and the active
' plug-in manager, saves it as an XML workspace file and runs the active plug-in over files. Any
' change to Files marks the workspace modified and raises WasModified; Save clears the flag, and
' LoadFromFile suppresses it while rebuilding. File-name checks use regexes built from the active
' plug-in's wildcard patterns, cached until the plug-in changes. ProcessFiles creates a plug-in
' instance with the current options and turns its PutLog messages into an HTML log file, raising
' FileStatus for progress.
Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports Telvetia.UAC.Plugin
Imports uacPlugin = Telvetia.UAC.Plugin

Public Class Workspace

#Region " Public Properties "

    Protected _Path As String

    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property


    Protected _Modified As Boolean
    ''' <summary>
    ''' True only inside LoadFromFile, where it blocks the Modified setter so files added during
    ''' loading do not mark the workspace changed.
    ''' </summary>
    Protected _LoadState As Boolean = False

    Public Event WasModified(ByVal source As Object, ByVal modified As Boolean)

    Public Property Modified() As Boolean
        Get
            Return _Modified
        End Get
        Set(ByVal Value As Boolean)
            ' WasModified is raised only on an actual change; while loading, the assignment is
            ' ignored entirely.
            If Value <> _Modified And Not _LoadState Then
                _Modified = Value
                RaiseEvent WasModified(Me, Value)
            End If
        End Set
    End Property

    Private _PluginOptions As Hashtable = New Hashtable

    ''' <summary>
    ''' Options keyed by plug-in id; an unknown id returns Nothing, and assignment adds or replaces
    ''' the entry without touching Modified.
    ''' </summary>
    Default Public Property PluginOptions(ByVal plugin As String) As uacPlugin.Options
        Get
            If _PluginOptions.Contains(plugin) Then
                Return CType(_PluginOptions(plugin), uacPlugin.Options)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As uacPlugin.Options)
            _PluginOptions(plugin) = Value
        End Set
    End Property

    Private _PluginManager As uacPlugin.IPluginManager

    Public Property PluginManager() As uacPlugin.IPluginManager
        Get
            Return _PluginManager
        End Get
        Set(ByVal Value As uacPlugin.IPluginManager)
            _PluginManager = Value
            ' The file-name patterns come from the manager, so the regex cache is dropped on every
            ' assignment.
            ResetCaches()
        End Set
    End Property

    ''' <summary>
    ''' Its Changed event fires from the CollectionBase hooks that run before an add, remove, set or
    ''' clear is applied, so handlers still see the old contents.
    ''' </summary>
    Public Class FileCollection
        Inherits System.Collections.CollectionBase

        Public Event Changed(ByVal source As Object)

        Public Overridable Function Add(ByVal value As String) As Integer
            Return List.Add(value)
        End Function

        Public Overridable Sub Remove(ByVal value As String)
            List.Remove(value)
        End Sub

        Default Public Overridable Property Item(ByVal index As Integer) As String
            Get
                Return CType(List(index), String)
            End Get
            Set(ByVal Value As String)
                List(index) = Value
            End Set
        End Property

        Protected Overrides Sub OnClear()
            RaiseEvent Changed(Me)
        End Sub

        Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
            RaiseEvent Changed(Me)
        End Sub

        Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
            RaiseEvent Changed(Me)
        End Sub

        Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
            RaiseEvent Changed(Me)
        End Sub


        ''' <summary>
        ''' Returns a new array, so later changes to the collection do not affect it.
        ''' </summary>
        Public Function GetNames() As String()
            Dim l As String() = CType(Array.CreateInstance(GetType(String), List.Count), String())
            List.CopyTo(l, 0)
            Return l
        End Function
    End Class

    Private WithEvents _Files As FileCollection = New FileCollection

    Public ReadOnly Property Files() As FileCollection
        Get
            Return _Files
        End Get
    End Property

    Private Sub _Files_Changed(ByVal source As Object) Handles _Files.Changed
        Modified = True
    End Sub

#End Region

#Region " Public methods "
    Public Function GetCurrentOptions() As uacPlugin.Options
        ' Returns Nothing when no plug-in is active or when the active plug-in has no stored
        ' options.
        If IsNothing(PluginManager) Then Return Nothing
        Return Me.PluginOptions(PluginManager.GetInfo.Id)
    End Function

    Public Function Save() As Boolean
        Return Save(Path)
    End Function

    Public Function Save(ByVal filename As String) As Boolean
        ' The path is updated before writing, so it holds the new name even if writing throws;
        ' Modified is cleared only after a complete write.
        _Path = filename
        ' Writes a workspace element holding a files element with one file element per entry (name
        ' attribute) and a plugins element with the active id and one plugin element per stored
        ' options object, the layout LoadFromFile reads back.
        Dim w As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.UTF8)
        Try
            w.WriteStartDocument(True)
            w.WriteStartElement("workspace")
            ' Writing files collection
            w.WriteStartElement("files")

            Dim enn As IEnumerator = Files.GetEnumerator
            While enn.MoveNext
                Dim FileEntry As String = CType(enn.Current, String)
                w.WriteStartElement("file")
                w.WriteAttributeString("name", FileEntry)
                w.WriteEndElement()
            End While
            w.WriteEndElement()

            ' Writing plug-in options
            w.WriteStartElement("plugins")
            If Not IsNothing(Me.PluginManager) Then
                w.WriteAttributeString("active", Me.PluginManager.GetInfo.Id)
            End If
            Dim de As IDictionaryEnumerator = _PluginOptions.GetEnumerator
            Do While de.MoveNext
                Dim PluginId As String = CType(de.Key, String)
                Dim Options As uacPlugin.Options = DirectCast(de.Value, uacPlugin.Options)
                ' Entries stored as Nothing, as when a plug-in's CreateOptionsInstance returned
                ' Nothing, are left out.
                If Not IsNothing(Options) Then
                    w.WriteStartElement("plugin")
                    w.WriteAttributeString("id", PluginId)
                    Try
                        ' The options XML is inserted unescaped, so the file loads back only if
                        ' that text is well-formed.
                        w.WriteRaw(Options.ToXmlString)
                    Catch ex As Exception
                        ' XML comments may not contain "--", so runs of hyphens are collapsed to
                        ' one before the message becomes a comment.
                        Dim exmessage As String = Regex.Replace(ex.Message, "\-+", "-")
                        w.WriteComment("exception during options saving: " & exmessage)
                    End Try
                    w.WriteEndElement()
                End If
            Loop
            w.WriteEndElement()

            w.WriteEndElement()
            w.WriteEndDocument()

        Finally
            w.Close()
        End Try
        Modified = False
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing if anything throws, discarding the partly built workspace; options for ids
    ''' missing from the current PluginManagerCollection are dropped.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal filename As String) As Workspace
        Dim w As Workspace = New Workspace
        Try
            Dim p As XmlTextReader = New XmlTextReader(filename)
            ' With no resolver, DTDs and external entities referenced by the file are not fetched.
            p.XmlResolver = Nothing
            w._LoadState = True
            Try
                p.ReadStartElement("workspace")
                p.ReadStartElement("files")
                ' Each file element is read for its name attribute, and Read moves to the next
                ' node; the loop ends at the first node that is not a file start element.
                If p.IsStartElement("file") Then
                    Do
                        Dim FileEntry As String = p.GetAttribute("name")
                        w.Files.Add(FileEntry)
                        p.Read()
                    Loop While p.IsStartElement("file")
                    p.ReadEndElement()
                End If

                If p.IsStartElement("plugins") Then
                    Dim ActivePlugin As String = p.GetAttribute("active")
                    If Not p.IsEmptyElement Then
                        p.Read()
                        Do While p.IsStartElement("plugin")
                            Dim PluginId As String = p.GetAttribute("id")
                            ' ReadInnerXml returns the element's content and moves the reader past
                            ' its end tag, ready for the next plugin element.
                            Dim OptionXml As String = p.ReadInnerXml

                            If PluginManagerCollection.CurrentCollection.Contains(PluginId) Then
                                Dim m As uacPlugin.IPluginManager = PluginManagerCollection.CurrentCollection(PluginId)
                                Dim o As uacPlugin.Options = m.CreateOptionsInstance
                                If Not IsNothing(o) Then
                                    Try
                                        ' Unreadable options are ignored, keeping the defaults
                                        ' from CreateOptionsInstance.
                                        o.FromXmlString(OptionXml)
                                    Catch ex As Exception
                                    End Try
                                End If
                                w(PluginId) = o
                            End If
                        Loop
                    Else
                        ' For an empty plugins element the reader moves past it, so the following
                        ' ReadEndElement consumes the end of workspace instead.
                        p.Read()
                    End If
                    p.ReadEndElement()
                    ' Runs after the options are loaded, so SetPluginById finds the stored entry
                    ' and keeps it instead of creating defaults.
                    If ActivePlugin <> "" Then w.SetPluginById(ActivePlugin)

                End If
            Finally
                w._LoadState = False
                p.Close()
            End Try
            w._Modified = False
            w._Path = filename
            Return w
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compiled regexes for the active plug-in's ValidFiles patterns; Nothing means they must be
    ''' rebuilt.
    ''' </summary>
    Dim _ValidateFilesCache As ArrayList

    Friend Sub ResetCaches()
        _ValidateFilesCache = Nothing
    End Sub

    ''' <summary>
    ''' Unknown ids are ignored; an options object already stored for the id is kept, otherwise a
    ''' new default one is created.
    ''' </summary>
    Public Sub SetPluginById(ByVal id As String)
        If PluginManagerCollection.CurrentCollection.Contains(id) Then
            PluginManager = PluginManagerCollection.CurrentCollection(id)
            If Not _PluginOptions.Contains(id) Then
                Dim m As uacPlugin.IPluginManager = PluginManagerCollection.CurrentCollection(id)
                Dim o As uacPlugin.Options = m.CreateOptionsInstance
                PluginOptions(id) = o
            End If
        End If
    End Sub

    Private Function GetValidateFilesExprs() As ICollection
        If IsNothing(_ValidateFilesCache) Then
            _ValidateFilesCache = New ArrayList
            If Not IsNothing(PluginManager) Then
                Dim Validator As String() = PluginManager.GetInfo().ValidFiles
                If Not IsNothing(Validator) Then
                    'These patterns will be stored
                    Dim e1 As IEnumerator = Validator.GetEnumerator
                    While e1.MoveNext
                        Dim s As String = CType(e1.Current, String)
                        ' Example: "*.vb" becomes ".*\.vb". Backslash and dot are escaped, and *
                        ' and ? become .* and ., while other regex characters pass through
                        ' unchanged; patterns that fail to compile are skipped. The result is
                        ' unanchored, so "*.vb" also matches "a.vbx".
                        s = s.Replace("\", "\\").Replace(".", "\.")
                        s = s.Replace("*", ".*").Replace("?", ".")
                        Try
                            Dim r As Regex = New Regex(s, RegexOptions.IgnoreCase)
                            _ValidateFilesCache.Add(r)
                        Catch ex As Exception
                        End Try
                    End While
                End If
            End If
        End If
        Return _ValidateFilesCache
    End Function

    Public Function ValidateFileName(ByVal filename As String) As Boolean
        Dim Validators As ICollection = GetValidateFilesExprs()
        ' With no usable patterns or no active plug-in, every name is accepted.
        If Validators.Count = 0 Then Return True
        Dim e2 As IEnumerator = Validators.GetEnumerator
        While e2.MoveNext
            Dim r As Regex = DirectCast(e2.Current, Regex)
            If r.IsMatch(filename) Then Return True
        End While
        Return False
    End Function

    ''' <summary>
    ''' True only when each name passes; an empty array gives True.
    ''' </summary>
    Public Function ValidateFileNames(ByVal files As String()) As Boolean
        Dim e2 As IEnumerator = files.GetEnumerator
        While e2.MoveNext
            If Not ValidateFileName(CType(e2.Current, String)) Then Return False
        End While
        Return True
    End Function

    Public Event FileStatus(ByVal source As Object, ByVal File As String, ByVal Status As String)

    ''' <summary>
    ''' A "file" message closes any open pre block and starts a heading for that file; other
    ''' categories go into a pre block opened on demand, "link" becomes an anchor and "info" is
    ''' written without a category prefix. FileStatus reports the current file and the message text
    ''' before its first carriage return, with an empty status for the "file" message itself.
    ''' </summary>
    Private Sub Plugin_Log(ByVal source As Object, ByVal category As String, ByVal message As String)
        If category = "file" Then
            If _InsidePre Then
                _LogWriter.WriteLine("</pre>")
            End If
            _InsidePre = False
            _CurrentFile = message
            _LogWriter.WriteLine("<h2 class=" & category & ">" & message & "</h2>")
            RaiseEvent FileStatus(Me, _CurrentFile, String.Empty)
        Else
            If Not _InsidePre Then
                _LogWriter.WriteLine("<pre>")
                _InsidePre = True
            End If
            If category = "link" Then
                _LogWriter.WriteLine("<a href=" & """" & message & """" & ">" & message & "</a>")
            Else
                If category <> "info" Then
                    _LogWriter.Write(category & ": ")
                End If
                _LogWriter.WriteLine(message)
            End If
            RaiseEvent FileStatus(Me, _CurrentFile, message.Split(Chr(13))(0))
        End If
    End Sub

    ''' <summary>
    ''' Deletes only the temporary log recorded by an earlier run; a user-chosen LogFileName is
    ''' never recorded here, so it is not deleted. Delete failures are ignored.
    ''' </summary>
    Private Sub DeleteLastLogFile()
        If LastLogFile = "" Then Exit Sub
        Try
            File.Delete(LastLogFile)
        Catch
            ' All exceptions are ignored
        End Try
        LastLogFile = ""
    End Sub

    Private _LogWriter As TextWriter
    Private _CurrentFile As String
    Private _InsidePre As Boolean

    ''' <summary>
    ''' When empty, ProcessFiles writes uac_log.htm in the temp folder and records it in
    ''' LastLogFile.
    ''' </summary>
    Public LogFileName As String
    Friend LastLogFile As String = String.Empty

    Public Sub ProcessFiles(ByVal files As String())
        DeleteLastLogFile()

        Dim AssemblyInfo As FileInfo
        Dim LogPath As String
        If LogFileName <> "" Then
            LogPath = LogFileName
        Else
            LogPath = System.IO.Path.GetTempPath & "uac_log.htm"
            LastLogFile = LogPath
        End If
        ' Overwrites any existing file at LogPath.
        _LogWriter = New StreamWriter(LogPath)

        Dim Title As String = "Log file - " & DateTime.Now

        AssemblyInfo = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' The stylesheet link points at logfile.css beside the executing assembly.
        Dim StylesheetFileName As String = AssemblyInfo.DirectoryName & "\logfile.css"

        _LogWriter.WriteLine("<html><head><title>" & Title & "</title>" & _
                "<link rel=stylesheet href=" & """" & StylesheetFileName & """" & _
                " type=text/css></head><body><h1>" & _
                Title & "</h1>")
        ' Reset on each run because Plugin_Log tracks whether a pre block is open.
        _InsidePre = False
        Try
            Try
                If Not IsNothing(PluginManager) Then
                    Dim options As uacPlugin.Options = Me.GetCurrentOptions
                    Dim plugin As uacPlugin.Plugin = PluginManager.CreateInstance(options)
                    AddHandler plugin.PutLog, AddressOf Plugin_Log
                    ' Log messages reach Plugin_Log through the PutLog handler while this call
                    ' runs.
                    plugin.ProcessFiles(files)
                Else
                    Plugin_Log(Me, "error", "Plug-in is not selected")
                    ' A missing plug-in is logged and then takes the same AbortProcess path as a
                    ' plug-in abort, ending with a warning.
                    Throw New uacPlugin.AbortProcess
                End If
            Catch ex As uacPlugin.AbortProcess
                Plugin_Log(Me, "warn", "Process was aborted")
            End Try
            ' Exceptions other than AbortProcess skip these closing tags, but Finally still closes
            ' the writer.
            If _InsidePre Then
                _LogWriter.WriteLine("</pre>")
            End If
            _LogWriter.WriteLine("</body></html>")
        Finally
            _LogWriter.Close()
        End Try
    End Sub
#End Region

End Class
