''' <summary>
''' Equation Editor 3 (MTEF v3) template selector codes, as EquationTemplate.TemplateCode holds
''' them. Fences (0 To 12) and sums (29 To 38) are routed by range in MathMLTemplate.
''' </summary>
Friend Enum TemplateType As Byte
    Sqrt = 13
    Frac = 14
    Postsub = 15
    Underline2 = 16
    Underline1 = 17
    Arrows1 = 18
    Arrows2 = 19
    Arrows3 = 20
    Int1 = 21
    Int2 = 22
    Int3 = 23
    OComInt1 = 24
    OComInt2 = 25
    OComInt3 = 26
    HorFence1 = 27
    HorFence2 = 28
    Subs = 39
    Enclose = 40
    FracNoStack = 41
    BigSubs1 = 42
    OComSubs = 43
    Presub = 44
    ComplexFence = 45
    NegUnderline1 = 46
    NegUnderline2 = 47
End Enum

Friend Class TextUtil
    ''' <summary>Symbol-font codes &amp;H20 to &amp;HFF that differ from their Unicode value, in pairs.</summary>
    Private Shared ReadOnly SymbolTable As Integer() = {
        &H22, &H2200, &H24, &H2203, &H27, &H220B, &H2A, &H2217, &H2D, &H2212, &H40, &H2245,
        &H41, &H391, &H42, &H392, &H43, &H3A7, &H44, &H394, &H45, &H395, &H46, &H3A6, &H47, &H393, &H48, &H397, &H49, &H399, &H4A, &H3D1,
        &H4B, &H39A, &H4C, &H39B, &H4D, &H39C, &H4E, &H39D, &H4F, &H39F, &H50, &H3A0, &H51, &H398, &H52, &H3A1, &H53, &H3A3, &H54, &H3A4,
        &H55, &H3A5, &H56, &H3C2, &H57, &H3A9, &H58, &H39E, &H59, &H3A8, &H5A, &H396, &H5C, &H2234, &H5E, &H22A5,
        &H61, &H3B1, &H62, &H3B2, &H63, &H3C7, &H64, &H3B4, &H65, &H3B5, &H66, &H3C6, &H67, &H3B3, &H68, &H3B7, &H69, &H3B9, &H6A, &H3D5,
        &H6B, &H3BA, &H6C, &H3BB, &H6D, &H3BC, &H6E, &H3BD, &H6F, &H3BF, &H70, &H3C0, &H71, &H3B8, &H72, &H3C1, &H73, &H3C3, &H74, &H3C4,
        &H75, &H3C5, &H76, &H3D6, &H77, &H3C9, &H78, &H3BE, &H79, &H3C8, &H7A, &H3B6, &H7E, &H223C,
        &HA1, &H3D2, &HA2, &H2032, &HA3, &H2264, &HA4, &H2044, &HA5, &H221E, &HA6, &H192, &HA7, &H2663, &HA8, &H2666, &HA9, &H2665, &HAA, &H2660,
        &HAB, &H2194, &HAC, &H2190, &HAD, &H2191, &HAE, &H2192, &HAF, &H2193, &HB0, &HB0, &HB1, &HB1, &HB2, &H2033, &HB3, &H2265, &HB4, &HD7,
        &HB5, &H221D, &HB6, &H2202, &HB7, &H2022, &HB8, &HF7, &HB9, &H2260, &HBA, &H2261, &HBB, &H2248, &HBC, &H2026, &HBF, &H21B5,
        &HC0, &H2135, &HC1, &H2111, &HC2, &H211C, &HC3, &H2118, &HC4, &H2297, &HC5, &H2295, &HC6, &H2205, &HC7, &H2229, &HC8, &H222A, &HC9, &H2283,
        &HCA, &H2287, &HCB, &H2284, &HCC, &H2282, &HCD, &H2286, &HCE, &H2208, &HCF, &H2209, &HD0, &H2220, &HD1, &H2207, &HD2, &HAE, &HD3, &HA9,
        &HD4, &H2122, &HD5, &H220F, &HD6, &H221A, &HD7, &H22C5, &HD8, &HAC, &HD9, &H2227, &HDA, &H2228, &HDB, &H21D4, &HDC, &H21D0, &HDD, &H21D1,
        &HDE, &H21D2, &HDF, &H21D3, &HE0, &H25CA, &HE1, &H2329, &HE2, &HAE, &HE3, &HA9, &HE4, &H2122, &HE5, &H2211, &HF1, &H232A, &HF2, &H222B,
        &HF3, &H2320, &HF5, &H2321}

    ''' <summary>
    ''' Maps a Symbol-font character (a one-character String, as EquationChar.Symbol holds it)
    ''' to Unicode. A code in U+F020 to U+F0FF is looked up by its low byte; a Symbol code the
    ''' table lacks keeps its value, and any other character comes back unchanged.
    ''' </summary>
    Public Shared Function SymbCharToUnicode(ByVal symbol As String) As Char
        Dim code As Integer = AscW(symbol)
        Dim key As Integer = code
        If code >= &HF020 AndAlso code <= &HF0FF Then key = code And &HFF
        For i As Integer = 0 To SymbolTable.Length - 1 Step 2
            If SymbolTable(i) = key Then Return ChrW(SymbolTable(i + 1))
        Next
        Return ChrW(key)
    End Function
End Class
