' Declares the token categories the tokenizer produces, the alignment and border codes the table
' renderer reads, and shared constants such as the MathML namespace and the ApplyFunction
' character written after function names.
Imports System
Friend Enum MathTokenType
    Unknown
    Identifier
    FunctionIdentifier
    Number
    [Operator]
    Fence
    Separator
    Text
    ''' <summary>
    ''' Space tokens carry no characters and fall through to the mtext case when rendered.
    ''' </summary>
    Space
End Enum

Public Enum AlignType
    Left = 1
    Center = 2
    Right = 3
    EqualSign = 4
    DotSign = 5
End Enum

Public Enum VAlignType
    Top = 1
    Middle = 2
    Bottom = 3
End Enum

Public Enum BorderType
    None = 0
    Solid = 1
    Dashed = 2
    Dotted = 3
End Enum

Friend Class Constants
    Public Const MathMLNS As String = "http://www.w3.org/1998/Math/MathML"
    Public Const ApplyFunction As Char = CChar(ChrW(&HE8A0))
    Public Const OverBrace As Char = CChar(ChrW(&HF612))
    Public Const UnderBrace As Char = CChar(ChrW(&HF613))
    Public Const DivOp As Char = "/"c
End Class
