''' <summary>
''' Dialog whose text boxes, combo box and check boxes ReplaceOptions.Change fills from the settings
''' and reads back.
''' </summary>
Public Class OptionsForm

    Private Sub OptionsForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
