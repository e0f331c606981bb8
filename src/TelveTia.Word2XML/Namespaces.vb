' Holds the XML namespace URIs for VML, Office, Word, XHTML, MathML and a project-specific
' extension vocabulary as shared string constants.
Imports System

Public Class Namespaces
    Public Const xmlns_v as String = "urn:schemas-microsoft-com:vml"
    Public Const xmlns_o as String = "urn:schemas-microsoft-com:office:office"
    Public Const xmlns_w as String = "urn:schemas-microsoft-com:office:word"
    Public Const xmlns As String = "http://www.w3.org/1999/xhtml"
    Public Const xmlns_ext As String = "urn:schemas-telvetia-com:word-to-xml:extensions"
    Public Const xmlns_mml as String = "http://www.w3.org/1998/Math/MathML"
End Class
