Imports TelveTia.QuadeRen.EquationParser

Module Program
    ''' <summary>Reads the Equation Native file named on the command line and prints its MathML.</summary>
    Sub Main(args As String())
        Dim eq As Equation = New EquationReader().Parse(args(0))
        Dim settings As New Xml.XmlWriterSettings With {.Indent = True}
        Using w As Xml.XmlWriter = Xml.XmlWriter.Create(Console.Out, settings)
            Call New MathMLRenderer().Render(eq).WriteTo(w)
        End Using
        Console.WriteLine()
    End Sub
End Module
