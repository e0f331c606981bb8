' Rewrites files using the settings held in the ReplaceOptions given at construction. ProcessFile
' reads a whole file, passes the text to the shared Replace function, optionally moves the
' original aside as a .bak file, then writes the result in the encoding it read. Replace maps each
' mode to a plain string replace or a Regex call, escaping the find text where the mode is not a
' full regular expression.
Imports System.Windows.Forms
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text


Public Class Plugin
    Inherits Telvetia.UAC.Plugin.Plugin


    Protected Overrides Sub ProcessFile(ByVal file As String)
        Dim data As OptionsData = DirectCast(Options, ReplaceOptions).Data
        Dim result As Integer = 0
        ' An empty find string leaves the file untouched and makes no backup.
        If data.Find <> "" Then
            ' Encoding.Default is only a fallback: a byte order mark overrides it, and
            ' CurrentEncoding is read after ReadToEnd so the write keeps the detected encoding.
            Dim fs As New StreamReader(file, Encoding.Default, True)
            Dim s As String = fs.ReadToEnd()
            Dim enc As Encoding = fs.CurrentEncoding
            fs.Close()

            'Replace
            s = Replace(s, data.Mode, data.Find, data.Replace, data.IgnoreCase)

            If data.BackupFiles Then
                Dim bakFile As String = file & ".bak"
                ' File.Move throws if the target exists, so an older backup is deleted first.
                If System.IO.File.Exists(bakFile) Then
                    System.IO.File.Delete(bakFile)
                End If
                System.IO.File.Move(file, bakFile)
            End If
            Dim fw As New StreamWriter(file, False, enc)
            fw.Write(s)
            fw.Close()
        End If
    End Sub

    Friend Shared Function Replace(ByVal s As String, ByVal mode As OptionsData.ReplaceMode, ByVal find As String, ByVal repl As String, ByVal ignoreCase As Boolean) As String
        Select Case mode
            Case OptionsData.ReplaceMode.SimpleMode
                If ignoreCase Then
                    ' Escapes every non-word character so the text matches literally, and doubles
                    ' $ so the replacement is not read as a group reference.
                    find = Regex.Replace(find, "(\W)", "\$1")
                    repl = repl.Replace("$", "$$")
                    Return Regex.Replace(s, find, repl, RegexOptions.IgnoreCase)
                Else
                    Return s.Replace(find, repl)
                End If

            Case OptionsData.ReplaceMode.WildcardMode
                find = Regex.Replace(find, "(\W)", "\$1")
                ' After escaping, * and ? appear as \* and \?, so they become .* and .; for
                ' example a*b becomes a.*b.
                find = find.Replace("\*", ".*").Replace("\?", ".")
                repl = repl.Replace("$", "$$")
                If ignoreCase Then
                    Return Regex.Replace(s, find, repl, RegexOptions.IgnoreCase)
                Else
                    Return Regex.Replace(s, find, repl)
                End If

            Case OptionsData.ReplaceMode.RegExpression
                If ignoreCase Then
                    Return Regex.Replace(s, find, repl, RegexOptions.IgnoreCase)
                Else
                    Return Regex.Replace(s, find, repl)
                End If
        End Select
        Return Nothing
    End Function

    Public Sub New(ByVal opt As Telvetia.UAC.Plugin.Options)
        MyBase.new(opt)
    End Sub
End Class
