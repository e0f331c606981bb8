' Attaches decorations and scripts to content rendered into parent. ProcessArrows and
' ProcessPostsub treat the last child as the base when it is an mi or mn; otherwise they append an
' empty mspace to act as base, then edit or wrap that base in place. ProcessPresub instead builds
' scripts over a new empty mspace and appends them. NonUnicodeSuffix picks which decoration table
' ProcessArrows reads.
Imports System
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath

Friend Class MathMLPostfix
    ''' <summary>
    ''' Decoration strings indexed by EquationAppend.Code. A leading S means append the rest to the
    ''' base text, and P means prepend it. Any other string is drawn as a strike or an accent, and
    ''' Nothing means the code adds no output.
    ''' </summary>
    Private Shared _suf As String() = New String() {Nothing, Nothing, "Ṡ", _
            "S̈", "S⃛", "Sˊ", "S˟", "P‵", "S̃", "Ŝ", "S̸", "→", "←", "↔", "⇀", "↼", "S̶", "S̄", "S'''", "S̑", "S̆", Nothing, Nothing, Nothing}
    ''' <summary>
    ''' Read instead of _suf when NonUnicodeSuffix is set, indexed by the same codes with the same S
    ''' and P convention.
    ''' </summary>
    Private Shared _suf2 As String() = New String() {Nothing, Nothing, ".", ".." _
            , "…", "S'", "S''", "P`", "~", "^", "/", "→", "←", "↔", "⇀", "↼", "-", "_", "S'''", "∩", "∪", Nothing, Nothing, Nothing}

    Public Shared Sub ProcessArrows(ByVal v As IEquationVisitor, ByVal t As EquationAppend, ByVal parent As XmlElement)
        Dim tar As XmlElement = CType(parent.LastChild, XmlElement)
        If tar Is Nothing OrElse (tar.LocalName <> "mi" AndAlso tar.LocalName <> "mn") Then
            tar = CType(parent.AppendChild(parent.OwnerDocument.CreateElement("mspace", Constants.MathMLNS)), XmlElement)
        End If
        ' Both tables have 24 entries, so one bound serves both; larger codes are ignored, and
        ' Nothing entries compare equal to "" and are skipped.
        If t.Code < _suf.Length Then
            Dim s As String
            If v.Settings.NonUnicodeSuffix Then
                s = _suf2(t.Code)
            Else
                s = _suf(t.Code)
            End If
            If s <> "" Then
                If s.Chars(0) = "S"c Then
                    'append postfix symbol to current target
                    tar.InnerText &= s.Substring(1)
                ElseIf s.Chars(0) = "P"c Then
                    'prepend prefix symbol
                    tar.InnerText = s.Substring(1) & tar.InnerText
                Else
                    If s = "-" OrElse s = "/" Then
                        'horizontalstrike
                        Dim enc As XmlElement = parent.OwnerDocument.CreateElement("menclose", Constants.MathMLNS)
                        If s = "-" Then
                            enc.SetAttribute("notation", "horizontalstrike")
                        Else
                            enc.SetAttribute("notation", "updiagonalstrike")
                        End If
                        ' ReplaceChild returns the removed base, which is moved inside the
                        ' menclose so the strike covers it.
                        enc.AppendChild(parent.ReplaceChild(enc, tar))
                    Else
                        Dim er As XmlElement = parent.OwnerDocument.CreateElement("mover", Constants.MathMLNS)
                        er.SetAttribute("accent", "true")
                        ' The target, even the new empty mspace, is the base that carries the accent.
                        Dim r As XmlElement = CType(parent.ReplaceChild(er, tar), XmlElement)
                        er.AppendChild(r)
                        ' The decoration string becomes the over-script in an mo, after the base
                        ' as mover requires.
                        er.AppendChild(parent.OwnerDocument.CreateElement("mo", Constants.MathMLNS)).InnerText = s
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Param1 0 makes a superscript from SubItems(1), and 1 a subscript from SubItems(0). Any other
    ''' value builds msubsup from SubItems(0) then SubItems(1), the base-sub-sup order msubsup
    ''' expects. The base is swapped out for the script element and re-added as its first child.
    ''' </summary>
    Public Shared Sub ProcessPostsub(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Dim tar As XmlElement = CType(parent.LastChild, XmlElement)
        If tar Is Nothing OrElse (tar.LocalName <> "mi" AndAlso tar.LocalName <> "mn") Then
            tar = CType(parent.AppendChild(parent.OwnerDocument.CreateElement("mspace", Constants.MathMLNS)), XmlElement)
        End If

        Select Case t.Param1
            Case 0
                Dim r As XmlElement = parent.OwnerDocument.CreateElement("msup", Constants.MathMLNS)
                parent.ReplaceChild(r, tar)
                r.AppendChild(tar)
                v.ProceedChild(t.SubItems(1), r)
            Case 1
                Dim r As XmlElement = parent.OwnerDocument.CreateElement("msub", Constants.MathMLNS)
                parent.ReplaceChild(r, tar)
                r.AppendChild(tar)
                v.ProceedChild(t.SubItems(0), r)
            Case Else
                Dim r As XmlElement = parent.OwnerDocument.CreateElement("msubsup", Constants.MathMLNS)
                parent.ReplaceChild(r, tar)
                r.AppendChild(tar)
                v.ProceedChild(t.SubItems(0), r)
                v.ProceedChild(t.SubItems(1), r)
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same Param1 mapping as ProcessPostsub, but the base is always a new empty mspace
    ''' and the finished element is appended, leaving earlier siblings untouched.
    ''' </summary>
    Public Shared Sub ProcessPresub(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Select Case t.Param1
            Case 0
                Dim r As XmlElement = parent.OwnerDocument.CreateElement("msup", Constants.MathMLNS)
                r.AppendChild(parent.OwnerDocument.CreateElement("mspace", Constants.MathMLNS))
                v.ProceedChild(t.SubItems(1), r)
                parent.AppendChild(r)
            Case 1
                Dim r As XmlElement = parent.OwnerDocument.CreateElement("msub", Constants.MathMLNS)
                r.AppendChild(parent.OwnerDocument.CreateElement("mspace", Constants.MathMLNS))
                v.ProceedChild(t.SubItems(0), r)
                parent.AppendChild(r)
            Case Else
                Dim r As XmlElement = parent.OwnerDocument.CreateElement("msubsup", Constants.MathMLNS)
                r.AppendChild(parent.OwnerDocument.CreateElement("mspace", Constants.MathMLNS))
                v.ProceedChild(t.SubItems(0), r)
                v.ProceedChild(t.SubItems(1), r)
                parent.AppendChild(r)
        End Select
    End Sub
End Class
