Imports System.IO
Imports TelveTia.QuadeRen.EquationParser
Imports Xunit

''' <summary>
''' Each test builds an Equation Native byte stream by hand, parses it with EquationReader and
''' checks the tree or the MathML that MathMLRenderer makes of it.
''' </summary>
Public Class EquationTests
    ''' <summary>An Equation Native stream: 28-byte header, version, 4 bytes, then the records.</summary>
    Public Shared Function Stream(version As Integer, ParamArray records As Integer()) As MemoryStream
        Dim b As New List(Of Byte)(New Byte(27) {})
        b.AddRange(New Byte() {CByte(version), 1, 0, 3, 0})
        ' Each record value is cast to one byte, so it must lie in 0 to 255, or CByte throws
        ' OverflowException.
        b.AddRange(records.Select(Function(x) CByte(x)))
        Return New MemoryStream(b.ToArray())
    End Function

    ''' <summary>Renders one line holding the records, without the declaration and namespace.</summary>
    Private Shared Function Render(r As MathMLRenderer, ParamArray records As Integer()) As String
        ' The caller passes only the line's contents; the leading 1 and the trailing 0, 0 are the
        ' framing that every such call shares.
        Dim all As New List(Of Integer)({1})
        all.AddRange(records)
        all.AddRange({0, 0})
        Dim eq As Equation = New EquationReader().Parse(Stream(3, all.ToArray()))
        ' Dropping every mrow tag flattens the nesting, so expected strings list only the leaf
        ' elements.
        Return Inner(r.Render(eq)).Replace("<mrow>", "").Replace("</mrow>", "")
    End Function

    Private Shared Function Inner(doc As Xml.XmlDocument) As String
        Return doc.DocumentElement.InnerXml.Replace(" xmlns=""http://www.w3.org/1998/Math/MathML""", "")
    End Function

    Private Shared Function Render(ParamArray records As Integer()) As String
        Return Render(New MathMLRenderer With {.Culture = Globalization.CultureInfo.InvariantCulture}, records)
    End Function

    ' A fraction whose numerator is a Symbol-font alpha with superscript 2, over x.
    Public Shared ReadOnly Fraction As Integer() = {1, 3, 14, 0, 0, 1, 2, &H84, &H61, &HF0, 3, 15, 0, 0, 1, 0,
        1, 2, &H88, &H32, 0, 0, 0, 0, 1, 2, &H83, &H78, 0, 0, 0, 0, 0}

    <Fact>
    Public Sub ParsesAndRendersAFraction()
        Dim doc As Xml.XmlDocument = New MathMLRenderer().Render(New EquationReader().Parse(Stream(3, Fraction)))
        Assert.Equal("math", doc.DocumentElement.LocalName)
        Assert.Equal("http://www.w3.org/1998/Math/MathML", doc.DocumentElement.NamespaceURI)
        ' The fraction becomes mfrac whose numerator is msup of α and 2 and whose denominator is
        ' x, each slot in its own mrow.
        Assert.Equal("<mrow><mfrac><mrow><msup><mi>α</mi><mrow><mn>2</mn></mrow></msup></mrow><mrow><mi>x</mi></mrow></mfrac></mrow>",
                     Inner(doc))
    End Sub

    <Fact>
    Public Sub WriteToThenReadFromKeepsTheTree()
        Dim eq As Equation = New EquationReader().Parse(Stream(3, Fraction))
        Dim first As String = ToXml(eq)
        Dim back As Equation = Equation.ReadFrom(Xml.XmlReader.Create(New StringReader(first)))
        ' Writing, reading back and writing again must give the same text, so WriteTo and ReadFrom
        ' lose nothing they serialize.
        Assert.Equal(first, ToXml(back))
        Assert.Contains("<TemplateCode>14</TemplateCode>", first)
        Assert.Equal(New MathMLRenderer().Render(eq).OuterXml, New MathMLRenderer().Render(back).OuterXml)
    End Sub

    Private Shared Function ToXml(eq As Equation) As String
        Dim sw As New StringWriter()
        Using w As Xml.XmlWriter = Xml.XmlWriter.Create(sw)
            eq.WriteTo(w)
        End Using
        Return sw.ToString()
    End Function

    <Theory>
    <InlineData(1)>
    <InlineData(4)>
    Public Sub OtherVersionsAreRefused(version As Integer)
        ' xUnit's Assert.Throws demands the exact type, so the reader must throw a plain Exception
        ' for versions 1 and 4.
        Assert.Throws(Of Exception)(Function() New EquationReader().Parse(Stream(version, Fraction)))
    End Sub

    <Fact>
    Public Sub UnknownRecordTagThrows()
        ' A tag of 7 after the line opener is one the reader does not handle, and it must raise
        ' NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Function() New EquationReader().Parse(Stream(3, 1, 7, 0, 0)))
    End Sub

    <Fact>
    Public Sub MatrixBordersBecomeLinesAndFrame()
        ' 2 x 2 matrix; row borders: top solid, middle dashed, bottom none; column borders: middle dotted.
        Dim xml As String = Render(5, 0, 2, 2, 2, 2, &H9, &HC, 1, 0, 1, 0, 1, 0, 1, 0, 0)
        ' Only the inner row border counts as a line, so rowlines is "dashed"; the solid top
        ' border becomes frame="solid", and the dotted column border also shows as "dashed".
        Assert.StartsWith("<mtable rowalign=""baseline baseline"" columnalign=""center center"" rowlines=""dashed"" columnlines=""dashed"" frame=""solid"">", xml)
        Assert.Equal(4, xml.Split({"<mtd"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub DigitsJoinAcrossTheDecimalSeparatorButNotATrailingOne()
        ' 1.5 then 3. : digits are number style (136), the points operators (139).
        Assert.Equal("<mn>1.5</mn><mo>+</mo><mn>3</mn><mo>.</mo>",
                     Render(2, 136, AscW("1"), 0, 2, 139, AscW("."), 0, 2, 136, AscW("5"), 0, 2, 139, AscW("+"), 0,
                            2, 136, AscW("3"), 0, 2, 139, AscW("."), 0))
        Dim fr As New MathMLRenderer With {.Culture = New Globalization.CultureInfo("fr-FR")}
        ' The fr-FR decimal separator is a comma, so the "." between 1 and 5 stays an operator and
        ' the digits stay apart.
        Assert.Equal("<mn>1</mn><mo>.</mo><mn>5</mn>", Render(fr, 2, 136, AscW("1"), 0, 2, 139, AscW("."), 0, 2, 136, AscW("5"), 0))
    End Sub

    <Fact>
    Public Sub FunctionRunBecomesIdentifierAndApplyFunction()
        Dim records As Integer() = {2, 130, AscW("s"), 0, 2, 130, AscW("i"), 0, 2, 130, AscW("n"), 0, 2, 131, AscW("x"), 0}
        ' s, i and n share style 130 and merge into one mi, and an apply-function mo,
        ' ChrW(&HE8A0), separates it from x.
        Assert.Equal("<mi>sin</mi><mo>" & ChrW(&HE8A0) & "</mo><mi>x</mi>", Render(records))
        Dim plain As New MathMLRenderer()
        ' With NoExtendendSymbols set, that mo is left out.
        plain.Settings.NoExtendendSymbols = True
        Assert.Equal("<mi>sin</mi><mi>x</mi>", Render(plain, records))
    End Sub

    <Fact>
    Public Sub FontDefinitionChangesTheStyleOfLaterCharacters()
        Dim a As Integer() = {2, 131, &H61, 0}
        Assert.Equal("<mi>a</mi>", Render(a))
        ' Typeface -3 (&HFD) is the variable style, 131, now in the Symbol font.
        Dim fontDef As Integer() = {8, &HFD, 0, AscW("S"), AscW("y"), AscW("m"), AscW("b"), AscW("o"), AscW("l"), 0}
        ' Byte &H61 renders as a in style 131 until the definition puts that style in the Symbol
        ' font, after which it renders as α.
        Assert.Equal("<mi>α</mi>", Render(fontDef.Concat(a).ToArray()))
    End Sub

    <Theory>
    <InlineData(21, 0, "<mo mathsize=""big"">∫</mo><mi>f</mi>")>
    <InlineData(21, 1, "<msub><mo mathsize=""big"">∫</mo><mi>a</mi></msub><mi>f</mi>")>
    <InlineData(21, 2, "<msubsup><mo mathsize=""big"">∫</mo><mi>a</mi><mi>b</mi></msubsup><mi>f</mi>")>
    <InlineData(21, 4, "<msub><mo mathsize=""big"">∮</mo><mi>a</mi></msub><mi>f</mi>")>
    <InlineData(24, 0, "<munderover accent=""true"" accentunder=""true""><mo mathsize=""big"">∫</mo><mi>a</mi><mi>b</mi></munderover><mi>f</mi>")>
    <InlineData(24, 1, "<munder accentunder=""true""><mo mathsize=""big"">∫</mo><mi>a</mi></munder><mi>f</mi>")>
    <InlineData(24, 2, "<mo mathsize=""big"">∫</mo><mi>f</mi>")>
    <InlineData(24, 4, "<munder accentunder=""true""><mo mathsize=""big"">∮</mo><mi>a</mi></munder><mi>f</mi>")>
    Public Sub IntegralLayouts(code As Integer, param1 As Integer, expected As String)
        ' Each case has three slots: the integrand f and the limits a and b; code and param1
        ' choose which limits show and where, e.g. code 24 with param1 2 drops both.
        Assert.Equal(expected, Render(3, code, param1, 0, 1, 2, 131, AscW("f"), 0, 0,
                                      1, 2, 131, AscW("a"), 0, 0, 1, 2, 131, AscW("b"), 0, 0, 0))
    End Sub

    <Theory>
    <InlineData(&H81, 1, 2, 2, "<mtable rowalign=""top top"" columnalign=""left left"" rowlines=""none"" columnlines=""none"" frame=""solid"">")>
    <InlineData(3, &H83, 1, 2, "<mtable rowalign=""bottom"" columnalign=""right right"" columnlines=""none"" frame=""solid"">")>
    <InlineData(2, 2, 2, 1, "<mtable rowalign=""baseline baseline"" columnalign=""center"" rowlines=""none"" frame=""solid"">")>
    Public Sub MatrixAlignmentsFlagsAndOneRowOrColumnFrames(align As Integer, valign As Integer, rows As Integer, cols As Integer, expected As String)
        ' The top border is solid, so the matrix has a frame.
        Dim records As New List(Of Integer)({1, 5, 0, align, valign, rows, cols, 1, 0})
        ' Each of the rows x cols cells is an empty record 1, 0, so the 2 x 2 case adds four.
        For i As Integer = 1 To rows * cols
            records.AddRange({1, 0})
        Next
        records.AddRange({0, 0, 0})
        Dim eq As Equation = New EquationReader().Parse(Stream(3, records.ToArray()))
        Dim m As EquationMatrix = CType(CType(eq.SubItems(0), EquationRow).SubItems(0), EquationMatrix)
        ' A byte above &H7F sets the flag while its low value still picks the alignment: &H81
        ' gives EqualRows and columnalign left, and &H83 gives EqualCols and rowalign bottom.
        Assert.Equal(align > &H7F, m.EqualRows)
        Assert.Equal(valign > &H7F, m.EqualCols)
        ' With one row there is no rowlines attribute and with one column no columnlines, as no
        ' inner border exists.
        Assert.StartsWith(expected, Inner(New MathMLRenderer().Render(eq)).Replace("<mrow>", ""))
    End Sub

    <Fact>
    Public Sub EmbellishmentsAttachToTheIdentifierOrAnEmptySpace()
        ' With nothing before it, the embellishment sits over an empty mspace as an accent arrow.
        Assert.Equal("<mover accent=""true""><mspace /><mo>→</mo></mover>", Render(6, 11, 0, 0))
        ' After x, it joins the identifier's text as the combining character ChrW(&H307).
        Assert.Equal("<mi>x" & ChrW(&H307) & "</mi>", Render(2, 131, AscW("x"), 0, 6, 2, 0, 0))
    End Sub

    <Theory>
    <InlineData(1, "[", ",", "<mo fence=""true"">[</mo><mi>a</mi><mo separator=""true"">,</mo><mi>b</mi>")>
    <InlineData(2, ",", "]", "<mi>a</mi><mo separator=""true"">,</mo><mi>b</mi><mo fence=""true"">]</mo>")>
    Public Sub ComplexFenceWithOneSideKeepsBothBodies(param1 As Integer, glyph1 As String, glyph2 As String, expected As String)
        ' param1 picks the side: 1 keeps only "[" as a fence and 2 keeps only "]"; the other glyph
        ' becomes a separator, and both bodies a and b still render.
        Assert.Equal(expected, Render(3, 45, param1, 0, 1, 2, 131, AscW("a"), 0, 0, 1, 2, 131, AscW("b"), 0, 0,
                                      2, 134, AscW(glyph1), 0, 2, 134, AscW(glyph2), 0, 0))
    End Sub

    <Theory>
    <InlineData(30)>
    <InlineData(31)>
    Public Sub SumWithoutLimitsKeepsItsOperator(code As Integer)
        ' Codes 30 and 31 with param1 2 drop the limits a and b but must keep the ∑ operator.
        Assert.Equal("<mo mathsize=""big"">∑</mo><mi>f</mi>", Render(3, code, 2, 0, 1, 2, 131, AscW("f"), 0, 0,
                     1, 2, 131, AscW("a"), 0, 0, 1, 2, 131, AscW("b"), 0, 0, 2, 134, &H11, &H22, 0))
    End Sub
End Class
