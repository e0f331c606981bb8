' Owns the plugin's OptionsData and moves it between XML, the dialog, quick prompts and a summary
' text. ToXmlString and FromXmlString round-trip the settings through XmlSerializer, with
' FromXmlString replacing the whole object. Change and DoChangeAction edit the settings in place
' and report whether anything was accepted. GetDescription builds the summary whose {text|action}
' markers name the actions DoChangeAction handles.
Imports Telvetia.UAC.Plugin
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Serialization

Public Class ReplaceOptions
    Inherits Options

    Private _Data As New OptionsData

    ''' <summary>
    ''' Returns the current object, which FromXmlString replaces, so a reference held across a load
    ''' goes stale.
    ''' </summary>
    Friend ReadOnly Property Data() As OptionsData
        Get
            Return _Data
        End Get
    End Property

    Public Overrides Function ToXmlString() As String
        Dim strWriter As New System.IO.StringWriter
        Dim writer As New XmlSerializer(GetType(OptionsData))
        writer.Serialize(strWriter, _Data)
        strWriter.Close()

        ' Reparsing and returning DocumentElement.OuterXml drops the XML declaration the
        ' serializer writes, leaving only the element.
        Dim xmlDoc As New xmlDocument
        xmlDoc.LoadXml(strWriter.ToString())
        Return xmlDoc.DocumentElement.OuterXml
    End Function

    Public Overrides Sub FromXmlString(ByVal xml As String)
        Dim strReader As New System.IO.StringReader(xml)
        Dim reader As New XmlSerializer(GetType(OptionsData))
        _Data = CType(reader.Deserialize(strReader), OptionsData)
        strReader.Close()
    End Sub

    Public Overrides Function Change() As Boolean
        Dim form As New OptionsForm
        form.TextBox1.Text = _Data.Find
        form.TextBox2.Text = _Data.Replace
        ' The combo's selected index and the enum value are used interchangeably, so item order
        ' must follow the enum: SimpleMode 0, WildcardMode 1, RegExpression 2.
        form.ComboBox1.SelectedIndex = _Data.Mode
        form.CheckBox1.Checked = _Data.IgnoreCase
        form.CheckBox2.Checked = _Data.BackupFiles

        Try
            ' Settings change only on OK; cancelling leaves them as they were and returns False,
            ' and the Finally disposes the form on every path.
            If form.ShowDialog() = DialogResult.OK Then
                _Data.Find = form.TextBox1.Text
                _Data.Replace = form.TextBox2.Text
                _Data.Mode = CType(form.ComboBox1.SelectedIndex, OptionsData.ReplaceMode)
                _Data.IgnoreCase = form.CheckBox1.Checked
                _Data.BackupFiles = form.CheckBox2.Checked

                Return True
            End If
            Return False
        Finally
            form.Dispose()
        End Try
    End Function

    Public Overrides Function DoChangeAction(ByVal action As String) As Boolean
        If action = "find" Then
            Dim s As String = InputBox("Enter string to find", "Replace options", _Data.Find)
            ' An empty entry, which is also what InputBox returns on Cancel, keeps the old value,
            ' so neither text can be cleared here.
            If s = "" Then
                Return False
            Else
                _Data.Find = s
                Return True
            End If
        ElseIf action = "replace" Then
            Dim s As String = InputBox("Enter string to replace", "Replace options", _Data.Replace)
            If s = "" Then
                Return False
            Else
                _Data.Replace = s
                Return True
            End If
        ElseIf action = "options" Then
            Return Change()
        End If
        Return False
    End Function

    Public Overrides Function GetDescription() As String
        Dim d As String = "The application will replace "
        Dim find As String = _Data.Find
        Dim repl As String = _Data.Replace
        If find = "" Then
            find = "(none)"
        Else
            find = MakeSaveString(find)
        End If
        If repl = "" Then
            repl = "(none)"
        Else
            repl = MakeSaveString(repl)
        End If

        ' The action after each bar matches a DoChangeAction case: find, replace or options.
        Select Case _Data.Mode
            Case OptionsData.ReplaceMode.SimpleMode
                d &= "{" & find & "|find}"
                d &= " with {" & repl & "|replace}." & vbCr
            Case OptionsData.ReplaceMode.WildcardMode
                d &= " the expression {" & find & "|find}"
                d &= " with {" & repl & "|replace}." & vbCr
            Case OptionsData.ReplaceMode.RegExpression
                d &= " the regular expression {" & find & "|find}" & vbCr
                d &= " with expression {" & repl & "|replace}." & vbCr
        End Select
        If _Data.IgnoreCase Then d &= "Ignore case" & vbCr
        If _Data.BackupFiles Then d &= "Create backup of modified files" & vbCr
        d &= "Change {options|options}." & vbCr
        Return d
    End Function
End Class
