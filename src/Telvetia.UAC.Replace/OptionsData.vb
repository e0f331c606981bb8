''' <summary>
''' Holds one replace job's settings: find and replacement text, matching mode, case-insensitivity
''' and backup switch.
''' </summary>
Public Class OptionsData
    Public Enum ReplaceMode
        SimpleMode
        WildcardMode
        RegExpression
    End Enum

    Public Mode As ReplaceMode = ReplaceMode.SimpleMode
    Public Find As String = String.Empty
    Public Replace As String = String.Empty
    Public IgnoreCase As Boolean = True
    Public BackupFiles As Boolean = True
End Class
