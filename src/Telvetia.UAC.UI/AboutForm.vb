''' <summary>
''' Shows the program's name and version.
''' </summary>
Public Class AboutForm
    Inherits System.Windows.Forms.Form

    Friend Label1 As New Label
    Friend Button1 As New Button

    Public Sub New()
        MyBase.New()
        ' The version shown is that of the assembly defining AboutForm, read once when the form is
        ' built, not that of the program hosting it.
        Dim name As Reflection.AssemblyName = GetType(AboutForm).Assembly.GetName()
        Label1.SetBounds(12, 12, 300, 40)
        Label1.Text = "Universal Application Console" & ControlChars.CrLf & "Version " & name.Version.ToString()
        Button1.SetBounds(125, 60, 75, 23)
        Button1.Text = "OK"
        ' With DialogResult set, a click closes a ShowDialog call and returns OK; AcceptButton
        ' makes Enter do the same.
        Button1.DialogResult = DialogResult.OK
        AcceptButton = Button1
        ClientSize = New Size(324, 95)
        Controls.AddRange(New Control() {Label1, Button1})
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = "About"
    End Sub
End Class
