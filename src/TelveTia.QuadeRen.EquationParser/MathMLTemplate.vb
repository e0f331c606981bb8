' Converts equation template nodes into MathML elements attached under a given parent element.
' ProcessTemplate dispatches on TemplateCode to one Process routine per layout family. Each
' routine builds elements in the parent's owner document and passes the template's SubItems back
' to the visitor through ProceedChild, so nested content is rendered into the right container,
' then attaches its result to the parent. Param1 picks a variant (which fences or limits exist,
' size, above or below), and in several families the low bit of TemplateCode also chooses
' under/over versus sub/sup layout. MathML script elements read their first child as the base, so
' the script routines place the base before asking the visitor for the scripts.
Imports System.Xml

''' <summary>
''' Holds only Shared routines and keeps no state of its own, so calls may come in any order; the
''' only shared object is the XmlDocument that owns parent.
''' </summary>
Friend Class MathMLTemplate

    ''' <summary>
    ''' Cases are tested top to bottom and the first match wins, so the numeric ranges 0–12 and
    ''' 29–38 take precedence over any named code that falls inside them. A code that matches no
    ''' case appends nothing to parent.
    ''' </summary>
    Shared Sub ProcessTemplate(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Select Case t.TemplateCode
            Case 0 To 12
                ProcessFence(v, t, parent)

            Case TemplateType.Sqrt
                ProcessSqrt(v, t, parent)

            Case TemplateType.Frac, TemplateType.FracNoStack
                ProcessFrac(v, t, parent)

            Case TemplateType.Postsub
                MathMLPostfix.ProcessPostsub(v, t, parent)

            Case TemplateType.Underline1, TemplateType.Underline2, TemplateType.NegUnderline1, TemplateType.NegUnderline2
                ProcessUnderlines(v, t, parent)

            Case TemplateType.Arrows1, TemplateType.Arrows2, TemplateType.Arrows3
                ProcessArrows(v, t, parent)

            Case TemplateType.Int1, TemplateType.Int2, TemplateType.Int3, TemplateType.OComInt1, TemplateType.OComInt2, TemplateType.OComInt3
                ProcessInts(v, t, parent)

            Case TemplateType.HorFence1, TemplateType.HorFence2
                ProcessHorFences(v, t, parent)

            Case 29 To 38
                ProcessSums(v, t, parent)

            Case TemplateType.Subs
                ProcessSubs(v, t, parent)

            Case TemplateType.Enclose
                ProcessEnclose(v, t, parent)

            Case TemplateType.BigSubs1, TemplateType.OComSubs
                ProcessBigSubs(v, t, parent)

            Case TemplateType.Presub
                MathMLPostfix.ProcessPresub(v, t, parent)

            Case TemplateType.ComplexFence
                ProcessComplexFence(v, t, parent)

        End Select

    End Sub

    Shared Sub ProcessFence(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        ' It have 1-3 params, 
        '1 - Left fence
        '2 - right fence
        '3 - two fences and div
        ' If 0 items in t.SubItems its fence with (), no math template need, put directly into resulting expression
        ' if 1 items in t.SubItems and t.Param1=1, left fence, template is ... SubItems[0]
        ' if 1 items and t.Param1=0, right fence, template is SubItems[0] ...
        ' if 3 items, SubItems[0] ... SubItems[1] ... SubItems[2]
        '
        ' Unicode symmetric brackets:
        ' h0029; 	RIGHT PARENTHESIS
        ' h0028; 	LEFT PARENTHESIS

        Dim left As String = "", right As String = ""

        ' Param1 decides which SubItems slots hold fence tokens, and SubItems(0) is always the
        ' body. A slot that is not a MathToken leaves its side empty, which sends the template to
        ' the mrow branch below. Example: Param1 = 2 with a "]" token in slot 1 gives left = ""
        ' and right = "]".
        Select Case t.Param1
            Case 1
                If TypeOf t.SubItems(1) Is MathToken Then left = (CType(t.SubItems(1), MathToken)).Text
            Case 2
                If TypeOf t.SubItems(1) Is MathToken Then right = (CType(t.SubItems(1), MathToken)).Text
            Case Else
                If TypeOf t.SubItems(1) Is MathToken Then left = (CType(t.SubItems(1), MathToken)).Text
                If TypeOf t.SubItems(2) Is MathToken Then right = (CType(t.SubItems(2), MathToken)).Text
        End Select

        ' A bare mfenced already draws parentheses by default in MathML, so no open/close
        ' attributes are written for this pair.
        If left = "(" AndAlso right = ")" Then 'no need of math templates
            Dim fenced As XmlElement = parent.OwnerDocument.CreateElement("mfenced", "http://www.w3.org/1998/Math/MathML")
            ' Only SubItems(0) is rendered inside the fence; the token slots are read for their
            ' text and are not passed to the visitor.
            v.ProceedChild(t.SubItems(0), fenced)
            parent.AppendChild(fenced)
        ElseIf (left <> "" AndAlso right <> "") Then
            Dim mfenced As XmlElement = parent.OwnerDocument.CreateElement("mfenced", "http://www.w3.org/1998/Math/MathML")
            mfenced.SetAttribute("open", left)
            mfenced.SetAttribute("close", right)
            v.ProceedChild(t.SubItems(0), mfenced)
            parent.AppendChild(mfenced)
        Else
            ' One or both sides are missing: the body is wrapped in an mrow with an explicit fence
            ' operator only on the sides that have text. For example, left "|" and no right gives
            ' mo "|" followed by the body.
            Dim mrow As XmlElement = parent.OwnerDocument.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
            Dim mo As XmlElement
            If left <> "" Then
                mo = parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")
                mo.SetAttribute("fence", "true")
                mo.InnerText = left
                mrow.AppendChild(mo)
            End If

            v.ProceedChild(t.SubItems(0), mrow)

            If right <> "" Then
                mo = parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")
                mo.SetAttribute("fence", "true")
                mo.InnerText = right
                mrow.AppendChild(mo)
            End If

            parent.AppendChild(mrow)
        End If
    End Sub

    ' Templates of sums: 3 groups
    ' 1 group: Sigma1, Sigma2, Sigma3, Product1, Product2, Product3 - no current underover block
    ' subitem 0 - sum body, subitem 1 - down limit, subitem 2 - up limit.
    ' 2 group: Coproduct1, Coproduct2, Union1, 
    ' subitem 0 - sum body, subitem 1 - down limit.
    ' 3 group: Intersection1, Intersection2 
    ' subitem 0 - sum body, subitem 1 - up limit.
    Shared Sub ProcessSums(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Dim doc As XmlDocument = parent.OwnerDocument

        'need inverse low bit
        Dim inverseCode As Integer = ((t.TemplateCode + 1) And 254)
        ' cntnr template depends on lower bit
        Dim is_under As Boolean = (t.TemplateCode And 1) <> 0

        ' Result template
        Dim result As XmlElement = doc.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")

        ' The operator is built first because it has to become the first child, the base, of
        ' whichever script element is chosen below. SubItems(3) must be a MathToken; CType throws
        ' InvalidCastException for any other type.
        Dim sym As XmlElement = doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")
        sym.InnerText = CType(t.SubItems(3), MathToken).Text
        sym.SetAttribute("mathsize", "big")

        'dim's for down-up limit
        Dim down As XmlElement, up As XmlElement

        ' is_under is the low bit of TemplateCode. Odd codes place limits under and over the
        ' operator, and even codes place them as subscript and superscript. Example: code 31 with
        ' Param1 1 yields munderover(sym, SubItems(1), SubItems(2)).
        If is_under Then 'conatiner element = munderover type
            ' Param1 0 means lower limit only and 1 means both limits. Any other value gives a
            ' bare operator, with SubItems(1) and SubItems(2) ignored.
            Select Case t.Param1
                Case 0 ' down limit
                    down = doc.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
                    down.SetAttribute("accentunder", "true")
                    down.AppendChild(sym)

                    v.ProceedChild(t.SubItems(1), down)
                    result.AppendChild(down)
                Case 1 ' down and up limits
                    up = doc.CreateElement("munderover", "http://www.w3.org/1998/Math/MathML")
                    up.SetAttribute("accent", "true")
                    up.SetAttribute("accentunder", "true")
                    up.AppendChild(sym)

                    ' The lower limit is processed before the upper one because munderover reads
                    ' its second child as the underscript and its third as the overscript.
                    v.ProceedChild(t.SubItems(1), up)
                    v.ProceedChild(t.SubItems(2), up)
                    result.AppendChild(up)
                Case Else ' no limits
                    result.AppendChild(sym)
            End Select

        Else 'conatiner element = msubsup type

            ' Uses the same Param1 mapping as above, but the limits become a subscript and
            ' superscript beside the operator.
            Select Case t.Param1
                Case 0 ' down limit (msubsup type)
                    down = doc.CreateElement("msub", "http://www.w3.org/1998/Math/MathML")
                    down.AppendChild(sym)

                    v.ProceedChild(t.SubItems(1), down)
                    result.AppendChild(down)
                Case 1 ' down and up limits
                    up = doc.CreateElement("msubsup", "http://www.w3.org/1998/Math/MathML")
                    up.AppendChild(sym)

                    ' msubsup expects base, subscript, superscript in that order, so SubItems(1)
                    ' must come before SubItems(2).
                    v.ProceedChild(t.SubItems(1), up)
                    v.ProceedChild(t.SubItems(2), up)
                    result.AppendChild(up)
                Case Else ' no limits
                    result.AppendChild(sym)
            End Select
        End If

        ' Add result - sub (repeat) expression
        Dim repeat As XmlElement = doc.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
        ' The summand goes in its own mrow after the operator block, so it sits beside the limits
        ' rather than inside them.
        v.ProceedChild(t.SubItems(0), repeat)

        result.AppendChild(repeat)
        parent.AppendChild(result)

    End Sub

    Shared Sub ProcessSqrt(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        ' An EquationMissingParam in slot 1 means no index was given, so a plain msqrt is used.
        ' Otherwise mroot takes SubItems(0) as the radicand and SubItems(1) as the index, the
        ' child order MathML requires.
        If TypeOf t.SubItems(1) Is EquationMissingParam Then
            ' This is simple square root
            Dim node As XmlElement = parent.OwnerDocument.CreateElement("msqrt", "http://www.w3.org/1998/Math/MathML")

            v.ProceedChild(t.SubItems(0), node)
            parent.AppendChild(node)
        Else
            ' This is root expression
            Dim node As XmlElement = parent.OwnerDocument.CreateElement("mroot", "http://www.w3.org/1998/Math/MathML")

            v.ProceedChild(t.SubItems(0), node)
            v.ProceedChild(t.SubItems(1), node)
            parent.AppendChild(node)
        End If
    End Sub

    Shared Sub ProcessFrac(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        ' Frac stacks SubItems(0) over SubItems(1), and any non-zero Param1 marks it small.
        If t.TemplateCode = TemplateType.Frac Then
            ' This is fraction
            Dim node As XmlElement = parent.OwnerDocument.CreateElement("mfrac", "http://www.w3.org/1998/Math/MathML")
            If t.Param1 <> 0 Then node.SetAttribute("mathsize", "small")

            v.ProceedChild(t.SubItems(0), node)
            v.ProceedChild(t.SubItems(1), node)
            parent.AppendChild(node)
        ElseIf t.TemplateCode = TemplateType.FracNoStack AndAlso t.Param1 <> 1 Then
            ' This is slanted/inline fraction
            Dim node As XmlElement = parent.OwnerDocument.CreateElement("mfrac", "http://www.w3.org/1998/Math/MathML")
            node.SetAttribute("bevelled", "true")
            If t.Param1 <> 0 Then node.SetAttribute("mathsize", "small")

            v.ProceedChild(t.SubItems(0), node)
            v.ProceedChild(t.SubItems(1), node)
            parent.AppendChild(node)
        Else
            ' Using algorithm x1 / x2
            Dim node As XmlElement = parent.OwnerDocument.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
            ' FracNoStack with Param1 = 1 falls through to a flat row: numerator, a "/" operator,
            ' then denominator.
            v.ProceedChild(t.SubItems(0), node)
            ' AppendChild returns the inserted mo, so InnerText is set on the node that is already
            ' in the row.
            node.AppendChild(parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "/"
            v.ProceedChild(t.SubItems(1), node)
            parent.AppendChild(node)
        End If
    End Sub

    Shared Sub ProcessEnclose(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Dim node As XmlElement = parent.OwnerDocument.CreateElement("menclose", "http://www.w3.org/1998/Math/MathML")
        ' The body in SubItems(0) is drawn inside a long-division enclosure.
        node.SetAttribute("notation", "longdiv")
        v.ProceedChild(t.SubItems(0), node)

        ' Param1 0 adds SubItems(1) above the enclosure through mover; the enclosure is appended
        ' first so that it is the base. Any other Param1 leaves SubItems(1) unused.
        If t.Param1 = 0 Then
            Dim mover As XmlElement = parent.OwnerDocument.CreateElement("mover", "http://www.w3.org/1998/Math/MathML")
            mover.AppendChild(node)

            v.ProceedChild(t.SubItems(1), mover)
            parent.AppendChild(mover)
        Else
            parent.AppendChild(node)
        End If
    End Sub

    Shared Sub ProcessSubs(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Dim doc As XmlDocument = parent.OwnerDocument

        ' ProcessTemplate routes only Subs here, so on that path is_under is true and is_bubble is
        ' false. The OComSubs and BigSubs1 tests only take effect if this routine is called with
        ' those codes.
        Dim is_under As Boolean = (t.TemplateCode = TemplateType.Subs) Or (t.TemplateCode = TemplateType.OComSubs)
        Dim is_bubble As Boolean = (t.TemplateCode = TemplateType.BigSubs1) Or (t.TemplateCode = TemplateType.OComSubs)

        ' expr starts as an empty mrow that becomes the base of the script element right away and
        ' is filled with the body at the end. Because the same element object is referenced,
        ' filling it later still places the body in the tree.
        Dim expr As XmlElement = doc.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
        If is_bubble Then expr.SetAttribute("mathsize", "big")

        If is_under Then 'Below line subscript template
            ' Param1 1 gives a lower script from SubItems(1), 0 an upper script from SubItems(2),
            ' and 2 both. Any other value attaches nothing to parent, although the body is still
            ' rendered into the detached expr.
            Select Case t.Param1
                Case 1
                    Dim down As XmlElement = doc.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
                    down.AppendChild(expr)

                    v.ProceedChild(t.SubItems(1), down)
                    parent.AppendChild(down)
                Case 0
                    Dim up As XmlElement = doc.CreateElement("mover", "http://www.w3.org/1998/Math/MathML")
                    up.AppendChild(expr)

                    v.ProceedChild(t.SubItems(2), up)
                    parent.AppendChild(up)
                Case 2
                    Dim up As XmlElement = doc.CreateElement("munderover", "http://www.w3.org/1998/Math/MathML")
                    up.AppendChild(expr)

                    v.ProceedChild(t.SubItems(1), up)
                    v.ProceedChild(t.SubItems(2), up)
                    parent.AppendChild(up)
            End Select
        Else 'Subscript (and postscript) relatively the rationale
            ' The sub/sup form keeps the same Param1 mapping; msubsup needs the subscript before
            ' the superscript.
            Select Case t.Param1
                Case 1
                    Dim down As XmlElement = doc.CreateElement("msub", "http://www.w3.org/1998/Math/MathML")
                    down.AppendChild(expr)

                    v.ProceedChild(t.SubItems(1), down)
                    parent.AppendChild(down)
                Case 0
                    Dim up As XmlElement = doc.CreateElement("msup", "http://www.w3.org/1998/Math/MathML")
                    up.AppendChild(expr)

                    v.ProceedChild(t.SubItems(2), up)
                    parent.AppendChild(up)
                Case 2
                    Dim node As XmlElement = doc.CreateElement("msubsup", "http://www.w3.org/1998/Math/MathML")
                    node.AppendChild(expr)

                    v.ProceedChild(t.SubItems(1), node)
                    v.ProceedChild(t.SubItems(2), node)
                    parent.AppendChild(node)
            End Select
        End If

        ' The body is rendered last into the base placeholder. Its position among siblings was
        ' fixed when expr was appended first.
        v.ProceedChild(t.SubItems(0), expr)

    End Sub

    Shared Sub ProcessBigSubs(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        ' Templates of big subscripts: 2 categories
        ' 1 category: BigSubs1
        ' 2 category: OComSubs
        ' subitem 3 - body, subitem 1 - down limit, subitem 2 - up limit.

        Dim doc As XmlDocument = parent.OwnerDocument

        'need inverse low bit
        Dim inverseCode As Integer = ((t.TemplateCode + 1) And 254)
        ' cntnr template depends on lower bit
        Dim is_under As Boolean = (t.TemplateCode And 1) <> 0

        ' Result template
        Dim result As XmlElement = doc.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
        ' The whole base row is marked big and filled from SubItems(3) before any script wrapper
        ' exists, so it is ready to be the first child of whichever wrapper is chosen.
        result.SetAttribute("mathsize", "big")

        v.ProceedChild(t.SubItems(3), result)

        ' The low bit of TemplateCode chooses under/over versus sub/sup, as in ProcessSums, but
        ' Param1 is mapped differently here: 0 is upper only, 1 is lower only, and 2 is both.
        ' Example: an odd code with Param1 2 yields munderover(result, SubItems(1), SubItems(2)).
        ' Param1 outside 0–2 appends nothing to parent.
        If is_under Then 'conatiner element = munderover type
            Select Case t.Param1
                Case 0 ' up limit
                    Dim up As XmlElement = doc.CreateElement("mover", "http://www.w3.org/1998/Math/MathML")
                    up.SetAttribute("accent", "true")
                    up.AppendChild(result)

                    v.ProceedChild(t.SubItems(2), up)
                    parent.AppendChild(up)
                Case 1 ' down limit
                    Dim down As XmlElement = doc.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
                    down.SetAttribute("accentunder", "true")
                    down.AppendChild(result)

                    v.ProceedChild(t.SubItems(1), down)
                    parent.AppendChild(down)
                Case 2 ' down and up limits
                    Dim down As XmlElement = doc.CreateElement("munderover", "http://www.w3.org/1998/Math/MathML")
                    down.SetAttribute("accent", "true")
                    down.SetAttribute("accentunder", "true")
                    down.AppendChild(result)

                    v.ProceedChild(t.SubItems(1), down)
                    v.ProceedChild(t.SubItems(2), down)
                    parent.AppendChild(down)
            End Select
        Else 'conatiner element = msubsup type

            ' The sub/sup forms follow the same Param1 mapping: msup takes SubItems(2), msub takes
            ' SubItems(1), and msubsup takes both in sub-then-sup order.
            Select Case t.Param1
                Case 0 ' up limit
                    Dim up As XmlElement = doc.CreateElement("msup", "http://www.w3.org/1998/Math/MathML")
                    up.AppendChild(result)

                    v.ProceedChild(t.SubItems(2), up)
                    parent.AppendChild(up)
                Case 1 ' down limit
                    Dim down As XmlElement = doc.CreateElement("msub", "http://www.w3.org/1998/Math/MathML")
                    down.AppendChild(result)

                    v.ProceedChild(t.SubItems(1), down)
                    parent.AppendChild(down)
                Case 2 ' down and up limits
                    Dim node As XmlElement = doc.CreateElement("msubsup", "http://www.w3.org/1998/Math/MathML")
                    node.AppendChild(result)

                    v.ProceedChild(t.SubItems(1), node)
                    v.ProceedChild(t.SubItems(2), node)
                    parent.AppendChild(node)
            End Select
        End If

    End Sub

    Shared Sub ProcessUnderlines(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        ' Only the low bit of TemplateCode decides between above (mover) and below (munder). The
        ' mark itself is picked further down by code name, so changing code values affects both
        ' choices.
        Dim is_over As Boolean = (t.TemplateCode And 1) <> 0
        Dim expr As XmlElement

        If is_over Then
            expr = parent.OwnerDocument.CreateElement("mover", "http://www.w3.org/1998/Math/MathML")
            expr.SetAttribute("accent", "true")
        Else
            expr = parent.OwnerDocument.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
            expr.SetAttribute("accentunder", "true")
        End If

        ' The body is appended first to serve as the base; the mark operator is added after it as
        ' the script.
        v.ProceedChild(t.SubItems(0), expr)
        Dim dash As String

        ' For the two Underline codes, the mark is a no-break space followed by a combining
        ' character, which gives the combining mark a base to attach to. Param1 0 versus non-zero
        ' picks one of two marks.
        Select Case t.TemplateCode
            Case TemplateType.Underline1
                If t.Param1 = 0 Then
                    dash = ChrW(&HA0) & ChrW(&H305)
                Else
                    dash = ChrW(&HA0) & ChrW(&H33F)
                End If
            Case TemplateType.Underline2
                If t.Param1 = 0 Then
                    dash = ChrW(&HA0) & ChrW(&H332)
                Else
                    dash = ChrW(&HA0) & ChrW(&H333)
                End If
            ' The negative variants use arrows: Param1 0 gives a left arrow, 1 a right arrow, and
            ' any other value a double-headed arrow.
            Case TemplateType.NegUnderline1, TemplateType.NegUnderline2
                If t.Param1 = 0 Then
                    dash = "←"
                ElseIf t.Param1 = 1 Then
                    dash = "→"
                Else
                    dash = "↔"
                End If
        End Select

        expr.AppendChild(parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = dash
        parent.AppendChild(expr)
    End Sub

    Shared Sub ProcessArrows(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        ' Param1 0 puts the script above the base, and any other value puts it below.
        Dim is_over As Boolean = t.Param1 = 0
        Dim expr As XmlElement

        If is_over Then
            expr = parent.OwnerDocument.CreateElement("mover", "http://www.w3.org/1998/Math/MathML")
            expr.SetAttribute("accent", "true")
        Else
            expr = parent.OwnerDocument.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
            expr.SetAttribute("accentunder", "true")
        End If

        ' SubItems(1) is processed first so it becomes the base, with SubItems(0) as the
        ' over/under script; this slot order is the reverse of the other templates.
        v.ProceedChild(t.SubItems(1), expr)
        v.ProceedChild(t.SubItems(0), expr)

        parent.AppendChild(expr)
    End Sub

    Shared Sub ProcessInts(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Dim doc As XmlDocument = parent.OwnerDocument
        'Template for ints:
        'Int1, Int2, Int3, OComInt1, OComInt2, OComInt3
        'Int2, Int3, OComInt2 & OComInt3 for 2- or 3-dimensional repeated integrals.
        'subitem 0 - integral body, subitem 1 - down limit, subitem 2 - up limit.
        Dim is_com As Boolean = (t.TemplateCode >= TemplateType.OComInt1)

        ' is_com depends on every OComInt code sorting at or above OComInt1 and the Int codes
        ' sorting below it. It selects under/over limits versus sub/sup limits further down.
        Dim result As XmlElement = doc.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")

        Dim sym As XmlElement
        ' A single glyph is used for Int1 and OComInt1, and for any multiple integral when
        ' Settings.RepeatIntegrals is off. Param1 below 3 selects the plain glyph family and 3 or
        ' more the contour family; for example, Int2 with Param1 4 gives the double contour glyph.
        If t.TemplateCode = TemplateType.Int1 OrElse t.TemplateCode = TemplateType.OComInt1 OrElse Not v.Settings.RepeatIntegrals Then
            ' Make single integral
            Dim symText As String

            Select Case t.TemplateCode
                Case TemplateType.Int1, TemplateType.OComInt1 'integrals
                    If t.Param1 < 3 Then symText = "∫" Else symText = "∮"
                Case TemplateType.Int2, TemplateType.OComInt2 'double integrals
                    If t.Param1 < 3 Then symText = "∬" Else symText = "∯"
                Case TemplateType.Int3, TemplateType.OComInt3 'triple integrals
                    If t.Param1 < 3 Then symText = "∭" Else symText = "∰"
                Case Else
                    symText = "∫" 'standard integral symbol
            End Select

            sym = doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")
            sym.SetAttribute("mathsize", "big")
            sym.InnerText = symText
        Else
            ' Make several repeated integral symbols
            sym = doc.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
            ' With repeated integrals, the multiple glyph is spelled out as two or three separate
            ' mo operators in one big mrow. Only the Int2 and Int3 families reach this branch.
            sym.SetAttribute("mathsize", "big")

            Select Case t.TemplateCode
                Case TemplateType.Int2, TemplateType.OComInt2
                    If t.Param1 < 3 Then
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∫"
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∫"
                    Else
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∮"
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∮"
                    End If

                Case TemplateType.Int3, TemplateType.OComInt3
                    If t.Param1 < 3 Then
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∫"
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∫"
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∫"
                    Else
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∮"
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∮"
                        sym.AppendChild(doc.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = "∮"
                    End If
            End Select
        End If

        If is_com Then
            'Common case of integrals
            Dim down As XmlElement, up As XmlElement
            ' Param1 Mod 3 picks the limit layout independently of the glyph family. For the OCom
            ' codes, 0 means both limits, 1 lower only, and 2 none. Example: Param1 4 gives a
            ' contour glyph and 4 Mod 3 = 1, so munder with SubItems(1).
            Select Case t.Param1 Mod 3
                Case 0 ' down and up limit
                    up = doc.CreateElement("munderover", "http://www.w3.org/1998/Math/MathML")
                    up.SetAttribute("accent", "true")
                    up.SetAttribute("accentunder", "true")
                    up.AppendChild(sym)

                    v.ProceedChild(t.SubItems(1), up)
                    v.ProceedChild(t.SubItems(2), up)
                    result.AppendChild(up)
                Case 1 ' down limit
                    down = doc.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
                    down.SetAttribute("accentunder", "true")
                    down.AppendChild(sym)

                    v.ProceedChild(t.SubItems(1), down)
                    result.AppendChild(down)
                Case 2 ' no limits
                    result.AppendChild(sym)
            End Select

        Else
            'Special case of integrals
            Select Case t.Param1 Mod 3
                ' The plain Int codes use a different mapping: 0 means no limits, 1 a subscript
                ' lower limit, and 2 subscript and superscript limits.
                Case 0 'no limits
                    result.AppendChild(sym)
                Case 1 'integral with down limit
                    Dim down As XmlElement = doc.CreateElement("msub", "http://www.w3.org/1998/Math/MathML")
                    down.AppendChild(sym)

                    v.ProceedChild(t.SubItems(1), down)
                    result.AppendChild(down)
                Case 2 'integral with down and up limit
                    Dim node As XmlElement = doc.CreateElement("msubsup", "http://www.w3.org/1998/Math/MathML")
                    node.AppendChild(sym)

                    v.ProceedChild(t.SubItems(1), node)
                    v.ProceedChild(t.SubItems(2), node)
                    result.AppendChild(node)
            End Select

        End If

        ' Add result - int by something expression
        Dim intbx As XmlElement = doc.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
        ' The integrand is added last, in its own mrow, so it follows the symbol and its limits.
        v.ProceedChild(t.SubItems(0), intbx)

        result.AppendChild(intbx)
        parent.AppendChild(result)

    End Sub

    Shared Sub ProcessHorFences(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Dim h As XmlElement
        Dim hm As XmlElement
        Dim ms As String

        ' HorFence1 builds an over-brace, and any other code routed here builds an under-brace.
        ' The result nests two script elements: the inner one puts the brace on the body, and the
        ' outer one puts SubItems(1) as a label beyond the brace.
        If t.TemplateCode = TemplateType.HorFence1 Then
            h = parent.OwnerDocument.CreateElement("mover", "http://www.w3.org/1998/Math/MathML")
            h.SetAttribute("accent", "true")
            hm = parent.OwnerDocument.CreateElement("mover", "http://www.w3.org/1998/Math/MathML")
            ms = Constants.OverBrace
        Else
            h = parent.OwnerDocument.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
            h.SetAttribute("accentunder", "true")
            hm = parent.OwnerDocument.CreateElement("munder", "http://www.w3.org/1998/Math/MathML")
            ms = Constants.UnderBrace
        End If

        ' hm is attached to h first so it is h's base. The body then becomes hm's base and the
        ' brace mo its script, and only after that is the label added to h. Reordering these calls
        ' would change which child MathML treats as the base.
        h.AppendChild(hm)
        v.ProceedChild(t.SubItems(0), hm)
        hm.AppendChild(parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")).InnerText = ms

        v.ProceedChild(t.SubItems(1), h)
        parent.AppendChild(h)
    End Sub

    Shared Sub ProcessComplexFence(ByVal v As IEquationVisitor, ByVal t As EquationTemplate, ByVal parent As XmlElement)
        Dim left As String = "", right As String = "", sep As String = ""
        ' Param1 decides which slots hold the fence and separator tokens, which shifts the
        ' separator slot. Param1 1 puts left in slot 2 and the separator in 3; 2 puts the
        ' separator in 2 and right in 3; any other value puts left in 2, the separator in 3 and
        ' right in 4. SubItems(0) and SubItems(1) are always the two bodies.
        Select Case t.Param1
            Case 1
                If TypeOf t.SubItems(2) Is MathToken Then left = (CType(t.SubItems(2), MathToken)).Text
                If TypeOf t.SubItems(3) Is MathToken Then sep = (CType(t.SubItems(3), MathToken)).Text
            Case 2
                If TypeOf t.SubItems(2) Is MathToken Then sep = (CType(t.SubItems(2), MathToken)).Text
                If TypeOf t.SubItems(3) Is MathToken Then right = (CType(t.SubItems(3), MathToken)).Text
            Case Else
                If TypeOf t.SubItems(2) Is MathToken Then left = (CType(t.SubItems(2), MathToken)).Text
                If TypeOf t.SubItems(3) Is MathToken Then sep = (CType(t.SubItems(3), MathToken)).Text
                If TypeOf t.SubItems(4) Is MathToken Then right = (CType(t.SubItems(4), MathToken)).Text
        End Select

        ' The separators attribute is written even when sep is empty; in MathML an empty value
        ' means no separator is drawn between the two bodies.
        If left = "(" AndAlso right = ")" Then 'no need of math templates
            Dim fenced As XmlElement = parent.OwnerDocument.CreateElement("mfenced", "http://www.w3.org/1998/Math/MathML")
            fenced.SetAttribute("separators", sep)
            v.ProceedChild(t.SubItems(0), fenced)
            v.ProceedChild(t.SubItems(1), fenced)
            parent.AppendChild(fenced)
        ElseIf (left <> "" AndAlso right <> "") Then
            Dim mfenced As XmlElement = parent.OwnerDocument.CreateElement("mfenced", "http://www.w3.org/1998/Math/MathML")
            mfenced.SetAttribute("open", left)
            mfenced.SetAttribute("close", right)
            mfenced.SetAttribute("separators", sep)
            v.ProceedChild(t.SubItems(0), mfenced)
            v.ProceedChild(t.SubItems(1), mfenced)
            parent.AppendChild(mfenced)
        Else
            Dim mrow As XmlElement = parent.OwnerDocument.CreateElement("mrow", "http://www.w3.org/1998/Math/MathML")
            Dim mo As XmlElement
            If left <> "" Then
                mo = parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")
                mo.SetAttribute("fence", "true")
                mo.InnerText = left
                mrow.AppendChild(mo)
            End If
            v.ProceedChild(t.SubItems(0), mrow)

            ' The separator operator is emitted even when sep is empty, which produces an mo with
            ' no text between the bodies. Example: Param1 2 with tokens "|" and ")" gives body0,
            ' mo "|", body1, mo ")".
            mo = parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")
            mo.SetAttribute("separator", "true")
            mo.InnerText = sep
            mrow.AppendChild(mo)

            v.ProceedChild(t.SubItems(1), mrow)
            If right <> "" Then
                mo = parent.OwnerDocument.CreateElement("mo", "http://www.w3.org/1998/Math/MathML")
                mo.SetAttribute("fence", "true")
                mo.InnerText = right
                mrow.AppendChild(mo)
            End If

            parent.AppendChild(mrow)
        End If
    End Sub

End Class
