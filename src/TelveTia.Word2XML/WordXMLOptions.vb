Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization
Imports Telvetia.UAC.Plugin

''' <summary>
''' The W2XML options: a WordXMLOptionsData, stored as its XmlSerializer XML.
''' </summary>
Public Class WordXMLOptions
    Inherits Options

    ''' <summary>
    ''' The current options object; FromXmlString and a confirmed Change replace it with a new
    ''' instance, so a reference taken earlier from Data keeps pointing at the old one.
    ''' </summary>
    Private _Data As New WordXMLOptionsData

    Friend ReadOnly Property Data() As WordXMLOptionsData
        Get
            Return _Data
        End Get
    End Property

    Public Overrides Function ToXmlString() As String
        Return Serialize(_Data)
    End Function

    Public Overrides Sub FromXmlString(ByVal xml As String)
        _Data = Deserialize(xml)
    End Sub

    ''' <summary>
    ''' XmlSerializer writes into a StringWriter, and the text is then parsed into an XmlDocument so
    ''' that the root element's OuterXml can be returned without anything that came before the root.
    ''' </summary>
    Private Shared Function Serialize(ByVal data As WordXMLOptionsData) As String
        Dim sw As New StringWriter
        Dim ser As New XmlSerializer(GetType(WordXMLOptionsData))
        ser.Serialize(sw, data)
        ' The declaration is dropped, so the XML can stand inside a workspace file.
        Dim doc As New XmlDocument
        doc.LoadXml(sw.ToString())
        Return doc.DocumentElement.OuterXml
    End Function

    ''' <summary>
    ''' Reads XML in the shape Serialize writes; XmlSerializer throws InvalidOperationException when
    ''' the text does not match WordXMLOptionsData.
    ''' </summary>
    Private Shared Function Deserialize(ByVal xml As String) As WordXMLOptionsData
        Dim ser As New XmlSerializer(GetType(WordXMLOptionsData))
        Dim data As WordXMLOptionsData = CType(ser.Deserialize(New StringReader(xml)), WordXMLOptionsData)
        ' Mode is not serialized.
        data.RecalculateMode()
        Return data
    End Function

    ''' <summary>
    ''' The options dialog works on a copy, which replaces the options on OK.
    ''' </summary>
    Public Overrides Function Change() As Boolean
        ' The round trip through Serialize and Deserialize gives the dialog a separate copy, so
        ' preset and check-box edits made before Cancel never reach _Data. Only what XmlSerializer
        ' writes is copied, and Mode is rebuilt.
        Dim form As New WordXMLOptionsForm(Deserialize(Serialize(_Data)))
        If form.ShowDialog() = DialogResult.OK Then
            ' When ShowDialog returns OK, Ok_Click has already run and copied the folder and XSL
            ' text boxes into the copy.
            _Data = form.Data
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Action names match the "{text|action}" links that GetDescription builds. The result is True
    ''' only when the options actually changed.
    ''' </summary>
    Public Overrides Function DoChangeAction(ByVal action As String) As Boolean
        If action = "outputpath" Then
            Dim s As String = FolderSelector.Show(_Data.OutputPath)
            ' An empty string from the folder selector counts as cancel, and choosing the same
            ' folder counts as no change.
            If s = "" OrElse s = _Data.OutputPath Then Return False
            _Data.OutputPath = s
            Return True
        ElseIf action = "options" Then
            Return Change()
        End If
        Return False
    End Function

    Public Overrides Function GetDescription() As String
        ' Lines are separated by vbCr, and text in braces is a link written as "text|action".
        Dim d As String = "Convert Word documents and web pages to XML in the folder" & vbCr
        d &= "{" & MakeSaveString(_Data.OutputPath) & "|outputpath}" & vbCr
        ' The Custom mode is not named as a preset in the description.
        If _Data.Mode <> ListMode.Custom Then d &= "Preset: " & _Data.Mode.ToString() & vbCr
        If _Data.ApplyXSL Then d &= "Apply XSL " & _Data.XSLFileName & vbCr
        d &= "Change {all options|options}"
        Return d
    End Function
End Class

''' <summary>
''' The options dialog: the preset, one check box per IncludeInList option, the output folder and
''' the XSL file.
''' </summary>
Friend Class WordXMLOptionsForm
    Inherits Form

    ''' <summary>
    ''' This is the copy passed in by Change; the handlers write straight into it.
    ''' </summary>
    Friend ReadOnly Data As WordXMLOptionsData
    Friend ComboBox1 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend CheckedListBox1 As New CheckedListBox With {.CheckOnClick = True}
    Friend TextBox1 As New TextBox
    Friend CheckBox1 As New CheckBox With {.Text = "Apply XSL"}
    Friend TextBox2 As New TextBox
    ''' <summary>
    ''' Entry i is the field shown by check box i, because both lists are filled in the same loop.
    ''' </summary>
    Private _Fields As New List(Of FieldInfo)
    ''' <summary>
    ''' Set while the code itself moves controls, so that the handlers do not treat those changes as
    ''' user edits and feed them back into Data.
    ''' </summary>
    Private _Updating As Boolean
    ''' <summary>
    ''' The array order fixes the combo indexes; index 0, Custom, is also the fallback.
    ''' </summary>
    Private Shared ReadOnly Presets As ListMode() = {ListMode.Custom, ListMode.AllInfo, ListMode.AllInfoButStyles, ListMode.MinInfoAddProp, ListMode.MinInfo}

    Public Sub New(ByVal data As WordXMLOptionsData)
        MyBase.New()
        Me.Data = data
        Text = "W2XML Options"
        ClientSize = New Size(420, 460)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Dim browse As New Button With {.Text = "Browse..."}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        AcceptButton = ok
        CancelButton = cancel
        Dim preset As New Label With {.Text = "Preset:"}
        Dim folder As New Label With {.Text = "Output folder:"}
        preset.SetBounds(12, 15, 90, 20)
        ComboBox1.SetBounds(105, 12, 303, 21)
        CheckedListBox1.SetBounds(12, 42, 396, 290)
        folder.SetBounds(12, 345, 90, 20)
        TextBox1.SetBounds(105, 342, 220, 20)
        browse.SetBounds(333, 340, 75, 23)
        CheckBox1.SetBounds(12, 372, 90, 20)
        TextBox2.SetBounds(105, 372, 303, 20)
        ok.SetBounds(240, 420, 75, 23)
        cancel.SetBounds(333, 420, 75, 23)
        Controls.AddRange(New Control() {preset, ComboBox1, CheckedListBox1, folder, TextBox1, browse, CheckBox1, TextBox2, ok, cancel})
        For Each p As ListMode In Presets
            ComboBox1.Items.Add(p.ToString())
        Next
        ' Only public fields carrying IncludeInList get a check box. Their values are read with
        ' CBool and written as Boolean, so they must be Boolean fields.
        For Each fi As FieldInfo In GetType(WordXMLOptionsData).GetFields()
            Dim attrs As Object() = fi.GetCustomAttributes(GetType(IncludeInListAttribute), False)
            If attrs.Length > 0 Then
                _Fields.Add(fi)
                CheckedListBox1.Items.Add(CType(attrs(0), IncludeInListAttribute).Description)
            End If
        Next
        TextBox1.Text = data.OutputPath
        CheckBox1.Checked = data.ApplyXSL
        TextBox2.Text = data.XSLFileName
        ' ShowData runs before the handlers are attached, so filling the controls does not change
        ' Data.
        ShowData()
        AddHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        AddHandler CheckedListBox1.ItemCheck, AddressOf CheckedListBox1_ItemCheck
        AddHandler browse.Click, AddressOf Browse_Click
        AddHandler ok.Click, AddressOf Ok_Click
    End Sub

    ''' <summary>Shows the preset and the check boxes from Data.</summary>
    Private Sub ShowData()
        _Updating = True
        ' A Mode that is not in Presets makes IndexOf return -1, and Math.Max turns that into 0,
        ' which selects Custom.
        ComboBox1.SelectedIndex = Math.Max(0, Array.IndexOf(Presets, Data.Mode))
        For i As Integer = 0 To _Fields.Count - 1
            CheckedListBox1.SetItemChecked(i, CBool(_Fields(i).GetValue(Data)))
        Next
        _Updating = False
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _Updating Then Exit Sub
        ' ShowData then rereads every listed field, so the check boxes show what SetMode changed.
        Data.SetMode(Presets(ComboBox1.SelectedIndex))
        ShowData()
    End Sub

    Private Sub CheckedListBox1_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        If _Updating Then Exit Sub
        ' ItemCheck fires before the item's checked state changes, so e.NewValue, not the list's
        ' current state, holds the value being set.
        _Fields(e.Index).SetValue(Data, e.NewValue = CheckState.Checked)
        Data.RecalculateMode()
        ' The combo box is updated under _Updating so that SelectedIndexChanged does not call
        ' SetMode and overwrite the box the user just toggled.
        _Updating = True
        ComboBox1.SelectedIndex = Math.Max(0, Array.IndexOf(Presets, Data.Mode))
        _Updating = False
    End Sub

    Private Sub Browse_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty result leaves the folder text as it was.
        Dim s As String = FolderSelector.Show(TextBox1.Text)
        If s <> "" Then TextBox1.Text = s
    End Sub

    Private Sub Ok_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The text boxes and the XSL check box reach Data only on OK. Their other edits take no
        ' part in preset recalculation.
        Data.OutputPath = TextBox1.Text
        Data.ApplyXSL = CheckBox1.Checked
        Data.XSLFileName = TextBox2.Text
    End Sub
End Class
