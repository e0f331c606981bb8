' Renders EquationRows and EquationMatrix as MathML mtable elements, rendering each cell into its
' own mtd through the visitor. ProcessRows puts each sub item on its own row. ProcessMatrix reads
' cells in row-major order and turns alignment and border codes into table attributes.
Imports System
Imports System.Xml
Friend Class MathMLTable
    Public Shared Sub ProcessRows(ByVal v As IEquationVisitor, ByVal c As EquationRows, ByVal parent As XmlElement)
        Dim doc As XmlDocument = parent.OwnerDocument
        Dim tbl As XmlElement = doc.CreateElement("mtable", Constants.MathMLNS)
        ' Center and EqualSign add no attribute and leave the MathML default; DotSign aligns right
        ' like Right.
        Select Case c.Align
            Case AlignType.Left
                tbl.SetAttribute("columnalign", "left")
            Case AlignType.Center, AlignType.EqualSign
            Case AlignType.Right, AlignType.DotSign
                tbl.SetAttribute("columnalign", "right")
        End Select
        For Each t As EquationObject In c.SubItems
            Dim tr As XmlElement = doc.CreateElement("mtr", Constants.MathMLNS)
            Dim td As XmlElement = doc.CreateElement("mtd", Constants.MathMLNS)
            v.ProceedChild(t, td)
            tr.AppendChild(td)
            tbl.AppendChild(tr)
        Next
        parent.AppendChild(tbl)
    End Sub

    Public Shared Sub ProcessMatrix(ByVal v As IEquationVisitor, ByVal c As EquationMatrix, ByVal parent As XmlElement)
        Dim doc As XmlDocument = parent.OwnerDocument

        ' One enumerator feeds cells row by row, so SubItems must hold at least Rows times Cols
        ' items in row-major order.
        Dim s As IEnumerator = c.SubItems.GetEnumerator()
        Dim tbl As XmlElement = doc.CreateElement("mtable", Constants.MathMLNS)
        Dim totalBaseline As String
        Dim totalColAlign As String
        ' An Align or VAlign outside the listed values leaves the string Nothing, which VB
        ' compares equal to "", so that attribute is skipped.
        Select Case c.Align
            Case AlignType.Left
                totalColAlign = "left"
            Case AlignType.Center, AlignType.EqualSign
                totalColAlign = "center"
            Case AlignType.Right, AlignType.DotSign
                totalColAlign = "right"
        End Select
        Select Case c.VAlign
            Case VAlignType.Top
                totalBaseline = "top"
            Case VAlignType.Middle
                totalBaseline = "baseline"
            Case VAlignType.Bottom
                totalBaseline = "bottom"
        End Select

        Dim temp As New System.Text.StringBuilder

        'handle rowalign
        If totalBaseline <> "" AndAlso c.Rows > 0 Then
            ' Writes one value per row with a leading space, then ToString(1, ...) drops that
            ' space, e.g. 2 rows with Top give "top top"; Middle maps to baseline.
            temp.Length = 0
            For i As Integer = 0 To c.Rows - 1
                temp.Append(" "c).Append(totalBaseline)
            Next
            tbl.SetAttribute("rowalign", temp.ToString(1, temp.Length - 1))
        End If
        'handle colalign
        If totalColAlign <> "" Then
            temp.Length = 0
            For j As Integer = 0 To c.Cols - 1
                temp.Append(" "c).Append(totalColAlign)
            Next
            tbl.SetAttribute("columnalign", temp.ToString(1, temp.Length - 1))
        End If
        'check if there is any borders
        Dim hasBorders As Boolean = False
        ' Borders are read at indices 0 through Rows and 0 through Cols; a non-None entry at any
        ' of them turns on border output.
        For k As Integer = 0 To c.Rows
            If c.RowBorders(k) <> BorderType.None Then
                hasBorders = True
            End If
        Next
        For l As Integer = 0 To c.Cols
            If c.ColBorders(l) <> BorderType.None Then
                hasBorders = True
            End If
        Next
        If hasBorders Then
            'some borders exist
            temp.Length = 0
            'handle rowlines
            For m As Integer = 1 To c.Rows - 1
                temp.Append(" "c)
                Select Case c.RowBorders(m)
                    Case BorderType.None
                        temp.Append("none")
                    Case BorderType.Solid
                        temp.Append("solid")
                    Case BorderType.Dashed, BorderType.Dotted
                        temp.Append("dashed")
                End Select
            Next
            If temp.Length > 0 Then tbl.SetAttribute("rowlines", temp.ToString(1, temp.Length - 1))
            temp.Length = 0
            'handle columnlines
            For n As Integer = 1 To c.Cols - 1
                temp.Append(" "c)
                Select Case c.ColBorders(n)
                    Case BorderType.None
                        temp.Append("none")
                    Case BorderType.Solid
                        temp.Append("solid")
                    Case BorderType.Dashed, BorderType.Dotted
                        temp.Append("dashed")
                End Select
            Next
            If temp.Length > 0 Then tbl.SetAttribute("columnlines", temp.ToString(1, temp.Length - 1))
            ' The frame follows RowBorders(0) alone, and None leaves no frame attribute.
            Select Case c.RowBorders(0)
                Case BorderType.Solid
                    tbl.SetAttribute("frame", "solid")
                Case BorderType.Dashed, BorderType.Dotted
                    tbl.SetAttribute("frame", "dashed")
            End Select
        End If

        For r As Integer = 0 To c.Rows - 1
            Dim tr As XmlElement = doc.CreateElement("mtr", Constants.MathMLNS)
            For cIndex As Integer = 0 To c.Cols - 1
                'get next cell
                s.MoveNext()
                Dim td As XmlElement = doc.CreateElement("mtd", Constants.MathMLNS)
                v.ProceedChild(CType(s.Current, EquationObject), td)
                tr.AppendChild(td)
            Next
            tbl.AppendChild(tr)
        Next
        parent.AppendChild(tbl)
    End Sub

End Class
