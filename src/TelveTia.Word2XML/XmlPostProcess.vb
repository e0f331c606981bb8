Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath

Public Class XmlPostProcess

    ' Look for attributes named cdata.  (in the w2x extension namespace)
    ' If attribute found then get value
    '      Remove attribute from element
    '      If value is "xml" then take inner XML string and wrap it with a CDataSection
    '      If value is "html" then take inner XML string, clean it up, and wrap it with
    '           a CDataSection.
    '      If value is "text" then take text value and wrap it with a CDataSection,
    '           escaping magic characters if necessary.
    Public Overloads Shared Function RemoveCDATAAttrs(ByVal doc As XmlDocument) As Boolean
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("w2x", Namespaces.xmlns_ext)
        ' This matches marked elements at any depth in document order, so an outer element comes
        ' before the elements nested inside it.
        Dim cdataNodes As XmlNodeList = doc.SelectNodes("//*[attribute::w2x:cdata]", nsmgr)
        If cdataNodes.Count > 0 Then
            Dim element As XmlElement
            For Each element In cdataNodes
                Dim attr As XmlAttribute = element.GetAttributeNode("cdata", Namespaces.xmlns_ext)
                ' The value is read before the attribute node is removed.
                Dim cData As String = attr.Value
                element.RemoveAttributeNode(attr)
                ' This also drops this element's xmlns declaration for the attribute's prefix, so
                ' the extension namespace does not reach the output. If the prefix is declared on
                ' an ancestor, nothing is removed here.
                element.RemoveAttribute(attr.Prefix, "http://www.w3.org/2000/xmlns/")
                If cdata = "xml" Then
                    ' The markup is captured before the children are removed, and then it is
                    ' stored as one CDATA section.
                    Dim xml As String = element.InnerXml
                    ' We first remove existing children of the current node
                    Do While element.ChildNodes.Count > 0
                        element.RemoveChild(element.LastChild)
                    Loop
                    element.AppendChild(doc.CreateCDataSection(xml))
                ElseIf cdata = "html" Then
                    Dim html As String = XHtml2Html(element.InnerXml)
                    ' We first remove existing children of the current node
                    Do While element.ChildNodes.Count > 0
                        element.RemoveChild(element.LastChild)
                    Loop
                    element.AppendChild(doc.CreateCDataSection(html))
                ElseIf cdata = "text" Then
                    ' Find all descendent text and significant whitespace nodes
                    ' of this element that are not themselves within inner
                    ' ignore cdata elements.
                    ' replace them with an "escaped" cdata node containing the
                    ' same text.  This "fixes up" any cases where the user may
                    ' have typed other xml character content if such content was
                    ' allowed by the schema (such as when using the AltInput plugin).
                    Dim allTextNodeQueue As New Queue()
                    allTextNodeQueue.Enqueue(element)
                    Dim textNodes As New ArrayList()
                    Dim docEl As XmlElement
                    While allTextNodeQueue.Count > 0
                        docEl = allTextNodeQueue.Dequeue()
                        Dim childNode As XmlNode
                        For Each childNode In docEl.ChildNodes
                            Select Case childNode.NodeType
                                Case XmlNodeType.Text, XmlNodeType.SignificantWhitespace
                                    ' Text nodes are collected here rather than replaced, because
                                    ' changing ChildNodes while it is being enumerated would
                                    ' disturb the For Each.
                                    textNodes.Add(childNode)
                                Case XmlNodeType.Element
                                    ' Nested elements that carry their own cdata attribute are not
                                    ' descended into. They are converted when the outer loop
                                    ' reaches their own entry.
                                    If CType(childNode, XmlElement).GetAttributeNode("cdata", Namespaces.xmlns_ext) Is Nothing Then
                                        allTextNodeQueue.Enqueue(childNode)
                                    End If
                            End Select
                        Next
                        ' handle the text nodes immediately, so that the order
                        ' and spacing of inner cdata blocks is "correct" in
                        ' relation to other text in the expected case
                        If textNodes.Count > 0 Then
                            Dim textNode As XmlNode
                            For Each textNode In textNodes
                                ' NOTE:  we're going to leave incorrectly formed
                                ' character content as is & is this is same as it
                                ' already was output, will pass through cleanly
                                ' Where it happens to be well-formed, it will be
                                ' cleaned up as needed.
                                textNode.ParentNode.InsertBefore( _
                                    doc.CreateCDataSection(textNode.Value), _
                                    textNode)
                                textNode.ParentNode.RemoveChild(textNode)
                            Next
                            ' The list is cleared so the next dequeued element starts with an
                            ' empty batch.
                            textNodes.Clear()
                        End If
                    End While
                End If
            Next
            ' This returns True whenever a marked element was found, even if its value is none of
            ' the three handled ones.
            Return True
        End If
        Return False
    End Function

    Private Shared Function GetXHtml2HtmlTransform() As XslTransform
        ' Static keeps one loaded transform for the life of the process.
        Static transform As XslTransform
        If IsNothing(transform) Then
            Dim xslt As New XmlDocument()
            ' The default namespace is XSLT, so unprefixed names are XSLT instructions. Each
            ' element is rebuilt under its local name only, which drops the XHTML namespace.
            ' Attributes are copied, and text passes through the built-in rule.
            xslt.LoadXml( _
                "<stylesheet version='1.0' xmlns='http://www.w3.org/1999/XSL/Transform'>" + _
                    "<output method='html' />" + _
                    "<template match='*'>" + _
                    "<element name='{local-name(.)}'>" + _
                    "<copy-of select='@*' />" + _
                    "<apply-templates select='node()' />" + _
                    "</element>" + _
                    "</template>" + _
                "</stylesheet>")
            transform = New XslTransform()
            transform.Load(xslt, Nothing, Nothing)
        End If
        Return transform
    End Function

    ' take something that's supposedly well-formed xhtml and convert (mangle)
    ' it to html for output.
    Private Shared Function XHtml2Html(ByVal s As String) As String
        ' An empty fragment is returned unchanged without being parsed.
        If s = "" Then
            Return s
        End If
        Dim doc As New XmlDocument
        ' The body wrapper gives the fragment a single root, so several top-level nodes or bare
        ' text still parse.
        doc.LoadXml("<body>" & s & "</body>")
        Dim sw As New StringWriter()
        GetXHtml2HtmlTransform().Transform(doc, Nothing, sw, Nothing)
        sw.Close()
        Dim html As String = sw.ToString()
        ' This keeps what lies between the wrapper's tags. For "<body><p>a</p></body>", inner is 6
        ' and final is 14, which gives "<p>a</p>".
        Dim inner As Int32 = html.IndexOf(">"c) + 1
        Dim final As Int32 = html.LastIndexOf("<"c)
        Return html.Substring(inner, final - inner)
    End Function

End Class
