' Stand-in for the InternetExplorer.Application automation object, which App.ViewLog creates with
' CreateObject: Navigate2 reports the address on standard output and, when Visible, shows the
' page's text in a window.
Public Class Application
    Public Visible As Boolean

    Public Sub Navigate2(ByVal url As Object)
        Console.WriteLine("InternetExplorer.Application: " & CStr(url))
        If Not Visible Then Exit Sub
        Dim f As New Form With {.Text = CStr(url), .Size = New Size(640, 480)}
        Dim t As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
        t.Text = IO.File.ReadAllText(CStr(url))
        f.Controls.Add(t)
        f.Show()
    End Sub
End Class
