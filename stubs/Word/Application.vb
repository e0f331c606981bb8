' Stand-in for Word's automation object (Word.Application), which W2XML creates with CreateObject
' for .doc and .rtf sources: a document is opened as its text, and saving it as a web page
' (any format) writes that text as the page.
Public Class Application
    Public ReadOnly Documents As New Documents

    Public Sub Quit()
    End Sub
End Class

Public Class Documents
    Public Function Open(ByVal FileName As Object) As Document
        Return New Document With {.Text = IO.File.ReadAllText(CStr(FileName))}
    End Function
End Class

Public Class Document
    Public Text As String

    Public Sub SaveAs(ByVal FileName As Object, ByVal FileFormat As Object)
        IO.File.WriteAllText(CStr(FileName), Text)
    End Sub

    Public Sub Close()
    End Sub
End Class
