' Owner-drawn ListBox that shows each string item as a row of plain text runs and clickable link
' runs written as {text|action}, and raises ActionSelected when a link is clicked. Items are
' parsed lazily into VerbPart arrays with measured pixel widths and cached in ItemsParts.
' OnDrawItem lays the parts out left to right by those widths, and OnMouseMove walks the same
' widths to find the part under the pointer. SetPosition records the hovered item, part index and
' action, which OnDrawItem uses for highlighting and OnMouseDown uses to fire the event. After
' Items change, UpdateItemsView must be called so the cache is rebuilt.
Imports System.ComponentModel
Public Class VerbListBox
    Inherits System.Windows.Forms.ListBox

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed

    End Sub

#Region " Public Properties "

    ''' <summary>
    ''' Index of the hovered part within its item's VerbPart array, counting plain and link parts
    ''' alike; -1 when nothing is hovered.
    ''' </summary>
    Private _SelectedItemPos As Integer

    Public ReadOnly Property SelectedItemPos() As Integer
        Get
            Return _SelectedItemPos
        End Get
    End Property

    ''' <summary>
    ''' Action of the hovered link part, or empty when the pointer is not over a link; OnMouseDown
    ''' reports this value.
    ''' </summary>
    Private _Action As String

    Public ReadOnly Property Action() As String
        Get
            Return _Action
        End Get
    End Property
#End Region

#Region " Items parts processing "
    ''' <summary>
    ''' One VerbPart array per item, in Items order; Nothing means it must be rebuilt before use.
    ''' </summary>
    Dim ItemsParts As ArrayList

    Private Sub UpdateInternalStructures()
        ItemsParts = New ArrayList
        Dim e1 As IEnumerator = Me.Items.GetEnumerator
        While e1.MoveNext
            Dim s As String = CType(e1.Current, String)
            ItemsParts.Add(SplitIntoParts(s))
        End While
    End Sub

    ''' <summary>
    ''' Created once and kept for the control's lifetime, used only to measure text widths.
    ''' </summary>
    Private _Graphics As Drawing.Graphics

    Private Function GetImageGraphics() As Drawing.Graphics
        If IsNothing(_Graphics) Then
            _Graphics = Me.CreateGraphics
        End If
        Return _Graphics
    End Function

    Private Function GetDrawFont() As Drawing.Font
        Return New Drawing.Font(Me.Font, FontStyle.Regular)
    End Function

    ''' <summary>
    ''' Example: "Open {file|open} now" gives three parts: "Open ", the link "file" with action
    ''' "open", and " now". Inside link text "||" stands for "|" and "|}" stands for "}", and the
    ''' action ends at the first "}". If malformed markup throws, an "[Internal Error]" part is
    ''' added after the parts already parsed.
    ''' </summary>
    Private Function SplitIntoParts(ByVal s As String) As VerbPart()
        Dim l As ArrayList = New ArrayList
        Dim NowFont As Drawing.Font = GetDrawFont()

        Try
            Dim i As Integer = 0
            While i < s.Length
                Dim NextTag As Integer = s.IndexOf("{"c, i)
                Dim Text As String
                If NextTag < 0 Then
                    Text = s.Substring(i)
                Else
                    Text = s.Substring(i, NextTag - i)
                End If
                If Text <> "" Then
                    Dim p As VerbPart = New VerbPart
                    p.Text = Text
                    p.Width = CInt(GetImageGraphics.MeasureString(Text, NowFont).Width)
                    l.Add(p)
                End If
                If NextTag < 0 Then Exit While
                i = NextTag + 1
                NextTag = s.IndexOf("|"c, i)
                ' A "|" followed by "|" or "}" is escaped text, so the search resumes two
                ' characters later.
                While s.Chars(NextTag + 1) = "|" Or s.Chars(NextTag + 1) = "}"
                    NextTag = s.IndexOf("|"c, NextTag + 2)
                End While
                Text = s.Substring(i, NextTag - i).Replace("|}", "}").Replace("||", "|")
                i = NextTag + 1
                NextTag = s.IndexOf("}"c, i)
                Dim ActionPart As VerbPart = New VerbPart
                ActionPart.Text = Text
                ActionPart.Action = s.Substring(i, NextTag - i)
                ActionPart.Width = CInt(GetImageGraphics.MeasureString(Text, NowFont).Width)
                l.Add(ActionPart)
                i = NextTag + 1
            End While
        Catch ex As Exception
            Dim p As VerbPart = New VerbPart
            p.Text = "[Internal Error]"
            p.Width = CInt(GetImageGraphics.MeasureString(p.Text, NowFont).Width)
            l.Add(p)
        End Try
        NowFont.Dispose()

        Return l.ToArray(GetType(VerbPart))

    End Function
#End Region

    Public Overrides Property DrawMode() As System.Windows.Forms.DrawMode
        Get
            Return MyBase.DrawMode
        End Get
        Set(ByVal Value As System.Windows.Forms.DrawMode)

            ' OnDrawItem only runs in owner-draw modes, so any other value is rejected with an
            ' exception.
            If Value <> Windows.Forms.DrawMode.OwnerDrawFixed Then
                Throw New Exception("Illegal value for DrawMode for this control")
            End If
            MyBase.DrawMode = Value

        End Set
    End Property

    Protected Overloads Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)

        If IsNothing(ItemsParts) Then UpdateInternalStructures()

        If e.Index < 0 Then Exit Sub

        Dim ia As VerbPart() = CType(Me.ItemsParts(e.Index), VerbPart())

        Dim NowFont As Drawing.Font = GetDrawFont()

        Dim ie As IEnumerator = ia.GetEnumerator
        Dim x As Integer = e.Bounds.X
        Dim i As Integer = 0
        While ie.MoveNext
            Dim p As VerbPart = CType(ie.Current, VerbPart)
            ' Plain parts have Action Nothing, which VB string comparison treats as equal to "".
            If p.Action = "" Then
                e.Graphics.DrawString(p.Text, NowFont, Brushes.Black, x, e.Bounds.Y)
            Else

                ' The yellow highlight appears only when both this part index and this row match
                ' the hovered position recorded by SetPosition.
                If i = _SelectedItemPos And e.Index = Me.SelectedIndex Then
                    e.Graphics.FillRectangle(Brushes.Yellow, x, e.Bounds.Y, p.Width, e.Bounds.Height)
                End If

                Dim LinkFont As Drawing.Font = New Drawing.Font(NowFont, FontStyle.Underline)

                e.Graphics.DrawString(p.Text, LinkFont, Brushes.Blue, x, e.Bounds.Y)
                LinkFont.Dispose()
            End If

            ' Parts sit back to back using the widths measured at parse time, the same widths
            ' OnMouseMove uses for hit-testing.
            x += p.Width
            i += 1

        End While
        NowFont.Dispose()

    End Sub

    ' This code does not support scrollbar and meaningfull GDI for multiline strings 

    Private Sub SetPosition(ByVal index As Integer, ByVal pos As Integer, ByVal ActionString As String)
        ' Hovering moves the list selection to the hovered item; a repaint happens only when a
        ' link was or is now hovered, because hovering plain text changes no drawing.
        If index <> Me.SelectedIndex Or pos <> _SelectedItemPos Then
            Me.SelectedIndex = index
            _SelectedItemPos = pos
            If _Action <> "" Or ActionString <> "" Then
                Me.Invalidate()
            End If
        End If
        ' The action and the cursor are refreshed on every move, even when the position is
        ' unchanged.
        _Action = ActionString
        If _Action <> "" Then
            Me.Cursor = Cursors.Hand
        Else
            Me.Cursor = Cursors.Default
        End If

    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim i As Integer = IndexFromPoint(e.X, e.Y)
        If i < 0 Then
            SetPosition(-1, -1, String.Empty)
            Exit Sub
        End If

        If IsNothing(ItemsParts) Then UpdateInternalStructures()

        Dim Line As VerbPart() = CType(ItemsParts(i), VerbPart())

        Dim SelectedPart As VerbPart = Nothing

        Dim x As Integer = e.X
        Dim Pos As Integer = 0
        Dim e1 As IEnumerator = Line.GetEnumerator
        While e1.MoveNext
            Dim p As VerbPart = CType(e1.Current, VerbPart)
            ' Example: part widths 30, 25, 40 and X = 40 leave x at 10 after the first part, so
            ' Pos 1, the second part, is chosen.
            If x < p.Width Then
                SelectedPart = p
                Exit While
            End If
            x -= p.Width
            Pos += 1
        End While

        ' A pointer to the right of the last part counts as no hover.
        If IsNothing(SelectedPart) Then
            SetPosition(-1, -1, String.Empty)
            Exit Sub
        End If

        SetPosition(i, Pos, SelectedPart.Action)

    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        SetPosition(-1, -1, String.Empty)
    End Sub


#Region " ActionSelected event "
    Public Event ActionSelected(ByVal source As Object, ByVal action As String)

    ''' <summary>
    ''' Uses the action recorded by the last mouse move rather than a fresh hit test.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If _Action <> "" Then
            RaiseEvent ActionSelected(Me, _Action)
        End If
    End Sub

    ''' <summary>
    ''' The next draw or mouse move re-parses every item.
    ''' </summary>
    Public Sub UpdateItemsView()
        ItemsParts = Nothing
    End Sub

    Public Class VerbPart
        Public Text As String
        Public Action As String
        Public Width As Integer
    End Class

#End Region

End Class
