' Converts an equation tree into a MathML XmlDocument in two passes. Render first runs BuildTokens
' over the result of e.Clone(). That pass folds each run of adjacent characters into typed
' MathToken nodes and consumes font, font-size and size markers. It tracks style and size in one
' StyleAndSizeContext shared across the whole recursion. MathMLVisitor then walks the rewritten
' tree under a new math root, dispatching each node by runtime type to the token, table, postfix
' and template renderers, which call back through IEquationVisitor for nested content and
' settings.
Imports System
Imports System.Xml
''' <summary>
''' Callback surface the renderer classes use to recurse into child nodes and read settings without
''' depending on MathMLVisitor itself.
''' </summary>
Friend Interface IEquationVisitor
    Sub ProceedChild(ByVal c As EquationObject, ByVal parent As XmlElement)
    Sub ProceedChildren(ByVal container As EquationContainer, ByVal parent As XmlElement)
    ReadOnly Property Settings() As MathMLSettings
End Interface


Public Class MathMLRenderer
    ''' <summary>
    ''' Decides which characters ParseTokens accepts as decimal and group separators inside a
    ''' number; it is read on every render, so changing it affects later calls.
    ''' </summary>
    Public Culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
    ''' <summary>
    ''' Handed to the visitor that Render uses.
    ''' </summary>
    Public Settings As New MathMLSettings


    Public Function Render(ByVal e As Equation) As XmlDocument
        ' BuildTokens removes and inserts items in the tree it is given, so it works on the object
        ' returned by Clone rather than on e.
        Dim copy As Equation = CType(e.Clone(), Equation)
        ' A new context per call, so font definitions and size changes met in one render never
        ' carry into the next.
        Dim c As New StyleAndSizeContext
        BuildTokens(copy, c)
        Dim v As New MathMLVisitor
        v.Settings = Settings
        ' Tokenizing must come first: the visitor renders MathToken nodes, and only BuildTokens
        ' creates them.
        v.Convert(copy)
        Return v.doc
    End Function

    ''' <summary>
    ''' Rewrites item in place, left to right. Each maximal run of EquationChar becomes consecutive
    ''' MathToken nodes, and font and size markers update c and are removed. Nested containers
    ''' recurse with the same c, so a marker inside a nested container changes the styles and size
    ''' used for everything after it. i advances only past kept or inserted items; after a RemoveAt,
    ''' i stays put so the next item slides into position i.
    ''' </summary>
    Private Sub BuildTokens(ByVal item As EquationContainer, ByVal c As StyleAndSizeContext)
        Dim i As Integer = 0
        While i < item.SubItems.Count
            Dim tmp As EquationObject = item.SubItems(i)
            If TypeOf tmp Is EquationChar Then
                Dim ec As EquationChar = CType(tmp, EquationChar)
                ' c2 stops at the first non-character item or at the end, so the run i to c2-1
                ' holds at least one character; e.g. char, char, row from i=0 gives c2=2 and a run
                ' of 2.
                Dim c2 As Integer = i
                'while next is eqchar
                Do
                    c2 += 1
                Loop While c2 < item.SubItems.Count AndAlso (TypeOf item.SubItems(c2) Is EquationChar)

                Dim tl() As Integer
                Dim tk() As MathTokenType
                ' The returned token lengths sum to the run length, so removing tl(j) characters
                ' per token consumes exactly the run.
                ParseTokens(item.SubItems, i, c2 - i, tl, tk)
                For j As Integer = 0 To tl.Length - 1
                    Dim t As MathToken = New MathToken
                    t.TokenType = tk(j)
                    t.Parent = item
                    t.Size = c.CurrentSize
                    ' Every token of the run takes the style registered for the type of the run's
                    ' first character, and the size current when the run is reached.
                    t.Style = CType(c.RegisteredStyles.Item(ec.Type), StyleStructure)
                    ' A space character is removed without joining the token, so the token
                    ' inserted in its place holds no characters and no text.
                    If tk(j) = MathTokenType.Space Then
                        'no need for spaces
                        item.SubItems.RemoveAt(i)
                    Else
                        ' Characters are always taken from position i because each RemoveAt shifts
                        ' the rest of the run down; the finished token is inserted there
                        ' afterwards.
                        For k As Integer = 0 To tl(j) - 1
                            Dim ch As EquationChar = CType(item.SubItems(i), EquationChar)
                            item.SubItems.RemoveAt(i)
                            'remove char
                            t.SubItems.Add(ch)
                            ch.Parent = t
                            Dim xx As StyleStructure = _
                            CType(c.RegisteredStyles(CInt(ch.Type)), StyleStructure)
                            ' A type with no registered style gives Nothing and the symbol is
                            ' appended unchanged; only symbol styles go through
                            ' TextUtil.SymbCharToUnicode.
                            If Not xx Is Nothing AndAlso xx.IsSymbol Then
                                t.Text &= TextUtil.SymbCharToUnicode(ch.Symbol)
                            Else
                                t.Text &= ch.Symbol
                            End If
                        Next
                    End If
                    'insert into location
                    item.SubItems.Insert(i, t)
                    ' Steps past the token just inserted, so when the run is done i points at the
                    ' item that followed it.
                    i += 1
                Next
             Else
                If TypeOf tmp Is EquationFontDef Then
                    Dim fdef As EquationFontDef = CType(tmp, EquationFontDef)
                    Dim st As New StyleStructure(fdef.Name, CType(fdef.attrs, StyleStructure.FontAttributes))
                    ' Font definitions are stored under 128 minus their id (id 3 registers key
                    ' 125), replacing any style already under that key; the marker is removed and
                    ' i stays put.
                    c.RegisteredStyles(128 - fdef.id) = st
                    fdef = Nothing
                    item.SubItems.RemoveAt(i)
                Else
                    If TypeOf tmp Is EquationFontSize Then
                        Dim sdef As EquationFontSize = CType(tmp, EquationFontSize)
                        ' The size divided by SizeStructure.UNITSPERPOINT becomes the current size
                        ' for the tokens that follow.
                        Dim sz As New SizeStructure(CType(sdef.Size / SizeStructure.UNITSPERPOINT, Single))
                        c.CurrentSize = sz
                        sdef = Nothing
                        item.SubItems.RemoveAt(i)
                    Else
                        If TypeOf tmp Is EquationSize Then
                            Dim sz As EquationSize = CType(tmp, EquationSize)
                            ' Looked up by code in RegisteredSizes; a code with no entry sets
                            ' CurrentSize to Nothing.
                            c.CurrentSize = CType(c.RegisteredSizes.Item(CInt(sz.Code)), SizeStructure)
                            item.SubItems.RemoveAt(i)
                        Else
                            ' Containers recurse with the shared context; any other item is kept
                            ' as it is and skipped.
                            If TypeOf tmp Is EquationContainer Then
                                BuildTokens(CType(tmp, EquationContainer), c)
                                i += 1
                            Else
                                i += 1
                            End If
                        End If
                    End If
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Splits col(index) through col(index+length-1), all of which must be EquationChar, into
    ''' tokens, returning parallel arrays of lengths and types whose lengths sum to length. Cases
    ''' that consume several characters advance i themselves, and Next then moves past the last one
    ''' consumed.
    ''' </summary>
    Private Sub ParseTokens(ByVal col As EquationObjectCollection, ByVal index As Integer, ByVal length As Integer, ByRef tokenLengths As Integer(), ByRef tokenTypes As MathTokenType())
        Dim i As Integer
        Dim l As New ArrayList
        Dim k As New ArrayList
        'loop in index,length
        For i = index To length + index - 1
            Dim c As EquationChar = CType(col(i), EquationChar)
            ' Type codes are the style keys of StyleAndSizeContext.
            Select Case c.Type
                Case EquationChar.SPACE2, EquationChar.SPACE1
                    l.Add(1)
                    k.Add(MathTokenType.Space)
                    Continue For
                Case EquationChar.NUMBERSTYLE
                    ' Extends over following digits, and over a separator that sits between two
                    ' digits. With a culture whose decimal separator is '.', the characters 3 . 1
                    ' 4 at index 0 move i to 2, then 3, and give one Number of length 4. A
                    ' trailing 5 . stops at length 1 and leaves the separator for its own token.
                    Dim pos As Integer = i
                    'progress until whitespace
                    While i + 1 < index + length
                        'next is digit
                        Dim nextCh As EquationChar = CType(col(i + 1), EquationChar)
                        If nextCh.Type = EquationChar.NUMBERSTYLE Then
                            i += 1
                        Else
                            'next is decimal,group separator and terminator after it is a digit
                            If i + 2 < index + length AndAlso _
                                (nextCh.Symbol = Culture.NumberFormat.NumberDecimalSeparator _
                                OrElse nextCh.Symbol = Culture.NumberFormat.NumberGroupSeparator) _
                                AndAlso CType(col(i + 2), EquationChar).Type = EquationChar.NUMBERSTYLE Then
                                i += 2
                            Else
                                Exit While
                            End If
                        End If
                    End While
                    l.Add(i - pos + 1)
                    k.Add(MathTokenType.Number)
                    Continue For
                Case EquationChar.LCGREEKSTYLE, EquationChar.UCGREEKSTYLE
                    l.Add(1)
                    k.Add(MathTokenType.Identifier)
                    Continue For
                Case EquationChar.SYMBOLSTYLE
                    ' Symbol characters are classed by their converted form: letters become
                    ' identifiers and everything else becomes operators.
                    Dim ch As Char = TextUtil.SymbCharToUnicode(c.Symbol)
                    l.Add(1)
                    If Char.IsLetter(ch) Then
                        k.Add(MathTokenType.Identifier)
                    Else
                        k.Add(MathTokenType.Operator)
                    End If
                    Continue For
                Case EquationChar.FUNCSTYLE
                    ' CChar uses the first character of Symbol. Consecutive function-style letters
                    ' form one FunctionIdentifier, so s, i, n gives length 3; a non-letter stands
                    ' alone as an operator.
                    If Char.IsLetter(CChar(c.Symbol)) Then
                        Dim c2 As Integer = i
                        While i + 1 < index + length AndAlso CType(col(i + 1), EquationChar).Type = EquationChar.FUNCSTYLE AndAlso Char.IsLetter(CChar(CType(col(i + 1), EquationChar).Symbol))
                            i += 1
                        End While
                        l.Add(i - c2 + 1)
                        k.Add(MathTokenType.FunctionIdentifier)
                        Continue For
                    Else
                        l.Add(1)
                        k.Add(MathTokenType.Operator)
                        Continue For
                    End If
                Case EquationChar.VARSTYLE
                    l.Add(1)
                    k.Add(MathTokenType.Identifier)
                    Continue For
                Case EquationChar.MATHSTYLE2, EquationChar.MATHSTYLE1
                    l.Add(1)
                    k.Add(MathTokenType.Operator)
                    Continue For
                ' Any other type groups the following characters of the same type into one Text
                ' token.
                Case Else
                    Dim c2 As Integer = i
                    While i + 1 < index + length AndAlso CType(col(i + 1), EquationChar).Type = c.Type
                        i += 1
                    End While
                    l.Add(i - c2 + 1)
                    k.Add(MathTokenType.Text)
            End Select
        Next
        tokenLengths = CType(l.ToArray(GetType(Integer)), Integer())
        tokenTypes = CType(k.ToArray(GetType(MathTokenType)), MathTokenType())
    End Sub


End Class


''' <summary>
''' Builds the MathML document for an already tokenized tree; renderer classes receive it as
''' IEquationVisitor and call ProceedChild back for nested content.
''' </summary>
Friend Class MathMLVisitor
    Implements IEquationVisitor

    Public doc As XmlDocument
    Public Settings As New MathMLSettings

    Public Sub Convert(ByVal e As Equation)
        ' Each call starts a new document, so doc holds only the latest conversion, with every
        ' child placed under a single math root in the MathML namespace.
        doc = New XmlDocument
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        doc.AppendChild(doc.CreateElement("math", Constants.MathMLNS))
        ProceedChildren(e, doc.DocumentElement)
    End Sub

    ''' <summary>
    ''' Checks runtime type in the order shown and the first match wins; a node matching none of the
    ''' checks adds nothing to the output.
    ''' </summary>
    Public Sub ProceedChild(ByVal c As EquationObject, ByVal parent As XmlElement) Implements IEquationVisitor.ProceedChild
        If TypeOf c Is EquationTemplate Then
            MathMLTemplate.ProcessTemplate(Me, CType(c, EquationTemplate), parent)
        ElseIf TypeOf c Is EquationRow Then
            Dim mrow As XmlElement = doc.CreateElement("mrow", Constants.MathMLNS)
            parent.AppendChild(mrow)
            ProceedChildren(CType(c, EquationContainer), mrow)
        ElseIf TypeOf c Is EquationRows Then
            MathMLTable.ProcessRows(Me, CType(c, EquationRows), parent)
        ElseIf TypeOf c Is EquationMatrix Then
            MathMLTable.ProcessMatrix(Me, CType(c, EquationMatrix), parent)
        ElseIf TypeOf c Is MathToken Then
            MathMLIdentifiers.ProcessToken(Me, CType(c, MathToken), parent)
        ElseIf TypeOf c Is EquationAppend Then
            MathMLPostfix.ProcessArrows(Me, CType(c, EquationAppend), parent)
        End If
    End Sub

    Public Sub ProceedChildren(ByVal container As EquationContainer, ByVal parent As XmlElement) Implements IEquationVisitor.ProceedChildren
        For Each c As EquationObject In container.SubItems
            ProceedChild(c, parent)
        Next
    End Sub

    ''' <summary>
    ''' Private, so Settings is reachable through the interface without adding a public member.
    ''' </summary>
    Private ReadOnly Property VisitorSettings() As MathMLSettings Implements IEquationVisitor.Settings
        Get
            Return Settings
        End Get
    End Property
End Class

''' <summary>
''' Per-render lookup tables for BuildTokens. Character type codes map to StyleStructure and size
''' codes to SizeStructure, seeded with defaults, and font definitions add or replace styles during
''' the walk. Both math styles share the same default.
''' </summary>
Friend Class StyleAndSizeContext
    Public RegisteredStyles As New Hashtable()
    Public RegisteredSizes As New Hashtable()
    Public CurrentSize As SizeStructure

    Public Sub New()
        RegisteredStyles.Add(EquationChar.TEXTSTYLE, StyleStructure.DEFAULTTEXTSTYLE)
        RegisteredStyles.Add(EquationChar.FUNCSTYLE, StyleStructure.DEFAULTFUNCSTYLE)
        RegisteredStyles.Add(EquationChar.VARSTYLE, StyleStructure.DEFAULTVARSTYLE)
        RegisteredStyles.Add(EquationChar.LCGREEKSTYLE, StyleStructure.DEFAULTLCGREEKSTYLE)
        RegisteredStyles.Add(EquationChar.UCGREEKSTYLE, StyleStructure.DEFAULTUCGREEKSTYLE)
        RegisteredStyles.Add(EquationChar.SYMBOLSTYLE, StyleStructure.DEFAULTSYMBOLSTYLE)
        RegisteredStyles.Add(EquationChar.MATRIXSTYLE, StyleStructure.DEFAULTMATRIXSTYLE)
        RegisteredStyles.Add(EquationChar.NUMBERSTYLE, StyleStructure.DEFAULTNUMBERSTYLE)
        RegisteredStyles.Add(EquationChar.MATHSTYLE1, StyleStructure.DEFAULTMATHTYPESTYLE)
        RegisteredStyles.Add(EquationChar.MATHSTYLE2, StyleStructure.DEFAULTMATHTYPESTYLE)
        RegisteredSizes.Add(EquationSize.FULLSIZE, SizeStructure.DEFAULTFULLSIZE)
        RegisteredSizes.Add(EquationSize.SUBSIZE, SizeStructure.DEFAULTSUBSIZE)
        RegisteredSizes.Add(EquationSize.SUBSUBSIZE, SizeStructure.DEFAULTSUBSUBSIZE)
        RegisteredSizes.Add(EquationSize.SYMBOLSIZE, SizeStructure.DEFAULTSYMBOLSIZE)
        RegisteredSizes.Add(EquationSize.SUBSYMBSIZE, SizeStructure.DEFAULTSUBSYMBSIZE)
    End Sub
End Class
