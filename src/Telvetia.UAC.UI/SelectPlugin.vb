' A dialog where the user either picks a registered plug-in from a list or enters a command,
' optionally by browsing for a file. On load it fills the list from
' PluginManagerCollection.CurrentCollection and skips ExternalCommand entries. Each item's Tag
' holds its collection key, and its image comes from a shared ImageList. The two radio buttons
' decide which input area is enabled, and the Closing handler checks that input only when the
' dialog closes with OK.
Imports System.Windows.Forms
Imports Telvetia.UAC.Plugin
Imports System.ComponentModel


Public Class SelectPlugin

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Returns the collection key stored in the first selected item's Tag. It returns an empty
    ''' string when nothing is selected or when RadioButton2 (the command option) is checked, so
    ''' callers can read empty as "no plug-in chosen".
    ''' </summary>
    Public ReadOnly Property CurrentPluginId() As String
        Get
            If (ListView1.SelectedItems.Count = 0) Or RadioButton2.Checked Then Return String.Empty
            Return CStr(ListView1.SelectedItems(0).Tag)
        End Get
    End Property

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If Me.OpenFileDialog1.ShowDialog = DialogResult.OK Then
            Me.TextBox1.Text = Me.OpenFileDialog1.FileName
        End If
    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        ChangeType()
    End Sub

    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        ChangeType()
    End Sub
    ''' <summary>
    ''' Both radio buttons' CheckedChanged handlers call this, so only one input area is usable at a
    ''' time: the list when RadioButton1 is checked, Panel1 otherwise.
    ''' </summary>
    Private Sub ChangeType()
        Dim checked As Boolean = Me.RadioButton1.Checked
        Me.ListView1.Enabled = checked
        Me.Panel1.Enabled = Not checked
    End Sub

    Private Sub SelectPlugin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Finally block always pairs BeginUpdate with EndUpdate, so the list redraws even if
        ' enumerating the plug-ins throws.
        Me.ListView1.BeginUpdate()
        Try
            Me.ListView1.Items.Clear()
            ' Both are cleared so image indexes start again, and index 0 is always the application
            ' icon used as a fallback.
            Me.ImageList1.Images.Clear()
            Me.ImageList1.Images.Add(Telvetia.UAC.UI.IconHelper.GetAppIcon())
            Dim mi As IDictionaryEnumerator = PluginManagerCollection.CurrentCollection.GetEnumerator()
            While mi.MoveNext()
                ' The test compares exact types, so a subclass of ExternalCommand would still be
                ' listed.
                If Not (CObj(mi.Value).GetType Is GetType(ExternalCommand)) Then
                    Dim icon As Object
                    Dim name As String = CStr(mi.Key)
                    Dim lvi As ListViewItem
                    With CType(mi.Value, IPluginManager)
                        icon = .GetInfo().Icon
                        lvi = New ListViewItem(.GetInfo().Title())
                        lvi.ImageIndex = 0
                        If Not IsNothing(icon) Then
                            ' Only a System.Drawing.Icon is added. Any other icon object leaves
                            ' the item on index 0.
                            If icon.GetType Is GetType(System.Drawing.Icon) Then
                                ' Count read before Add is the index the new icon will get. With
                                ' the app icon and two plug-in icons already loaded, Count is 3,
                                ' and the new icon lands at 3.
                                lvi.ImageIndex = Me.ImageList1.Images.Count
                                ImageList1.Images.Add(icon)
                            End If
                        End If
                    End With
                    ' The key, not the displayed title, is stored here because CurrentPluginId
                    ' returns it.
                    lvi.Tag = name
                    ListView1.Items.Add(lvi)
                End If
            End While
        Finally
            Me.ListView1.EndUpdate()
        End Try
    End Sub

    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        ' Double-clicking an item does the same as clicking Button1.
        Me.Button1.PerformClick()
    End Sub

    Private Sub SelectPlugin_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Only an OK close is checked. Any other close passes through.
        If Not Me.DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
        If Me.RadioButton1.Checked Then
            If Me.ListView1.SelectedIndices.Count = 0 Then
                MessageBox.Show("Select one of the existing plug-ins", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' Setting Cancel keeps the dialog open so the user can correct the choice.
                e.Cancel = True
            End If
        Else
            If Me.TextBox1.Text = "" Then
                MessageBox.Show("Type the command", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                e.Cancel = True
            End If
        End If
    End Sub
End Class
