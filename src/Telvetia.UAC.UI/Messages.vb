' Looks up localized text by name from the Messages.resources set embedded in the assembly that
' contains App. A single instance is created on first use and reused for every later lookup. The
' overloads with parameters pass the looked-up text to String.Format as its format string.
Imports System.Resources
Imports System.Reflection


Public Class Messages
    Private Shared _Instance As Messages
    Private _resourceMan As ResourceSet


    Protected Shared Function GetInstance() As Messages
        If IsNothing(_Instance) Then
            _Instance = New Messages
        End If
        Return _Instance
    End Function

    Private Function _getString(ByVal name As String)
        Dim result As String
        ' An unknown name yields Nothing: debug builds report it through the assertion, and
        ' callers receive Nothing.
        result = _resourceMan.GetObject(name)
        Debug.Assert(Not IsNothing(result), "Item " + name + " is not defined in messages.")
        Return result
    End Function

    Public Shared Function getString(ByVal name As String) As String
        Return GetInstance()._getString(name)
    End Function

    Public Shared Function getString(ByVal name As String, ByVal param1 As String) As String
        ' Example: a resource "Copied {0} files" with param1 "3" returns "Copied 3 files".
        Return String.Format(getString(name), param1)
    End Function
    Public Shared Function getString(ByVal name As String, ByVal param1 As String, ByVal param2 As String) As String
        Return String.Format(getString(name), param1, param2)
    End Function

    Protected Sub New()
        Dim a As Assembly = System.Reflection.Assembly.GetAssembly(GetType(App))
        ' This overload prefixes the resource name with the namespace of Me.GetType, so the
        ' embedded name must carry that same namespace.
        Dim x As New System.Resources.ResourceSet(a.GetManifestResourceStream(Me.GetType, "Messages.resources"))
        _resourceMan = x

    End Sub

End Class
