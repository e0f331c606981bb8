Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Xsl
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports TelveTia.QuadeRen.EquationParser

''' <summary>
''' Converts one Word document or web page to XML in the output folder. The page is parsed into
''' an XHTML document, and each option that is on then takes its step, in a fixed order.
''' </summary>
Public Class WordXMLPlugin
    Inherits Telvetia.UAC.Plugin.Plugin

    ''' <summary>
    ''' Passed to Word's SaveAs below as the file format, so the document is written out as a web
    ''' page.
    ''' </summary>
    Private Const wdFormatHTML As Integer = 8

    Public Sub New(ByVal opt As Telvetia.UAC.Plugin.Options)
        MyBase.New(opt)
    End Sub

    ''' <summary>
    ''' Options is cast with DirectCast, so a plugin built with any Options that is not a
    ''' WordXMLOptions throws InvalidCastException the first time Data is read.
    ''' </summary>
    Private ReadOnly Property Data() As WordXMLOptionsData
        Get
            Return DirectCast(Options, WordXMLOptions).Data
        End Get
    End Property

    Protected Overrides Sub ProcessFile(ByVal file As String)
        Dim d As WordXMLOptionsData = Data
        Dim name As String = Path.GetFileName(file)
        Dim ext As String = Path.GetExtension(file).ToLower()
        Dim isRaw As Boolean = name.ToLower().EndsWith(".raw.xml")
        ' A raw file loses its whole ".raw.xml" tail: "report.raw.xml" (14 characters) keeps its
        ' first 6, "report". Any other file loses only its last extension, so "a.b.doc" gives
        ' "a.b".
        name = If(isRaw, name.Substring(0, name.Length - 8), Path.GetFileNameWithoutExtension(file))
        Directory.CreateDirectory(d.OutputPath)
        Dim outExt As String = If(String.IsNullOrEmpty(d.OutputExtension), ".xml", d.OutputExtension)
        ' A blank OutputExtension gives ".xml", and "html" becomes ".html".
        If Not outExt.StartsWith(".") Then outExt = "." & outExt
        Dim output As String = Path.Combine(d.OutputPath, name & outExt)

        Dim page As String = file
        Dim generated As String = Nothing
        Dim doc As XmlDocument
        ' A file saved earlier by SaveRawXML is loaded as XML as it stands, so it skips Word and
        ' the HTML parse and can be converted again with other options.
        If isRaw Then
            doc = New XmlDocument
            doc.Load(file)
        Else
            ' Only .doc and .rtf go through Word; any other file is read as HTML text directly.
            If ext = ".doc" OrElse ext = ".rtf" Then
                generated = Path.Combine(d.OutputPath, name & ".htm")
                SaveAsHtml(file, generated)
                page = generated
            End If
            doc = PageToXml(IO.File.ReadAllText(page))
        End If
        ' Saved before the Converter runs, so it holds the page as parsed, before any option
        ' changes it.
        If d.SaveRawXML Then doc.Save(Path.Combine(d.OutputPath, name & ".raw.xml"))

        Dim c As New Converter(doc, page, d)
        ' Run may replace the document (ApplyXsl does), so the result is read back from c.Doc
        ' rather than from doc.
        c.Run(name)
        doc = c.Doc
        doc.Save(output)
        ' This comes after Run because MoveImages and ConvertEquations read files next to the
        ' generated page, and the page and its name_files folder both lie in OutputPath.
        If Not IsNothing(generated) AndAlso d.RemoveGeneratedHTMLFile Then
            IO.File.Delete(generated)
            Dim folder As String = Path.Combine(d.OutputPath, name & "_files")
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End If
        Log("link", output)
    End Sub

    ''' <summary>Word opens the document and saves it as a web page.</summary>
    Private Shared Sub SaveAsHtml(ByVal file As String, ByVal htm As String)
        ' word is typed Object, so its Documents, SaveAs, Close and Quit calls are bound at run
        ' time through COM.
        Dim word As Object = CreateObject("Word.Application")
        Try
            Dim document As Object = word.Documents.Open(Path.GetFullPath(file))
            document.SaveAs(Path.GetFullPath(htm), wdFormatHTML)
            document.Close()
        Finally
            word.Quit()
        End Try
    End Sub

    ''' <summary>
    ''' Parses a page into an XmlDocument in the XHTML namespace. Word's conditional comments are
    ''' opened first, so their XML islands and shapes become elements.
    ''' </summary>
    Friend Shared Function PageToXml(ByVal html As String) As XmlDocument
        ' Only the conditional markers go, not what they enclose: "<!--[if gte mso
        ' 9]><xml>…</xml><![endif]-->" leaves "<xml>…</xml>". Downlevel markers such as "<![if
        ' !vml]>" have no "--" and stay, to become comments in AddNode.
        html = Regex.Replace(html, "<!--\[if [^\]]*\]>|<!\[endif\]-->", "")
        Dim hd As New HtmlAgilityPack.HtmlDocument
        hd.LoadHtml(html)
        Dim doc As New XmlDocument
        ' The search covers the whole tree. A page with no html element gets a new XHTML html
        ' element, and every top-level node is placed under it.
        Dim root As HtmlAgilityPack.HtmlNode = hd.DocumentNode.SelectSingleNode("//html")
        If IsNothing(root) Then
            Dim e As XmlElement = doc.CreateElement("html", Namespaces.xmlns)
            doc.AppendChild(e)
            AddChildren(hd.DocumentNode, e)
        Else
            AddNode(root, doc)
        End If
        ' Declaring o, v and w on the root lets the saved file use those prefixes without
        ' repeating the declarations on each element.
        Dim top As XmlElement = doc.DocumentElement
        top.SetAttribute("xmlns:o", Namespaces.xmlns_o)
        top.SetAttribute("xmlns:v", Namespaces.xmlns_v)
        top.SetAttribute("xmlns:w", Namespaces.xmlns_w)
        Return doc
    End Function

    ''' <summary>
    ''' Known prefixes are matched in any case. Any other prefix, such as st1, is searched for on
    ''' the node and then on each ancestor; an html element declaring xmlns:st1 as the smart-tag
    ''' namespace therefore places those elements where the RemoveSmartTags step looks for them.
    ''' </summary>
    Private Shared Function NamespaceOf(ByVal prefix As String, ByVal node As HtmlAgilityPack.HtmlNode) As String
        Select Case prefix.ToLower()
            Case "" : Return Namespaces.xmlns
            Case "o" : Return Namespaces.xmlns_o
            Case "v" : Return Namespaces.xmlns_v
            Case "w" : Return Namespaces.xmlns_w
        End Select
        ' Other prefixes, such as smart tags, take the namespace the page declares for them.
        Dim n As HtmlAgilityPack.HtmlNode = node
        Do While Not IsNothing(n)
            Dim a As HtmlAgilityPack.HtmlAttribute = n.Attributes("xmlns:" & prefix)
            If Not IsNothing(a) Then Return a.Value
            n = n.ParentNode
        Loop
        ' A prefix declared nowhere still gets a URI of its own, so two different undeclared
        ' prefixes stay in different namespaces.
        Return "urn:w2x:prefix:" & prefix
    End Function

    Private Shared Sub AddChildren(ByVal node As HtmlAgilityPack.HtmlNode, ByVal parent As XmlNode)
        For Each child As HtmlAgilityPack.HtmlNode In node.ChildNodes
            AddNode(child, parent)
        Next
    End Sub

    Private Shared Sub AddNode(ByVal node As HtmlAgilityPack.HtmlNode, ByVal parent As XmlNode)
        Dim doc As XmlDocument = If(TypeOf parent Is XmlDocument, CType(parent, XmlDocument), parent.OwnerDocument)
        Select Case node.NodeType
            Case HtmlAgilityPack.HtmlNodeType.Text
                ' DeEntitize turns entities into characters, so &nbsp; arrives as U+00A0, the
                ' character ChangeNBSPToSpace looks for.
                parent.AppendChild(doc.CreateTextNode(HtmlAgilityPack.HtmlEntity.DeEntitize(node.InnerText)))
            Case HtmlAgilityPack.HtmlNodeType.Comment
                Dim text As String = CType(node, HtmlAgilityPack.HtmlCommentNode).Comment
                ' Downlevel markers such as <![if !vml]> stay as comments [if !vml].
                text = Regex.Replace(text, "^<!(--)?|(--)?>$", "").Replace("--", "- -")
                ' XML allows no "--" inside a comment and no final "-", so "a--b-" is stored as
                ' "a- -b- ".
                If text.EndsWith("-") Then text &= " "
                parent.AppendChild(doc.CreateComment(text))
            Case HtmlAgilityPack.HtmlNodeType.Element
                ' OriginalName keeps the page's case. Prefixed names keep it in their local part
                ' (o:DocumentProperties, o:OLEObject, as the XPaths below spell them), while plain
                ' HTML names are lowercased, so "P" becomes "p".
                Dim qname As String = node.OriginalName
                Dim colon As Integer = qname.IndexOf(":"c)
                Dim prefix As String = If(colon > 0, qname.Substring(0, colon), "")
                ' EncodeLocalName escapes characters that are not legal in an XML name, so odd tag
                ' names from the page do not make CreateElement throw.
                Dim local As String = XmlConvert.EncodeLocalName(If(colon > 0, qname.Substring(colon + 1), qname.ToLower()))
                Dim ns As String = NamespaceOf(prefix, node)
                Dim e As XmlElement = doc.CreateElement(If(prefix = "", local, XmlConvert.EncodeLocalName(prefix) & ":" & local), ns)
                For Each a As HtmlAgilityPack.HtmlAttribute In node.Attributes
                    Dim aname As String = a.OriginalName
                    ' Namespace declarations are not copied, since each element already has its
                    ' namespace from NamespaceOf and the root gets the o, v and w declarations in
                    ' PageToXml.
                    If aname.ToLower() = "xmlns" OrElse aname.ToLower().StartsWith("xmlns:") Then Continue For
                    Dim ac As Integer = aname.IndexOf(":"c)
                    Dim value As String = HtmlAgilityPack.HtmlEntity.DeEntitize(a.Value)
                    ' A prefixed attribute such as v:shapes is put in its prefix's namespace,
                    ' which is how the @v:shapes test in Survey finds it.
                    If ac > 0 Then
                        Dim ap As String = aname.Substring(0, ac)
                        e.SetAttributeNode(doc.CreateAttribute(XmlConvert.EncodeLocalName(ap), XmlConvert.EncodeLocalName(aname.Substring(ac + 1)), NamespaceOf(ap, node))).Value = value
                    Else
                        ' Attributes are lowercased only on unprefixed elements, so ShapeID,
                        ' ProgID and ObjectID on o:OLEObject keep the case Survey asks for.
                        e.SetAttribute(XmlConvert.EncodeLocalName(If(prefix = "", aname.ToLower(), aname)), value)
                    End If
                Next
                parent.AppendChild(e)
                AddChildren(node, e)
        End Select
    End Sub

    ''' <summary>
    ''' The steps of one conversion. What later steps need from the page (list styles, field and
    ''' page marks, the style sheet, equations) is read before the first step changes it.
    ''' </summary>
    Private Class Converter
        ''' <summary>
        ''' Public and writable because ApplyXsl swaps in a new document and ProcessFile reads it
        ''' back.
        ''' </summary>
        Public Doc As XmlDocument
        Private ReadOnly _Page As String
        Private ReadOnly _Data As WordXMLOptionsData
        Private ReadOnly _Ns As XmlNamespaceManager
        ''' <summary>
        ''' Each list paragraph mapped to its mso-list value, for example "l0 level2 lfo1".
        ''' </summary>
        Private ReadOnly _Lists As New Dictionary(Of XmlElement, String)
        ''' <summary>
        ''' The text nodes holding the numbers Word wrote out by hand in list paragraphs, removed by
        ''' RemoveAutonumeration.
        ''' </summary>
        Private ReadOnly _Numbers As New List(Of XmlNode)
        Private ReadOnly _PageBreaks As New List(Of XmlElement)
        ''' <summary>
        ''' Each equation's ObjectID with every picture element that shows it; ConvertEquations
        ''' replaces one picture and removes the rest.
        ''' </summary>
        Private ReadOnly _Equations As New List(Of KeyValuePair(Of String, List(Of XmlElement)))
        Private _StyleSheet As String = ""
        ''' <summary>
        ''' Full path of the oledata.mso file that holds the embedded objects.
        ''' </summary>
        Private _OleData As String

        Public Sub New(ByVal doc As XmlDocument, ByVal page As String, ByVal data As WordXMLOptionsData)
            Me.Doc = doc
            _Page = page
            _Data = data
            ' XPath 1.0 has no default namespace, so XHTML elements are matched through the "h"
            ' prefix registered here.
            _Ns = New XmlNamespaceManager(doc.NameTable)
            _Ns.AddNamespace("h", Namespaces.xmlns)
            _Ns.AddNamespace("o", Namespaces.xmlns_o)
            _Ns.AddNamespace("v", Namespaces.xmlns_v)
            _Ns.AddNamespace("w", Namespaces.xmlns_w)
            _Ns.AddNamespace("ext", Namespaces.xmlns_ext)
            ' The survey runs once, at construction, so it sees the page before Run applies any
            ' option.
            Survey()
        End Sub

        ''' <summary>
        ''' The matches are copied into a List, so steps that remove or move nodes while looping do
        ''' not disturb the selection.
        ''' </summary>
        Private Function Nodes(ByVal xpath As String) As List(Of XmlNode)
            Return Doc.SelectNodes(xpath, _Ns).Cast(Of XmlNode)().ToList()
        End Function

        ''' <summary>
        ''' Every node below n in document order. Unlike XPath, it keeps adjacent text nodes apart.
        ''' </summary>
        Private Shared Iterator Function Descendants(ByVal n As XmlNode) As IEnumerable(Of XmlNode)
            For Each c As XmlNode In n.ChildNodes
                Yield c
                For Each d As XmlNode In Descendants(c)
                    Yield d
                Next
            Next
        End Function

        Private Function TextNodes() As List(Of XmlNode)
            Return Descendants(Doc).Where(Function(n) n.NodeType = XmlNodeType.Text).ToList()
        End Function

        Private Shared Function StyleValue(ByVal e As XmlElement, ByVal name As String) As String
            ' With style "margin:0;mso-list:l0 level1 lfo1" and name "mso-list", this returns "l0
            ' level1 lfo1". A missing property, or no style attribute at all, gives "".
            Dim m As Match = Regex.Match(e.GetAttribute("style"), "(?:^|;)\s*" & name & "\s*:\s*([^;]*)", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value.Trim(), "")
        End Function

        Private Sub Survey()
            For Each s As XmlNode In Nodes("//h:style")
                ' Every style element's text is concatenated, with the "<!--" and "-->" wrapping
                ' at its ends removed; SaveStyle later writes this text.
                _StyleSheet &= Regex.Replace(s.InnerText, "^\s*<!--|-->\s*$", "")
            Next
            For Each p As XmlElement In Nodes("//h:*[contains(@style,'mso-list')]")
                Dim list As String = StyleValue(p, "mso-list")
                ' Values beginning with "Ignore" are not taken as list paragraphs.
                If list = "" OrElse list.StartsWith("Ignore", StringComparison.OrdinalIgnoreCase) Then Continue For
                _Lists(p) = list
                ' The number Word writes lies between the [if !supportLists] and [endif] markers.
                Dim inside As Boolean = False
                ' The markers are the comments AddNode made from "<![if !supportLists]>" and
                ' "<![endif]>", so each text node between them counts as the number.
                For Each n As XmlNode In Descendants(p)
                    If n.NodeType = XmlNodeType.Comment Then
                        If n.Value.StartsWith("[if !supportLists]") Then inside = True
                        If n.Value.StartsWith("[endif]") Then inside = False
                    ElseIf inside AndAlso n.NodeType = XmlNodeType.Text Then
                        _Numbers.Add(n)
                    End If
                Next
            Next
            ' Page breaks are found by their style now, because RemoveStyle deletes every @style
            ' before InsertPageMarkers runs.
            For Each br As XmlElement In Nodes("//h:br")
                If StyleValue(br, "page-break-before").ToLower() = "always" Then _PageBreaks.Add(br)
            Next
            If _Data.AddFieldGroups Then
                ' Field marks become marker elements, so no other step removes them first.
                For Each span As XmlElement In Nodes("//h:span[contains(@style,'mso-element:field-')]")
                    Dim kind As String = StyleValue(span, "mso-element")
                    If kind = "field-begin" OrElse kind = "field-end" Then
                        ' The whole span, together with its content, is replaced by an empty
                        ' marker named after the mark, ext:field-begin or ext:field-end.
                        span.ParentNode.ReplaceChild(Doc.CreateElement("ext", kind, Namespaces.xmlns_ext), span)
                    End If
                Next
            End If
            For Each ole As XmlElement In Nodes("//o:OLEObject[@ProgID='Equation.3']")
                Dim shape As String = ole.GetAttribute("ShapeID")
                Dim pictures As New List(Of XmlElement)
                ' Each picture of an object is either a v:shape whose id is the object's ShapeID
                ' or an img whose v:shapes attribute names it.
                For Each pic As XmlElement In Nodes("//v:shape[@id='" & shape & "'] | //h:img[@v:shapes='" & shape & "']")
                    pictures.Add(pic)
                Next
                _Equations.Add(New KeyValuePair(Of String, List(Of XmlElement))(ole.GetAttribute("ObjectID"), pictures))
            Next
            Dim link As XmlElement = CType(Doc.SelectSingleNode("//h:link[@rel='OLE-Object-Data']", _Ns), XmlElement)
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(_Page))
            ' The href of the OLE-Object-Data link is unescaped and read relative to the page's
            ' folder, so "a%20b_files/oledata.mso" becomes "a b_files/oledata.mso". With no link,
            ' the name_files/oledata.mso next to the page is used.
            _OleData = If(IsNothing(link), Path.Combine(folder, Path.GetFileNameWithoutExtension(_Page) & "_files", "oledata.mso"),
                          Path.Combine(folder, Uri.UnescapeDataString(link.GetAttribute("href"))))
        End Sub

        ''' <summary>Takes a node, or an attribute, out of the document.</summary>
        Private Shared Sub Remove(ByVal n As XmlNode)
            ' An attribute's ParentNode is Nothing, so it has to be removed through its owner
            ' element. A node that is already detached is left as it is.
            If TypeOf n Is XmlAttribute Then
                CType(n, XmlAttribute).OwnerElement.RemoveAttributeNode(CType(n, XmlAttribute))
            ElseIf Not IsNothing(n.ParentNode) Then
                n.ParentNode.RemoveChild(n)
            End If
        End Sub

        Private Shared Sub Unwrap(ByVal e As XmlNode)
            Dim parent As XmlNode = e.ParentNode
            If IsNothing(parent) Then Exit Sub
            ' Each pass moves the current first child in front of e, so the children keep their
            ' order: <span>a<b/></span> becomes a<b/>.
            Do While e.HasChildNodes
                parent.InsertBefore(e.FirstChild, e)
            Loop
            parent.RemoveChild(e)
        End Sub

        ''' <summary>
        ''' A node removed by an earlier step, or lying inside a removed subtree, never reaches Doc
        ''' through its parents, so this returns False for it.
        ''' </summary>
        Private Function Attached(ByVal n As XmlNode) As Boolean
            Do While Not IsNothing(n)
                If n Is Doc Then Return True
                n = n.ParentNode
            Loop
            Return False
        End Function

        Private Function Ext(ByVal name As String) As XmlElement
            Return Doc.CreateElement("ext", name, Namespaces.xmlns_ext)
        End Function

        ''' <summary>
        ''' The steps run in this order. Each one works on what the earlier ones left, while
        ''' anything taken in Survey is still available even after its source nodes are gone.
        ''' </summary>
        Public Sub Run(ByVal name As String)
            Dim d As WordXMLOptionsData = _Data
            If d.RemoveStyle Then
                Nodes("//h:style").ForEach(AddressOf Remove)
                Nodes("//@style").ForEach(AddressOf Remove)
            End If
            If d.RemoveScript Then
                Nodes("//h:script").ForEach(AddressOf Remove)
                ' Matching on local-name catches every event attribute, such as onclick, whatever
                ' its prefix.
                Nodes("//@*[starts-with(local-name(),'on')]").ForEach(AddressOf Remove)
            End If
            ' ancestor-or-self keeps DocumentProperties together with everything inside it.
            If d.RemoveOTags Then Nodes("//o:*[not(ancestor-or-self::o:DocumentProperties)]").ForEach(AddressOf Remove)
            If d.RemoveVTags Then Nodes("//v:*").ForEach(AddressOf Remove)
            If d.RemoveXML Then Nodes("//h:xml").ForEach(AddressOf Remove)
            ' Spans are unwrapped rather than removed, so their text stays in place.
            If d.RemoveSPAN Then Nodes("//h:span").ForEach(AddressOf Unwrap)
            If d.RemoveUselessAnchors Then Nodes("//h:a[not(@href)]").ForEach(AddressOf Unwrap)
            ' Only the marker comments go; whatever lay between a marker pair stays where it is.
            If d.ExpandShowHideTags Then Nodes("//comment()[starts-with(.,'[if') or starts-with(.,'[endif')]").ForEach(AddressOf Remove)
            ' The head keeps only its title and document properties; meta, link and any remaining
            ' style elements are removed.
            If d.CleanHeader Then Nodes("//h:head/node()[not(self::h:title or self::o:DocumentProperties)]").ForEach(AddressOf Remove)
            If d.ClassAttributeLowerCase Then Nodes("//@class").ForEach(Sub(a) a.Value = a.Value.ToLower())
            If d.ChangeNBSPToSpace Then TextNodes().ForEach(Sub(t) t.Value = t.Value.Replace(ChrW(160), " "c))
            ' This works inside one text node: "a , b" becomes "a, b", but a space at the end of
            ' one text node before punctuation in the next is kept.
            If d.RemoveSpaceBeforePunct Then TextNodes().ForEach(Sub(t) t.Value = Regex.Replace(t.Value, "\s+([.,;:!?])", "$1"))
            If d.AddHeaderDIV Then AddHeaderDivs()
            If d.AddFieldGroups Then AddFieldGroups()
            If d.AddPosibleListAttributes Then
                For Each p As KeyValuePair(Of XmlElement, String) In _Lists
                    ' "l0 level2 lfo1" gives ext:list="l0" and ext:level="2". A value with no
                    ' levelN part sets only ext:list.
                    Dim m As Match = Regex.Match(p.Value, "^(\S+)(?:\s+level(\d+))?")
                    p.Key.SetAttributeNode(Doc.CreateAttribute("ext", "list", Namespaces.xmlns_ext)).Value = m.Groups(1).Value
                    If m.Groups(2).Success Then p.Key.SetAttributeNode(Doc.CreateAttribute("ext", "level", Namespaces.xmlns_ext)).Value = m.Groups(2).Value
                Next
            End If
            If d.RemoveAutonumeration Then _Numbers.ForEach(AddressOf Remove)
            ' The CSS comes from the text collected in Survey, so it is written even when
            ' RemoveStyle has already removed the style elements.
            If d.SaveStyle Then File.WriteAllText(Path.Combine(d.OutputPath, name & ".css"), _StyleSheet)
            If d.MoveImages Then MoveImages()
            If d.InsertPageMarkers Then
                For Each br As XmlElement In _PageBreaks
                    ' A break removed by an earlier step has no parent to replace it in, so it is
                    ' skipped.
                    If Attached(br) Then br.ParentNode.ReplaceChild(Ext("page"), br)
                Next
            End If
            If d.AcceptRevisions Then
                Nodes("//h:del").ForEach(AddressOf Remove)
                Nodes("//h:ins").ForEach(AddressOf Unwrap)
            End If
            If d.RemoveSmartTags Then Nodes("//*[starts-with(namespace-uri(),'urn:schemas-microsoft-com:office:smarttags')]").ForEach(AddressOf Unwrap)
            If d.MathML Then ConvertEquations()
            ' Marks that AddFieldGroups did not pair up, or all marks when that option is off, are
            ' removed here whatever the settings.
            Nodes("//ext:field-begin | //ext:field-end").ForEach(AddressOf Remove)
            If d.ApplyXSL Then ApplyXsl()
            If d.CDATAAttrs Then XmlPostProcess.RemoveCDATAAttrs(Doc)
        End Sub

        ''' <summary>Each heading and what follows it up to the next heading go into one div.</summary>
        Private Sub AddHeaderDivs()
            ' h1, p, h2, p becomes div(h1, p), div(h2, p). Only siblings are moved, so a heading
            ' nested deeper than the one before it gets its own div inside the earlier div.
            For Each h As XmlElement In Nodes("//h:*[self::h:h1 or self::h:h2 or self::h:h3 or self::h:h4 or self::h:h5 or self::h:h6]")
                Dim div As XmlElement = Doc.CreateElement("div", Namespaces.xmlns)
                h.ParentNode.InsertBefore(div, h)
                Dim n As XmlNode = h
                ' The heading itself is moved first; the loop then stops before the next sibling
                ' h1 to h6, or at the end of the parent.
                Do
                    Dim nextNode As XmlNode = n.NextSibling
                    div.AppendChild(n)
                    n = nextNode
                Loop While Not IsNothing(n) AndAlso Not (n.NamespaceURI = Namespaces.xmlns AndAlso Regex.IsMatch(n.LocalName, "^h[1-6]$"))
            Next
        End Sub

        ''' <summary>What lies between a field's begin and end marks goes into one ext:field.</summary>
        Private Sub AddFieldGroups()
            ' Inner marks are counted so the outer field ends at its own end mark. The inner marks
            ' move into the outer ext:field and are grouped when the loop reaches them, since the
            ' list is taken before any move.
            For Each b As XmlElement In Nodes("//ext:field-begin")
                Dim field As XmlElement = Ext("field")
                b.ParentNode.InsertBefore(field, b)
                Dim depth As Integer = 0
                Dim n As XmlNode = b.NextSibling
                Do While Not IsNothing(n)
                    If n.LocalName = "field-begin" AndAlso n.NamespaceURI = Namespaces.xmlns_ext Then depth += 1
                    If n.LocalName = "field-end" AndAlso n.NamespaceURI = Namespaces.xmlns_ext Then
                        If depth = 0 Then Exit Do
                        depth -= 1
                    End If
                    Dim nextNode As XmlNode = n.NextSibling
                    field.AppendChild(n)
                    n = nextNode
                Loop
                Remove(b)
                ' If no end mark follows among the siblings, every later sibling goes into the
                ' field, and only the begin mark is removed.
                If Not IsNothing(n) Then Remove(n)
            Next
        End Sub

        ''' <summary>Pictures are copied into OutputPath\ImagesFolder and their references follow.</summary>
        Private Sub MoveImages()
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(_Page))
            Dim target As String = Path.Combine(_Data.OutputPath, _Data.ImagesFolder)
            ' Paths are read relative to the page's folder. A reference whose file is not found is
            ' left as it is.
            For Each a As XmlAttribute In Nodes("//h:img/@src | //v:imagedata/@src")
                Dim src As String = Path.Combine(folder, Uri.UnescapeDataString(a.Value))
                If Not File.Exists(src) Then Continue For
                Directory.CreateDirectory(target)
                File.Copy(src, Path.Combine(target, Path.GetFileName(src)), True)
                ' The reference becomes relative to OutputPath, for example "images/pic.png".
                a.Value = _Data.ImagesFolder & "/" & Path.GetFileName(src)
            Next
        End Sub

        ''' <summary>
        ''' Each Equation Editor 3 object is read from the page's oledata.mso: 4 bytes of length,
        ''' then the zlib data of a compound file with a storage per object, named by its ObjectID.
        ''' </summary>
        Private Sub ConvertEquations()
            If _Equations.Count = 0 OrElse Not File.Exists(_OleData) Then Exit Sub
            Dim raw As New MemoryStream
            Using fs As FileStream = File.OpenRead(_OleData)
                ' The first 4 bytes are the length, skipped so that the zlib stream starts where
                ' InflaterInputStream begins to read.
                fs.Seek(4, SeekOrigin.Begin)
                Using z As New InflaterInputStream(fs)
                    z.CopyTo(raw)
                End Using
            End Using
            ' Rewound so the compound file is read from its first byte.
            raw.Position = 0
            Using root As OpenMcdf.RootStorage = OpenMcdf.RootStorage.Open(raw)
                For Each eq As KeyValuePair(Of String, List(Of XmlElement)) In _Equations
                    Dim picture As XmlElement = eq.Value.FirstOrDefault(AddressOf Attached)
                    Dim storage As OpenMcdf.Storage = Nothing
                    ' Skipped when none of the object's pictures is still in the document, or when
                    ' the file has no storage named by the ObjectID.
                    If IsNothing(picture) OrElse Not root.TryOpenStorage(eq.Key, storage) Then Continue For
                    Dim native As New MemoryStream
                    Using s As OpenMcdf.CfbStream = storage.OpenStream("Equation Native")
                        s.CopyTo(native)
                    End Using
                    native.Position = 0
                    Dim math As XmlDocument = New MathMLRenderer().Render(New EquationReader().Parse(native))
                    ' ImportNode copies the MathML root into this document, and it takes the place
                    ' of the first picture still attached.
                    picture.ParentNode.ReplaceChild(Doc.ImportNode(math.DocumentElement, True), picture)
                    ' The replaced picture is already detached, so Remove passes over it and only
                    ' the remaining pictures are removed.
                    eq.Value.ForEach(AddressOf Remove)
                Next
            End Using
        End Sub

        ''' <summary>ArgsInitializer gives "name=value" parameters separated by ";".</summary>
        Private Sub ApplyXsl()
            Dim xsl As New XslCompiledTransform
            xsl.Load(_Data.XSLFileName)
            Dim args As New XsltArgumentList
            If Not String.IsNullOrEmpty(_Data.ArgsInitializer) Then
                For Each pair As String In _Data.ArgsInitializer.Split(";"c)
                    Dim eq As Integer = pair.IndexOf("="c)
                    ' "a=1; b = x" gives a="1" and b=" x": the name is trimmed but the value is
                    ' not. Parts with no "=" or an empty name are skipped.
                    If eq > 0 Then args.AddParam(pair.Substring(0, eq).Trim(), "", pair.Substring(eq + 1))
                Next
            End If
            Dim result As New MemoryStream
            ' The output is written to a stream and loaded again as a new Doc, so the stylesheet's
            ' output has to be well-formed XML.
            xsl.Transform(Doc, args, result)
            result.Position = 0
            Doc = New XmlDocument
            Doc.Load(result)
        End Sub
    End Class
End Class
