Imports Telvetia.UAC.Plugin

''' <summary>
''' Shows the chosen plug-in's title, id, icon, valid files and help address.
''' </summary>
Public Class PluginInfo
    Inherits System.Windows.Forms.Form

    Friend PictureBox1 As New PictureBox
    Friend Label1 As New Label
    Friend Button1 As New Button

    ''' <summary>
    ''' Only lays out the controls; the label and picture stay empty until PopulateFromManager fills
    ''' them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        PictureBox1.SetBounds(12, 12, 32, 32)
        Label1.SetBounds(56, 12, 320, 110)
        Button1.SetBounds(150, 130, 75, 23)
        Button1.Text = "OK"
        Button1.DialogResult = DialogResult.OK
        AcceptButton = Button1
        ClientSize = New Size(388, 165)
        Controls.AddRange(New Control() {PictureBox1, Label1, Button1})
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Plug-in Info"
    End Sub

    Public Sub PopulateFromManager(ByVal m As IPluginManager)
        ' GetInfo is called once here, and that one Info feeds every field below.
        Dim info As Info = m.GetInfo()
        Dim files As String = "all files"
        ' Nothing in ValidFiles shows "all files"; otherwise the patterns are joined, e.g.
        ' {"*.doc", "*.rtf"} gives "*.doc, *.rtf", and an empty array leaves the text blank.
        If Not IsNothing(info.ValidFiles) Then files = String.Join(", ", info.ValidFiles)
        Label1.Text = info.Title & ControlChars.CrLf & "Id: " & info.Id & ControlChars.CrLf & _
            "Valid files: " & files & ControlChars.CrLf & "Help: " & info.HelpURL
        ' Without an icon the picture box keeps its current image.
        If Not IsNothing(info.Icon) Then PictureBox1.Image = info.Icon.ToBitmap()
    End Sub
End Class
