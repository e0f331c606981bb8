' Holds the external-command settings: a command line and whether its output goes to the log. The
' settings round-trip through a small XML form with an options root holding command and capturelog
' elements. They can be edited in the full dialog, or one at a time through the action names
' embedded in the GetDescription text, which DoChangeAction handles.
Imports Telvetia.UAC.Plugin

Imports System.Xml
Imports System.IO


Partial Public Class ExternalCommand
    Friend Class ECOptions
        Inherits Telvetia.UAC.Plugin.Options

        ''' <summary>
        ''' The command template may contain %1 placeholders, which ECPlugin.ProcessFile replaces
        ''' with the file path; an empty value means no command has been entered yet.
        ''' </summary>
        Public cmd As String
        Public capturelog As Boolean
        ' Conversion from Xml

        Public Overrides Sub FromXmlString(ByVal xml As String)
            ' Parse xml to get simple values

            Dim s As New StringReader(xml)
            Dim xtr As XmlTextReader
            xtr = New XmlTextReader(s)
            ' With no resolver, nothing external is fetched while parsing.
            xtr.XmlResolver = Nothing
            Dim ss As String
            ' The reads expect exactly the sequence ToXmlString writes; missing or reordered
            ' elements make the reader throw.
            xtr.ReadStartElement("options")
            cmd = xtr.ReadElementString("command")
            ss = xtr.ReadElementString("capturelog")
            ' Boolean.Parse accepts the "True" or "False" text that ToXmlString produces, ignoring
            ' case.
            capturelog = Boolean.Parse(ss)
            xtr.ReadEndElement()
            xtr.Close()
            s.Close()
        End Sub

        ' Conversion to Xml

        Public Overrides Function ToXmlString() As String
            ' Create simple xml from options preserving inner CRLF

            Dim s As New StringWriter
            Dim xtw As XmlTextWriter
            xtw = New XmlTextWriter(s)
            xtw.WriteStartElement("options")
            xtw.WriteElementString("command", cmd)
            ' The Boolean is converted implicitly to the string "True" or "False".
            xtw.WriteElementString("capturelog", capturelog)
            xtw.WriteEndElement()
            xtw.Close()
            s.Close()
            ' The StringWriter still returns its accumulated text after Close.
            Return s.ToString()
        End Function

        ' Customized change options dialogbox
        Public Overrides Function Change() As Boolean
            Dim dlg As New ExternalCommandForm
            ' Covert options to dialogbox
            dlg.TextBox1.Text = cmd
            dlg.CheckBox1.Checked = capturelog
            Try
                ' The fields change only when the dialog returns OK; Cancel leaves them as they
                ' were and returns False. The Finally block disposes the dialog on both paths.
                If dlg.ShowDialog() = DialogResult.OK Then
                    ' Return checked results
                    cmd = dlg.TextBox1.Text
                    capturelog = dlg.CheckBox1.Checked
                    Return True
                End If
                Return False
            Finally
                dlg.Dispose()
            End Try
        End Function


        ''' <summary>
        ''' The return value is True when the action was applied and False for unknown actions. For
        ''' "cmd", an empty reply (which is also what InputBox gives on Cancel) keeps the old
        ''' command and returns False.
        ''' </summary>
        Public Overrides Function DoChangeAction(ByVal action As String) As Boolean
            If action = "onlog" Then
                capturelog = True
                Return True
            ElseIf action = "offlog" Then
                capturelog = False
                Return True
            ElseIf action = "cmd" Then
                Dim r As String
                r = InputBox("External Command Line", "External Command Options", Me.cmd)
                If r <> "" Then
                    Me.cmd = r
                    Return True
                End If
            ElseIf action = "options" Then
                Return Me.Change
            End If
            Return False
        End Function

        Public Overrides Function GetDescription() As String

            Dim s As String
            ' Lines are separated by vbCr, and each {text|action} segment pairs the visible text
            ' with one of the action names DoChangeAction accepts.
            s = "Process the files running following command line" + vbCr
            If Me.cmd = "" Then
                s += "{(press here to enter)|cmd}" + vbCr
            Else
                s += "{" + MakeSaveString(Me.cmd) + "|cmd}" + vbCr
            End If

            ' The link shows the current state but carries the opposite action: with capture on,
            ' it reads "on" and sends "offlog", so activating it toggles the flag.
            s += "Capture output to log file is " + CStr(IIf(capturelog, "{on|offlog}", "{off|onlog}")) + vbCr

            s += "You can change {all options|options}"
            Return s
        End Function
    End Class
End Class
