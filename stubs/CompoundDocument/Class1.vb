' Stand-in for the product's licence and trial check, which W2XML's start program asks before it
' starts the console: this one has no licence server behind it, so it always refuses.
Public Class Class1
    ''' <summary>Asks whether the licence or trial allows the program to run: never here.</summary>
    Public Shared Function GetT() As Boolean
        Return False
    End Function

    ''' <summary>Tells the user that the licence is refused.</summary>
    Public Shared Sub SiteT()
        MessageBox.Show("The licence for W2XML is refused: this copy is not licensed to run.", "W2XML licence", MessageBoxButtons.OK, MessageBoxIcon.Stop)
    End Sub
End Class
