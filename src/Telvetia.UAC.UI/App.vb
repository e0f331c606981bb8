' Main window of a batch file-processing tool. It keeps a list of files and a chosen plug-in with
' its options in a Workspace, and shows the files in a ListView whose items carry FileDetails in
' their Tag. RefreshWorkspace rebuilds the whole list, the icon list and the menu states from the
' current Workspace, so most workspace-level actions end by calling it. Processing runs the
' plug-in synchronously on the UI thread while a progress window runs on its own STA thread. The
' Workspace's FileStatus event advances that window and can stop the run once the window is gone.
Imports System.Math
Imports System.IO
Imports Telvetia.UAC.Plugin

Public Class App

    ''' <summary>
    ''' Captured in the constructor after InitializeComponent; RefreshTitle falls back to these when
    ''' there is no plug-in or the plug-in has no icon.
    ''' </summary>
    Private OriginalTitle As String
    Private OriginalIcon As Icon
    ''' <summary>
    ''' Nothing while the drop pad is closed; set in MenuItem35_Click and cleared again by
    ''' DropPadForm_OnClose.
    ''' </summary>
    Private _DropPad As DropPadForm
    ''' <summary>
    ''' Reset to empty at the start of each ProcessFiles run; FileStatus compares each reported file
    ''' with it so the progress bar moves only when the reported file changes.
    ''' </summary>
    Private _LastProcessedFile As String
    ''' <summary>
    ''' A new progress form and a new thread are created for every ProcessFiles call; FileStatus
    ''' reads both while the run is in progress.
    ''' </summary>
    Private _ProgressForm As ProgressForm.ProgressFormThread
    Private _ProgressFormThread As Threading.Thread

    ''' <summary>
    ''' Declared WithEvents so the WasModified and FileStatus handlers follow whichever Workspace is
    ''' assigned here, including by SetWorkspace and LoadWorkspace.
    ''' </summary>
    Private WithEvents _workspace As New Workspace

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        OriginalTitle = Me.Text
        OriginalIcon = Me.Icon
    End Sub

    ' /////////////////////
    ' GENERAL SECTION
    ' ////////////////////

    Private Property FileSelected() As Boolean
        Get
            Return _FileSelected
        End Get
        Set(ByVal Value As Boolean)
            ' Keeps every selection-dependent menu item and toolbar button enabled exactly when
            ' something is selected.
            _FileSelected = Value
            MenuItem16.Enabled = Value
            MenuItem10.Enabled = Value
            MenuItem33.Enabled = Value
            MenuItem38.Enabled = Value
            ToolBarButton6.Enabled = Value
        End Set
    End Property

    Private _FileSelected As Boolean
    Private _PluginSelected As Boolean

    Private Property PluginSelected() As Boolean
        Get
            Return _PluginSelected
        End Get
        Set(ByVal Value As Boolean)
            ' GetInfo is only called when Value is True, so callers must pass True only when
            ' PluginManager is set; every caller derives Value from an IsNothing check.
            _PluginSelected = Value
            MenuItem14.Visible = Value
            If _PluginSelected Then
                MenuItem14.Text = _workspace.PluginManager.GetInfo().MenuItemTitle
                ' The plug-in help item is enabled only when the plug-in supplies a non-empty
                ' HelpURL.
                MenuItem22.Enabled = Not _workspace.PluginManager.GetInfo.HelpURL = ""
            Else
                MenuItem22.Enabled = False
            End If
            MenuItem23.Enabled = Value
            ToolBarButton8.Enabled = Value
        End Set
    End Property

    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        Me.Close()
    End Sub

    Private Sub MenuItem9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        AddFilesDialog()
    End Sub

    Private Sub AddFile(ByVal file As String)
        AddFiles(New String() {file})
    End Sub

    Private Sub AddFilesDialog()
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            AddFiles(OpenFileDialog1.FileNames)
        End If
    End Sub

    ''' <summary>
    ''' Recurses depth-first: the files directly in d come first, then the files of each subfolder
    ''' in turn, all as full paths.
    ''' </summary>
    Private Function GetSubfolderFiles(ByVal d As DirectoryInfo) As ICollection
        Dim result As New ArrayList
        For Each f As FileInfo In d.GetFiles
            result.Add(f.FullName)
        Next
        For Each d1 As DirectoryInfo In d.GetDirectories
            result.AddRange(GetSubfolderFiles(d1))
        Next
        Return result
    End Function

    Private Sub AddFiles(ByVal files() As String)
        Dim list As New System.Collections.ArrayList
        ' Works on a sorted copy, so the order of the workspace's own Files collection is left
        ' untouched.
        list.AddRange(_workspace.Files)
        Dim c As New CaseInsensitiveComparer
        list.Sort(c)

        ListView1.BeginUpdate()
        Dim e As IEnumerator
        Dim errList As New ArrayList
        e = files.GetEnumerator
        Dim fileList As New ArrayList
        While e.MoveNext
            Dim file As String = e.Current
            ' Folders are expanded into all the files beneath them. Any other path is added as
            ' given, even if it does not exist, and is then shown as not found.
            If Directory.Exists(file) Then
                fileList.AddRange(GetSubfolderFiles(New DirectoryInfo(file)))
            Else
                fileList.Add(file)
            End If
        End While
        e = fileList.GetEnumerator
        While e.MoveNext
            Dim file As String = e.Current
            ' BinarySearch returns the bitwise complement of the insertion point when there is no
            ' match. Example: with list {"a.txt", "c.txt"}, searching "B.txt" returns -2 (Not 1),
            ' so the file is new and goes in at position 1. A search for "A.TXT" returns 0 and is
            ' treated as a duplicate because the comparer ignores case.
            Dim index As Integer = list.BinarySearch(file, c)
            If index < 0 Then
                AddFileDetails(file)
                _workspace.Files.Add(file)
                ' Inserted at Not index, list stays sorted and a later copy in this batch is found.
                list.Insert(Not index, file)
            Else
                ' Duplicates are collected and reported together in one message after the list
                ' update, not one dialog per file.
                errList.Add(file)
            End If
        End While
        ListView1.EndUpdate()
        If errList.Count > 0 Then
            Dim msg As String
            msg = Messages.getString("errDupFiles", _
                String.Join(ControlChars.CrLf, CType(errList.ToArray(GetType(String)), String())))
            MessageBox.Show(msg, Messages.getString("errDupFiles.title"), MessageBoxButtons.OK)
        End If
        ' Any call may have added files, so Remove All is enabled here. RemoveSelectedFiles and
        ' RefreshWorkspace recompute it from the item count.
        MenuItem11.Enabled = True
    End Sub

    Private Sub App_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragOver
        ' Only file drops are accepted; the True argument also accepts data that can be converted
        ' to the file-drop format.
        If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub App_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        Dim data As Object
        ' For FileDrop the data is a string array of paths, which AddFiles receives through
        ' late-bound conversion.
        data = e.Data.GetData(DataFormats.FileDrop, True)
        AddFiles(data)
    End Sub

    Private Sub RefreshWorkspace()
        ' Set first, so the plug-in menu items match the workspace before the list is rebuilt.
        PluginSelected = Not IsNothing(_workspace.PluginManager)

        _workspace.ResetCaches()

        ' Must run before the items are re-added. AddFileDetails appends one icon per existing
        ' file and uses index 0 for missing files, which PrepareIcons makes the no-file icon.
        PrepareIcons()

        ListView1.BeginUpdate()

        ListView1.Items.Clear()

        Dim e As IEnumerator
        e = _workspace.Files.GetEnumerator
        While e.MoveNext
            Dim file As String = e.Current
            AddFileDetails(file)
        End While

        ListView1.EndUpdate()

        ' The list was just cleared and rebuilt, so all enablement is recomputed from scratch
        ' rather than trusted from before.
        FileSelected = ListView1.SelectedIndices.Count > 0
        MenuItem11.Enabled = ListView1.Items.Count > 0
        MenuItem4.Enabled = _workspace.Modified
        ToolBarButton3.Enabled = _workspace.Modified

        MenuItem18.Enabled = Not _workspace.LastLogFile = ""

        MenuItem27.Enabled = Not IsNothing(_workspace.GetCurrentOptions)
        ToolBarButton9.Enabled = MenuItem27.Enabled

        RefreshPluginInfo()
    End Sub

    Private Sub ContextMenu1_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu1.Popup
        ' Paste is offered only when the clipboard holds files. Open file and open folder need a
        ' focused item.
        MenuItem40.Enabled = IsFilesInClipboard()
        Dim hit As ListViewItem = ListView1.FocusedItem
        MenuItem30.Enabled = Not IsNothing(hit)
        MenuItem31.Enabled = Not IsNothing(hit)
    End Sub

    Private Sub MenuItem37_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem37.Click
        AddFilesDialog()
    End Sub

    Private Function IsFilesInClipboard()
        ' Under Mono an empty clipboard gives no data object at all.
        Dim data As IDataObject = Clipboard.GetDataObject
        ' AndAlso keeps GetDataPresent from being called on a missing data object.
        Return Not IsNothing(data) AndAlso data.GetDataPresent(DataFormats.FileDrop, True)
    End Function

    Private Sub PasteFromClipboard()
        If Not IsFilesInClipboard() Then Exit Sub
        Dim data As Object
        ' Files arrive through the same AddFiles path as drag and drop, so folders are expanded
        ' and duplicates are rejected here too.
        data = Clipboard.GetDataObject.GetData(DataFormats.FileDrop, True)
        AddFiles(data)
    End Sub

    Private Sub MenuItem39_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem39.Click, MenuItem40.Click
        PasteFromClipboard()
    End Sub

    ''' <summary>
    ''' Snapshot of one file taken when its item is built; it is kept in ListViewItem.Tag. Size and
    ''' Modified are only filled for existing files, and IsValid stays False for missing ones.
    ''' </summary>
    Private Class FileDetails
        Public FullName As String
        Public Name As String
        Public DirectoryName As String
        Public ShellIcon As Icon
        Public Size As Long
        Public Modified As DateTime
        Public IsExists As Boolean
        Public IsValid As Boolean

        ''' <summary>
        ''' ColumnNo follows the ListView column order: 1 compares size, 2 the folder without case,
        ''' 3 the modification time. 0 and the initial -1 fall to Case Else and compare the item
        ''' text without case. Missing files carry Size 0 and the default date, so they sort as
        ''' smallest and oldest.
        ''' </summary>
        Public Class Comparer
            Implements IComparer
            Public ColumnNo As Integer = -1
            Public Reverse As Boolean = False
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                Dim xx As ListViewItem = CType(x, ListViewItem)
                Dim yy As ListViewItem = CType(y, ListViewItem)
                Dim xr As Integer
                Dim xd As FileDetails = CType(xx.Tag, FileDetails)
                Dim yd As FileDetails = CType(yy.Tag, FileDetails)
                Select Case ColumnNo
                    Case 1
                        xr = xd.Size.CompareTo(yd.Size)
                    Case 2
                        xr = String.Compare(xd.DirectoryName, yd.DirectoryName, True)
                    Case 3
                        xr = DateTime.Compare(xd.Modified, yd.Modified)
                    Case Else
                        xr = String.Compare(xx.Text, yy.Text, True)
                End Select

                ' Reverse negates the result to give descending order. IIf yields an Object that
                ' is converted back to Integer on return.
                Return IIf(Reverse, -xr, xr)

            End Function
        End Class
    End Class

    ''' <summary>
    ''' Builds the snapshot from FileInfo. The workspace's ValidateFileName is consulted only for
    ''' files that exist.
    ''' </summary>
    Private Function GetFileDetails(ByVal file As String) As FileDetails
        Dim result As New FileDetails

        result.FullName = file

        Dim fi As System.IO.FileInfo = New System.IO.FileInfo(file)
        result.Name = fi.Name
        result.DirectoryName = fi.DirectoryName

        If fi.Exists Then
            result.IsExists = True
            result.Size = fi.Length
            result.Modified = fi.LastWriteTime
            result.IsValid = _workspace.ValidateFileName(file)
        Else
            result.IsExists = False
        End If

        Return result

    End Function

    Private Sub AddFileDetails(ByVal file As String)
        Dim fd As FileDetails = GetFileDetails(file)

        Dim li As ListViewItem
        Dim iconIndex As Integer

        ' Four columns matching the Comparer's ColumnNo values: name, size, folder, modified. Size
        ' and modified start empty and are filled only for existing files.
        li = New ListViewItem(New String() {fd.Name, "", fd.DirectoryName, ""})

        If fd.IsExists Then
            li.SubItems(1).Text = fd.Size
            li.SubItems(3).Text = fd.Modified
            ' The icon's index equals the list count before Add. Example: right after PrepareIcons
            ' the count is 1, so the first existing file gets index 1.
            iconIndex = ImageList1.Images.Count
            ImageList1.Images.Add(IconHelper.GetIcon(file))
            li.ImageIndex = iconIndex
        Else 'file not found
            li.SubItems(1).Text = Messages.getString("errNotFound")
            ' Index 0 is the no-file icon that PrepareIcons always puts first.
            li.ImageIndex = 0
            li.BackColor = Color.Yellow
        End If
        li.Tag = fd
        ' Missing files also land here, because IsValid is never set for them, so they show red
        ' text on a yellow background.
        If Not fd.IsValid Then
            li.ForeColor = Color.Red
        End If
        ListView1.Items.Add(li)
    End Sub

    Private Sub App_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set before the first refresh so IconHelper has the application icon available before any
        ' icons are fetched.
        IconHelper.AppIcon = OriginalIcon
        ' A fresh workspace starts unmodified, so closing straight away does not prompt to save.
        _workspace.Modified = False
        RefreshWorkspace()
    End Sub

    'this function prepares icons for actual plugin type
    'all icons need be in this one image list
    Private Sub PrepareIcons()
        ImageList1.Images.Clear()
        ImageList1.Images.Add(IconHelper.GetNoFileIcon)
    End Sub

    Private Sub MenuItem29_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem29.Click
        RefreshWorkspace()
    End Sub

    Private Sub MenuItem13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem13.Click
        ChangePlugin()
    End Sub

    ' /////////////////////
    ' PLUG-IN SECTION
    ' /////////////////////

    'this function call when new plugin selected or workspace modified 
    'to ensure correct plugin title and options are selected
    Private Sub RefreshPluginInfo()
        ' The register item is hidden unless the plug-in's Params flags include
        ' RegistrationRequires.
        MenuItem34.Visible = False
        If Not IsNothing(_workspace.PluginManager) Then
            Dim info As Telvetia.UAC.Plugin.Info = _workspace.PluginManager.GetInfo()
            If Not IsNothing(info) Then
                MenuItem34.Visible = (info.Params And Telvetia.UAC.Plugin.PluginParameters.RegistrationRequires) <> 0
            End If
        End If
        RefreshTitle()
        RefreshPluginOptions()
    End Sub

    'this function fills options verb list
    Private Sub RefreshPluginOptions()
        Dim verbs As String = String.Empty
        If Not IsNothing(_workspace.PluginManager) Then
            Dim key As String = _workspace.PluginManager.GetInfo.Id
            ' Options are stored per plug-in, keyed by the plug-in's Id.
            Dim op As Telvetia.UAC.Plugin.Options = _workspace.PluginOptions(key)
            If Not IsNothing(op) Then
                MenuItem34.Checked = op.Registered
                ' Once registered, the item stays checked and cannot be chosen again.
                MenuItem34.Enabled = Not MenuItem34.Checked
                verbs = op.GetDescription
            End If
        End If
        ' An empty description shows the msgNoOptions placeholder instead of an empty list. Mono
        ' may draw the list while its items change, so drawing waits for UpdateItemsView.
        VerbListBox1.BeginUpdate()
        If Not verbs = "" Then
            Dim s() As String
            ' Each CRLF- or CR-separated line of the description becomes one clickable verb. A
            ' bare LF does not split.
            s = verbs.Split(New String() {ControlChars.CrLf, ControlChars.Cr}, StringSplitOptions.None)
            VerbListBox1.Items.Clear()
            VerbListBox1.Items.AddRange(s)
        Else
            VerbListBox1.Items.Clear()
            VerbListBox1.Items.Add(Messages.getString("msgNoOptions"))
        End If
        VerbListBox1.UpdateItemsView()
        VerbListBox1.EndUpdate()
    End Sub

    'handle user selecting "verb" 
    Private Sub VerbListBox1_ActionSelected(ByVal source As Object, ByVal action As String) Handles VerbListBox1.ActionSelected
        Dim o As Telvetia.UAC.Plugin.Options

        o = _workspace.GetCurrentOptions()
        Try
            ' DoChangeAction returns True only when the options changed. Only then is the list
            ' rebuilt and the workspace marked modified. Exceptions from the plug-in are shown
            ' rather than passed on.
            If o.DoChangeAction(action) Then
                RefreshPluginOptions()
                _workspace.Modified = True
            End If
        Catch ex As Exception
            ShowPluginError(ex)
        End Try
    End Sub

    Private Sub ShowPluginError(ByVal ex As Exception)
        ' Shows the full exception text, including the stack trace.
        MessageBox.Show("Plug-in internal error: " + ControlChars.CrLf + ex.ToString + _
                        "Please, contact plug-in manufacturer")
    End Sub

    ' /////////////////////
    ' WORKSPACE SECTION
    ' /////////////////////

    Private Function SaveWorkspace() As Boolean
        ' A workspace with no path yet has never been saved, so Save becomes Save As.
        If _workspace.Path = "" Then
            Return SaveAsWorkspace()
        End If
        Return _workspace.Save
    End Function

    ''' <summary>
    ''' Returns the result of Workspace.Save, or the default False when the dialog is cancelled.
    ''' SaveWorkspaceConfirm relies on that to keep the window open.
    ''' </summary>
    Private Function SaveAsWorkspace() As Boolean
        SaveUACDialog.FileName = _workspace.Path
        If SaveUACDialog.ShowDialog = DialogResult.OK Then
            Return _workspace.Save(SaveUACDialog.FileName)
        End If
    End Function

    Private Sub OpenWorkspace()
        ' The user is asked about unsaved changes first, and choosing Cancel in that prompt
        ' abandons the open.
        If _workspace.Modified Then
            If Not SaveWorkspaceConfirm() Then
                Return
            End If
        End If
        If OpenUACDialog.ShowDialog = DialogResult.OK Then
            LoadWorkspace(OpenUACDialog.FileName)
        End If
    End Sub

    Private Sub NewWorkspace()
        If _workspace.Modified Then
            If Not SaveWorkspaceConfirm() Then
                Return
            End If
        End If

        SetWorkspace(New Workspace)
    End Sub

    Friend Sub SetWorkspace(ByVal w As Workspace)
        ' Assigning the WithEvents field rewires the event handlers to the new workspace before
        ' the view is rebuilt from it.
        _workspace = w
        RefreshWorkspace()
    End Sub

    Private Sub ChangePlugin()
        Dim f As New SelectPlugin

        If f.ShowDialog() = DialogResult.OK Then
            Dim pluginid As String

            pluginid = f.CurrentPluginId
            ' An empty id from the dialog means an external command. Its options are built from
            ' the dialog's text box and check box and stored under the external plug-in's Id.
            If pluginid = "" Then
                'external plugin selected
                Dim em As New ExternalCommand
                Dim op As Options

                op = em.CreateOptionsInstance
                em.SetOptions(op, f.TextBox1.Text, f.CheckBox1.Checked)

                _workspace.PluginManager = em
                _workspace.PluginOptions(em.GetInfo.Id) = op
            Else
                'internal plugin selected
                _workspace.SetPluginById(pluginid)
            End If
            ' A plug-in change always marks the workspace modified, even when the same plug-in is
            ' chosen again.
            _workspace.Modified = True
            RefreshWorkspace()
        End If
        f.Dispose()
        ' Recomputed even when the dialog was cancelled.
        PluginSelected = Not IsNothing(_workspace.PluginManager)
    End Sub

    Private Sub OptionsDialog()
        Dim op As Options

        op = _workspace.GetCurrentOptions()
        If Not IsNothing(op) Then
            Try
                ' Change returns True only when the user changed something, and only then is the
                ' workspace marked modified.
                If op.Change() Then
                    RefreshPluginOptions()
                    _workspace.Modified = True
                End If
            Catch ex As Exception
                ShowPluginError(ex)
            End Try
        End If
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        SaveWorkspace()
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        OpenWorkspace()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        NewWorkspace()
    End Sub

    Private Sub ProcessAllFiles()
        If _workspace.Files.Count = 0 Then
            System.Windows.Forms.MessageBox.Show( _
                Messages.getString("msgAddFiles"), _
                Messages.getString("msgAddFiles.title"), _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Information)

        Else
            ' Copies the workspace's Files into a string array for ProcessFiles.
            Dim l As New ArrayList
            Dim e As System.Collections.IEnumerator
            e = _workspace.Files.GetEnumerator
            While e.MoveNext
                l.Add(e.Current)
            End While
            ProcessFiles(l.ToArray(GetType(String)))
        End If
    End Sub

    Private Sub ProcessSelectedFiles()
        If ListView1.SelectedItems.Count = 0 Then
            System.Windows.Forms.MessageBox.Show( _
                Messages.getString("msgSelectFiles"), _
                Messages.getString("msgSelectFiles.title"), _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Information)

        Else
            Dim l As New ArrayList

            Dim e As System.Collections.IEnumerator
            e = ListView1.SelectedItems.GetEnumerator
            While e.MoveNext
                Dim item As ListViewItem = e.Current
                ' The item text is only the file name, so the full path is taken from the
                ' FileDetails in the Tag.
                Dim det As FileDetails = item.Tag
                l.Add(det.FullName)
            End While
            ProcessFiles(l.ToArray(GetType(String)))
        End If
    End Sub

    ''' <summary>
    ''' Runs the workspace's plug-in on files while the progress window shows on its own thread.
    ''' </summary>
    Private Sub ProcessFiles(ByVal files As String())
        _ProgressForm = New ProgressForm.ProgressFormThread
        _ProgressForm.f = New ProgressForm
        ' The bar counts files, one step per file change reported through FileStatus.
        _ProgressForm.f.ProgressBar1.Maximum = files.Length
        _ProgressFormThread = New Threading.Thread(AddressOf _ProgressForm.ShowForm)
        ' The progress form runs its own message loop on this thread, which Windows Forms requires
        ' to be single-threaded apartment.
        _ProgressFormThread.SetApartmentState(Threading.ApartmentState.STA)
        _ProgressFormThread.Start()
        ' Cleared before processing, so the first reported file does not advance the bar.
        _LastProcessedFile = String.Empty
        Try
            ' Runs synchronously on this thread. The FileStatus handler updates the progress
            ' window and calls DoEvents so the main window keeps painting.
            _workspace.ProcessFiles(files)
        Catch ex As Exception
            ShowPluginError(ex)
        End Try
        ' The window may not have a handle yet; then its thread is waited for until it has one.
        Do While _ProgressFormThread.IsAlive AndAlso Not _ProgressForm.f.IsHandleCreated
            Threading.Thread.Sleep(10)
        Loop
        If _ProgressFormThread.IsAlive Then
            Try
                ' The form belongs to the progress thread, so Close is marshalled to it with
                ' Invoke.
                _ProgressForm.f.Invoke(New MethodInvoker(AddressOf _ProgressForm.f.Close))
            Catch ex As InvalidOperationException
                ' Closed by the user in the meantime.
            End Try
        End If
        ' Rebuilds the list after the run so sizes, dates and the log menu item reflect the run.
        RefreshWorkspace()
    End Sub

    Private Sub MenuItem15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem15.Click
        ProcessAllFiles()
    End Sub

    Private Sub MenuItem16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem16.Click
        ProcessSelectedFiles()
    End Sub

    Private Sub MenuItem27_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem27.Click
        OptionsDialog()
    End Sub

    Private Sub MenuItem33_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem33.Click
        ProcessSelectedFiles()
    End Sub

    Private Sub ListView1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        FileSelected = ListView1.SelectedIndices.Count > 0
    End Sub

    Private Sub RefreshTitle()
        Dim newTitle As String
        Dim newIcon As Icon
        ' The title comes from the plug-in's Info when a plug-in is set, otherwise from the
        ' window's original title.
        If IsNothing(_workspace.PluginManager) Then
            newTitle = OriginalTitle
        Else
            Dim vi As Info = _workspace.PluginManager.GetInfo
            newTitle = vi.Title
            If Not IsNothing(vi.Icon) Then
                newIcon = vi.Icon
            End If
        End If
        If Not _workspace.Path = "" Then
            ' Only the part after the last backslash is shown. Example: plug-in title "Conv", path
            ' "C:\jobs\a.uac" and unsaved changes give "Conv - a.uac*". No asterisk is shown while
            ' the workspace has no path.
            newTitle &= " - " & _workspace.Path.Substring(_workspace.Path.LastIndexOf("\"c) + 1)
            If _workspace.Modified Then newTitle &= "*"
        End If
        Me.Text = newTitle
        ' newIcon stays Nothing when the plug-in has no icon, and the original icon is restored.
        Me.Icon = IIf(IsNothing(newIcon), OriginalIcon, newIcon)
    End Sub

    Private Sub RemoveSelectedFiles()
        ListView1.BeginUpdate()
        Dim e As IEnumerator
        Dim removeList As New ArrayList
        e = ListView1.SelectedItems.GetEnumerator
        While e.MoveNext
            Dim li As ListViewItem = e.Current
            ' Indexes are collected first and items removed afterwards, because removing items
            ' while enumerating SelectedItems would change that collection.
            removeList.Add(li.Index)
            _workspace.Files.Remove(CType(li.Tag, FileDetails).FullName)
        End While
        Dim i As Integer
        ' Removing from the back of removeList means each removal happens after the ones with
        ' higher positions, so positions still waiting to be removed do not shift; selected items
        ' are enumerated in display order.
        For i = removeList.Count - 1 To 0 Step -1
            ListView1.Items.RemoveAt(CType(removeList(i), Integer))
        Next
        ListView1.EndUpdate()
        MenuItem11.Enabled = ListView1.Items.Count > 0
    End Sub

    Private Sub RemoveAllFiles()
        ' Clearing goes through RefreshWorkspace, so the icon list is reset as well as the items.
        _workspace.Files.Clear()
        RefreshWorkspace()
    End Sub

    Private Sub _workspace_WasModified(ByVal source As Object, ByVal modified As Boolean) Handles _workspace.WasModified
        ' Keeps the title's asterisk and the Save buttons in step with the modified flag whenever
        ' the workspace raises the event.
        RefreshTitle()
        MenuItem4.Enabled = modified
        ToolBarButton3.Enabled = modified
    End Sub

    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem10.Click
        RemoveSelectedFiles()
    End Sub

    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem11.Click
        RemoveAllFiles()
    End Sub

    Private Sub MenuItem38_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem38.Click
        RemoveSelectedFiles()
    End Sub

    Private Sub MenuItem8_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem8.Popup
        MenuItem39.Enabled = IsFilesInClipboard()

    End Sub

    Private Sub App_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If _workspace.Modified Then
            ' An empty workspace with no plug-in closes without a prompt even when flagged
            ' modified. Otherwise Cancel, or a failed or cancelled save, keeps the window open.
            If Not IsNothing(_workspace.PluginManager) Or _
                (_workspace.Files.Count > 0) Then
                e.Cancel = Not SaveWorkspaceConfirm()
            End If
        End If
    End Sub

    Private Function SaveWorkspaceConfirm() As Boolean
        Dim ans As DialogResult
        ans = MessageBox.Show(Messages.getString("warnModified"), _
                              Messages.getString("warnModified.title"), _
                              MessageBoxButtons.YesNoCancel, _
                              MessageBoxIcon.Warning, _
                              MessageBoxDefaultButton.Button1)
        ' No means go on without saving. Yes goes on only if the save succeeds. Cancel, or closing
        ' the box, returns False and stops the caller.
        If ans = DialogResult.No Then
            Return True
        End If
        Return ans = DialogResult.Yes AndAlso SaveWorkspace()
    End Function


    Friend Sub LoadWorkspace(ByVal file As String)
        Dim w As Workspace
        ' Nothing from LoadFromFile means the file could not be read. The current workspace is
        ' then kept and an error is shown.
        w = Workspace.LoadFromFile(file)
        If IsNothing(w) Then
            MessageBox.Show(Messages.getString("errOpenFile"), _
                Messages.getString("errOpenFile.title"), _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            _workspace = w
            RefreshWorkspace()
        End If
        ' Runs on both outcomes, so the plug-in menu items match whichever workspace is current.
        PluginSelected = Not IsNothing(_workspace.PluginManager)
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        SaveAsWorkspace()
    End Sub

    Private Sub ToolBar1_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        ' Buttons are matched by reference; ToolBarButton4 and ToolBarButton7 have no action here.
        If e.Button Is ToolBarButton1 Then
            NewWorkspace()
        ElseIf e.Button Is ToolBarButton2 Then
            OpenWorkspace()
        ElseIf e.Button Is ToolBarButton3 Then
            SaveWorkspace()
        ElseIf e.Button Is ToolBarButton5 Then
            AddFilesDialog()
        ElseIf e.Button Is ToolBarButton6 Then
            RemoveSelectedFiles()
        ElseIf e.Button Is ToolBarButton8 Then
            ProcessAllFiles()
        ElseIf e.Button Is ToolBarButton9 Then
            OptionsDialog()
        End If

    End Sub

    'set plugin by id
    Public Sub SetPlugin(ByVal pluginid As String)
        ' Replaces the plug-in without marking the workspace modified or refreshing the view;
        ' callers must do that if needed.
        _workspace.PluginManager = PluginManagerCollection.CurrentCollection.Item(pluginid)
    End Sub

    'open focused file from listview with associated application
    Public Overloads Sub OpenFile()
        Dim lvi As ListViewItem = ListView1.FocusedItem
        If IsNothing(lvi) Then
            Exit Sub
        End If
        Dim fd As FileDetails = lvi.Tag
        ' Missing files are ignored rather than handed to the shell.
        If Not fd.IsExists Then
            Exit Sub
        End If
        Dim p As New Process
        p.StartInfo.FileName = fd.FullName
        ' The shell opens the file with its associated application through the "open" verb.
        p.StartInfo.UseShellExecute = True
        p.StartInfo.Verb = "open"
        p.Start()
    End Sub

    'open focused file folder
    Public Overloads Sub OpenFileFolder()
        Dim lvi As ListViewItem = ListView1.FocusedItem
        If IsNothing(lvi) Then
            Exit Sub
        End If
        Dim fd As FileDetails = lvi.Tag
        If Not fd.IsExists Then
            Exit Sub
        End If
        Dim p As New Process
        ' Same as OpenFile, but hands the file's folder to the shell, which normally opens it in a
        ' file browser.
        p.StartInfo.FileName = fd.DirectoryName
        p.StartInfo.UseShellExecute = True
        p.StartInfo.Verb = "open"
        p.Start()
    End Sub

    Private Sub MenuItem30_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem30.Click
        OpenFile()
    End Sub

    Private Sub MenuItem31_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem31.Click
        OpenFileFolder()
    End Sub

    Private Sub MenuItem18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem18.Click
        ViewLog()
    End Sub

    Private Sub ViewLog()
        If _workspace.LastLogFile = "" Then
            Exit Sub
        End If
        Try
            Dim ex As Object
            ' Late-bound COM automation of Internet Explorer to show the log file. Any failure,
            ' including IE being unavailable, is shown with the exception message.
            ex = CreateObject("InternetExplorer.Application")
            ex.Visible = True
            ex.Navigate2(_workspace.LastLogFile)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(Messages.getString("errIEFail", ex.Message))
        End Try
    End Sub

    Private Function ShortFilename(ByVal f As String) As String
        If IsNothing(f) Then
            Return String.Empty
        End If
        ' Paths under 70 characters are returned unchanged.
        If f.Length < 70 Then
            Return f
        End If
        ' Starting the search at index 2 skips a leading "\\" or drive prefix. Example:
        ' "C:\long\path\...\file.txt" becomes "C:\...\file.txt", and "\\srv\share\...\f.txt"
        ' becomes "\\srv\...\f.txt".
        Dim f2 As Integer = f.IndexOf("\"c, 2)
        Dim l As Integer = f.LastIndexOf("\"c)
        If f2 < l Then
            f = f.Substring(0, f2 + 1) & "..." & f.Substring(l)
        End If
        Return f
    End Function

    Private Sub _workspace_FileStatus(ByVal source As Object, ByVal File As String, ByVal Status As String) Handles _workspace.FileStatus
        ' The status bar shows every report, even after an abort, because these two lines run
        ' before the abort check.
        StatusBarPanel2.Text = ShortFilename(File)
        StatusBarPanel3.Text = Status
        If _ProgressForm.IsAborted Then Exit Sub
        ' Status updates for the same file, or with an empty file name, only touch the status bar
        ' and leave the progress window alone.
        If Not _LastProcessedFile = File AndAlso Not File = "" Then
            If Not _ProgressFormThread.IsAlive Then
                ' The progress thread ends when the user closes the window. The run is then
                ' flagged as aborted and AbortProcess is thrown out of this event to stop
                ' processing, and later events return early at the IsAborted check.
                _ProgressForm.IsAborted = True
                Throw New AbortProcess
            End If
            With _ProgressForm.f
                .Label1.Text = File
                ' The bar does not move for the first file, because _LastProcessedFile is empty
                ' then, so it counts files already finished. The Maximum check keeps Value in
                ' range.
                If .ProgressBar1.Value < .ProgressBar1.Maximum And Not _LastProcessedFile = "" Then
                    .ProgressBar1.Value += 1
                End If
            End With
            _LastProcessedFile = File
        End If
        ' Processing runs on this thread, so DoEvents lets the main window repaint and respond
        ' between files.
        System.Windows.Forms.Application.DoEvents()
        StatusBar1.Refresh()
    End Sub

    Private Sub MenuItem23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem23.Click
        ShowPluginInfo()
    End Sub

    Private Sub ShowPluginInfo()
        Dim pid As New PluginInfo()

        ' The info dialog is filled from the current plug-in manager before it is shown.
        pid.PopulateFromManager(_workspace.PluginManager)

        pid.ShowDialog()
    End Sub

    Private Sub MenuItem25_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem25.Click
        Dim f As New AboutForm()

        f.ShowDialog()
        f = Nothing
    End Sub

    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        OpenFile()
    End Sub

    Private Sub MenuItem34_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem34.Click
        Dim o As Telvetia.UAC.Plugin.Options

        o = _workspace.GetCurrentOptions()
        Try
            ' Register returns True on success, and only then is the options list rebuilt, which
            ' also disables the register item. The workspace is not marked modified.
            If o.Register() Then
                RefreshPluginOptions()
            End If
        Catch ex As Exception
            ShowPluginError(ex)
        End Try
    End Sub

    Private Sub MenuItem20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem20.Click
        Help.ShowHelpIndex(Me, HelpProvider1.HelpNamespace)
    End Sub

    Private Sub MenuItem22_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem22.Click
        If IsNothing(_workspace.PluginManager) Then Exit Sub
        Dim helpurl As String

        helpurl = _workspace.PluginManager.GetInfo().HelpURL
        ' Help opens only when the plug-in gives a URL; the menu item is disabled otherwise
        ' anyway.
        If helpurl <> "" Then
            Help.ShowHelpIndex(Me, helpurl)
        End If
    End Sub

    Private Sub ListView1_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView1.ColumnClick
        ' The sorter is created on the first column click. A different column sorts ascending;
        ' clicking the same column again flips the direction.
        If IsNothing(ListView1.ListViewItemSorter) Then
            ListView1.ListViewItemSorter = New FileDetails.Comparer
        End If
        With CType(ListView1.ListViewItemSorter, FileDetails.Comparer)
            If .ColumnNo <> e.Column Then
                .ColumnNo = e.Column
                .Reverse = False
            Else
                .Reverse = Not .Reverse
            End If
        End With
        ListView1.Sort()
    End Sub

    Private Sub MenuItem35_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem35.Click
        ' Checked means the pad is open. Closing it leaves the unchecking and the clearing of
        ' _DropPad to DropPadForm_OnClose.
        If MenuItem35.Checked Then
            _DropPad.Close()
        Else
            _DropPad = New DropPadForm
            ' The pad's events are wired to this window, so files dropped on it go through
            ' AddFiles and a double-click brings this window to the front.
            AddHandler _DropPad.OnPadClose, AddressOf DropPadForm_OnClose
            AddHandler _DropPad.OnPadAddFile, AddressOf DropPadForm_OnAddFiles
            AddHandler _DropPad.OnPadDoubleClick, AddressOf DropPadForm_OnDoubleClick
            _DropPad.Show()
            MenuItem35.Checked = True
        End If
    End Sub

    Private Sub DropPadForm_OnClose(ByVal sender As Object, ByVal e As System.EventArgs)
        MenuItem35.Checked = False
        _DropPad = Nothing
    End Sub

    Private Sub DropPadForm_OnDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Activate()
    End Sub

    Private Sub DropPadForm_OnAddFiles(ByVal sender As Object, ByVal files() As String)
        ' Files from the pad get the same folder expansion and duplicate checks as the other ways
        ' of adding files.
        AddFiles(files)
    End Sub
End Class
