''' <summary>
''' The progress window of a run. It lives on its own thread (ProgressFormThread), so closing it
''' ends that thread, which App takes as the request to abort.
''' </summary>
Public Class ProgressForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar

    Public Sub New()
        MyBase.New()
        Label1 = New System.Windows.Forms.Label
        ProgressBar1 = New System.Windows.Forms.ProgressBar
        Label1.Location = New System.Drawing.Point(12, 12)
        Label1.Size = New System.Drawing.Size(376, 32)
        ProgressBar1.Location = New System.Drawing.Point(12, 52)
        ProgressBar1.Size = New System.Drawing.Size(376, 20)
        ClientSize = New System.Drawing.Size(400, 86)
        Controls.AddRange(New System.Windows.Forms.Control() {Label1, ProgressBar1})
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Text = "Processing (close to abort)"
    End Sub

    Public Class ProgressFormThread
        Public f As ProgressForm
        Public IsAborted As Boolean

        ''' <summary>Runs on the progress thread: shows f until it is closed.</summary>
        Public Sub ShowForm()
            System.Windows.Forms.Application.Run(f)
        End Sub
    End Class
End Class
