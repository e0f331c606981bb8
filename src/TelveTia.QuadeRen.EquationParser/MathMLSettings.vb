' Boolean switches the renderers read through the visitor's Settings.
Imports System
Public Class MathMLSettings
    Public NonUnicodeSuffix As Boolean = False
    Public NoExtendendSymbols As Boolean = False
    Public RepeatIntegrals As Boolean = True
End Class
