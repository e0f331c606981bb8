''' <summary>
''' The option presets. Each is one bit, so a field's IncludeInList mode lists every preset that
''' turns it on; Custom is no preset.
''' </summary>
<Flags()>
Public Enum ListMode
    Custom = 0
    AllInfo = 1
    AllInfoButStyles = 2
    MinInfoAddProp = 4
    MinInfo = 8
End Enum

''' <summary>
''' Marks a Boolean option shown in the options list, with its description and the presets that
''' turn it on (none when only a description is given).
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class IncludeInListAttribute
    Inherits Attribute

    Public ReadOnly Description As String
    Public ReadOnly Mode As ListMode

    Public Sub New(ByVal description As String)
        Me.New(description, ListMode.Custom)
    End Sub

    Public Sub New(ByVal description As String, ByVal mode As ListMode)
        Me.Description = description
        Me.Mode = mode
    End Sub
End Class
