''' <summary>
''' Shows a small borderless pad near the bottom-right corner of the primary screen, clipped to the
''' polygon in BoundPoints. The pad can be dragged from anywhere inside it, and reports activity
''' only through its three events: dropped file paths go to OnPadAddFile, double-clicks go to
''' OnPadDoubleClick, and closing the form (also possible with Ctrl+D) goes to OnPadClose. The clip
''' region is built once in Load, so BoundPoints must be set before the form loads.
''' </summary>
Public Class DropPadForm
    ''' <summary>
    ''' The vertices are in form coordinates, spanning roughly 67 by 66 pixels, and the last point
    ''' repeats the first to close the outline.
    ''' </summary>
    Public BoundPoints() As Point = {New Point(6, 0), New Point(63, 2), New Point(66, 60), New Point(60, 64), New Point(4, 65), New Point(0, 6), New Point(6, 0)}
    Public Event OnPadAddFile(ByVal sender As Object, ByVal files() As String)
    Public Event OnPadClose(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnPadDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
    Const WM_NCHITTEST As Integer = &H84
    Const WM_NCLBUTTONDBLCLK As Integer = &HA3
    Const HTCLIENT As Integer = 1
    Const HTCAPTION As Integer = 2

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case WM_NCHITTEST
                ' The base hit test runs first, so only hits it reports as client area are
                ' relabelled as caption and border hits keep their meaning; the OS then moves the
                ' window when the user drags inside it.
                MyBase.WndProc(m)
                If m.Result.ToInt32 = HTCLIENT Then
                    m.Result = HTCAPTION
                End If
            ' Because the client area reports itself as caption, double-clicks arrive here as
            ' non-client messages rather than as client DoubleClick.
            Case WM_NCLBUTTONDBLCLK
                DropPadForm_DoubleClick(Me, EventArgs.Empty)
                ' The message is not passed to the base procedure, so the default caption
                ' double-click action (maximize or restore) never runs.
                m.Result = 0
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Private Sub DropPadForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        RaiseEvent OnPadClose(Me, EventArgs.Empty)
    End Sub

    Private Sub DropPadForm_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragOver
        ' Only file lists get the Copy effect, so DragDrop fires only for file drops.
        If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub DropPadForm_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop, True), String())

        RaiseEvent OnPadAddFile(Me, files)

    End Sub

    Private Sub DropPadForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On a 1920 by 1080 primary screen this gives Left 1820 and Top 930; Bounds includes the
        ' taskbar area.
        Me.Left() = Screen.PrimaryScreen.Bounds.Right - 100
        Me.Top() = Screen.PrimaryScreen.Bounds.Bottom - 150
        Dim gp As New System.Drawing.Drawing2D.GraphicsPath
        gp.AddLines(BoundPoints)
        Me.Region = New System.Drawing.Region(gp)
    End Sub


    Private Sub DropPadForm_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        RaiseEvent OnPadDoubleClick(Me, EventArgs.Empty)
    End Sub

    Private Sub DropPadForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' KeyData includes the modifier bits, so Ctrl+Shift+D does not match this exact
        ' combination.
        If e.KeyData = Keys.Control + Keys.D Then
            Me.Close()
            e.Handled = True
        End If
    End Sub
End Class
