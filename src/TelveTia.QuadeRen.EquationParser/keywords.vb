''' <summary>
''' Describes a typeset token, which is itself a container carrying text, a token type, a point
''' size, a font style and a length string. SizeStructure wraps a point size and offers shared
''' defaults from 5 to 18 points. StyleStructure pairs a font family with combinable bold and italic
''' flags, and its shared defaults use Times New Roman or Symbol.
''' </summary>
Friend Class MathToken
    Inherits EquationContainer

    Public Text As String
    Public TokenType As MathTokenType
    Public Size As SizeStructure
    Public Style As StyleStructure
    Public Length As String
End Class

Public Class SizeStructure
    Public Points As Single
    Public Const UNITSPERPOINT As Integer = 32

    Public Sub New()
    End Sub

    Public Sub New(ByVal points As Single)
        Me.Points = points
    End Sub

    ''' <summary>
    ''' ReadOnly fixes only the reference, and Points stays writable. Changing Points on one of
    ''' these defaults therefore changes it for every user of that shared instance.
    ''' </summary>
    Public Shared ReadOnly DEFAULTFULLSIZE As New SizeStructure(12.0!)
    Public Shared ReadOnly DEFAULTSUBSIZE As New SizeStructure(7.0!)
    Public Shared ReadOnly DEFAULTSUBSUBSIZE As New SizeStructure(5.0!)
    Public Shared ReadOnly DEFAULTSYMBOLSIZE As New SizeStructure(18.0!)
    Public Shared ReadOnly DEFAULTSUBSYMBSIZE As New SizeStructure(12.0!)
End Class

Friend Class StyleStructure
    Public Family As String
    <Flags()> _
    Public Enum FontAttributes As Integer
        Regular = 0
        Bold = 1
        Italic = 2
    End Enum
    Public Attributes As FontAttributes

    Public Sub New()
    End Sub

    Public Sub New(ByVal family As String, ByVal attributes As FontAttributes)
        Me.Family = family
        Me.Attributes = attributes
    End Sub

    Public ReadOnly Property IsSymbol() As Boolean
        Get
            ' The match ignores case, so "symbol" also counts. A Family of Nothing compares less
            ' than any string and gives False.
            Return String.Compare(Family, "Symbol", True) = 0
        End Get
    End Property


    Public Shared ReadOnly DEFAULTTEXTSTYLE As New StyleStructure("Times New Roman", FontAttributes.Regular)
    Public Shared ReadOnly DEFAULTFUNCSTYLE As New StyleStructure("Times New Roman", FontAttributes.Regular)
    Public Shared ReadOnly DEFAULTVARSTYLE As New StyleStructure("Times New Roman", FontAttributes.Italic)
    Public Shared ReadOnly DEFAULTLCGREEKSTYLE As New StyleStructure("Symbol", FontAttributes.Italic)
    Public Shared ReadOnly DEFAULTUCGREEKSTYLE As New StyleStructure("Symbol", FontAttributes.Regular)
    Public Shared ReadOnly DEFAULTSYMBOLSTYLE As New StyleStructure("Symbol", FontAttributes.Regular)
    Public Shared ReadOnly DEFAULTMATRIXSTYLE As New StyleStructure("Times New Roman", FontAttributes.Bold)
    Public Shared ReadOnly DEFAULTNUMBERSTYLE As New StyleStructure("Times New Roman", FontAttributes.Bold)
    Public Shared ReadOnly DEFAULTMATHTYPESTYLE As New StyleStructure("Times New Roman", FontAttributes.Regular)

End Class
