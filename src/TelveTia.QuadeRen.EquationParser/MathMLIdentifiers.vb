' Turns one MathToken into a MathML leaf appended to parent, chosen by token type: identifiers and
' function names become mi, operators, fences and separators become mo, and numbers become mn.
' Anything else, including Text, Space and Unknown, becomes mtext. Each element carries the token
' text.
Imports System
Imports System.Xml
Friend Class MathMLIdentifiers
    Public Shared Sub ProcessToken(ByVal v As IEquationVisitor, ByVal c As MathToken, ByVal parent As XmlElement)
        Select Case c.TokenType
            Case MathTokenType.Identifier
                Dim n As XmlElement = parent.OwnerDocument.CreateElement("mi", Constants.MathMLNS)
                n.InnerText = c.Text
                parent.AppendChild(n)
            Case MathTokenType.FunctionIdentifier
                Dim n As XmlElement = parent.OwnerDocument.CreateElement("mi", Constants.MathMLNS)
                n.InnerText = c.Text
                parent.AppendChild(n)
                ' Unless NoExtendendSymbols is set, a function name is followed by an mo holding
                ' Constants.ApplyFunction.
                If Not v.Settings.NoExtendendSymbols Then
                    n = parent.OwnerDocument.CreateElement("mo", Constants.MathMLNS)
                    n.InnerText = Constants.ApplyFunction
                    parent.AppendChild(n)
                End If
            Case MathTokenType.Operator, MathTokenType.Fence, MathTokenType.Separator
                Dim n As XmlElement = parent.OwnerDocument.CreateElement("mo", Constants.MathMLNS)
                n.InnerText = c.Text
                parent.AppendChild(n)
            Case MathTokenType.Number
                Dim n As XmlElement = parent.OwnerDocument.CreateElement("mn", Constants.MathMLNS)
                n.InnerText = c.Text
                parent.AppendChild(n)
            Case Else
                Dim n As XmlElement = parent.OwnerDocument.CreateElement("mtext", Constants.MathMLNS)
                n.InnerText = c.Text
                parent.AppendChild(n)
        End Select
    End Sub

End Class
