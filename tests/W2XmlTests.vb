Imports System.IO
Imports System.Xml
Imports Telvetia.UAC.Plugin
Imports TelveTia.Word2XML
Imports Xunit

Public Class W2XmlTests
    ''' <summary>
    ''' Extra option elements are appended after OutputPath exactly as given. Options that are not
    ''' named keep their defaults.
    ''' </summary>
    Private Shared Function Options(folder As String, ParamArray settings As String()) As String
        Return "<WordXMLOptionsData><OutputPath>" & folder & "</OutputPath>" & String.Concat(settings) & "</WordXMLOptionsData>"
    End Function

    Private Shared Function Convert(optionsXml As String, ParamArray files As String()) As PluginRun
        Return New PluginRun(New WordXMLPluginManager(), optionsXml).Run(files)
    End Function

    Private Shared Function Load(file As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.Load(file)
        Return doc
    End Function

    ''' <summary>
    ''' The prefixes h, ext and m let XPath reach the output's XHTML, extension and MathML
    ''' namespaces.
    ''' </summary>
    Private Shared Function Ns(doc As XmlDocument) As XmlNamespaceManager
        Dim m As New XmlNamespaceManager(doc.NameTable)
        m.AddNamespace("h", Namespaces.xmlns)
        m.AddNamespace("ext", Namespaces.xmlns_ext)
        m.AddNamespace("m", Namespaces.xmlns_mml)
        Return m
    End Function

    ''' <summary>An oledata.mso holding one equation object, "_1", with the fraction of EquationTests.</summary>
    Private Shared Sub WriteOleData(file As String)
        ' The equation bytes come from EquationTests. They are stored in stream Equation Native
        ' inside storage _1 of a compound file built in memory.
        Dim eqn As MemoryStream = EquationTests.Stream(3, EquationTests.Fraction)
        Dim cf As New MemoryStream()
        ' LeaveOpen keeps the memory stream open after the root storage is disposed, so ToArray
        ' can read the finished compound file.
        Using root As OpenMcdf.RootStorage = OpenMcdf.RootStorage.Create(cf, OpenMcdf.Version.V3, OpenMcdf.StorageModeFlags.LeaveOpen)
            Using s As OpenMcdf.CfbStream = root.CreateStorage("_1").CreateStream("Equation Native")
                eqn.CopyTo(s)
            End Using
        End Using
        Dim data As Byte() = cf.ToArray()
        Using o As FileStream = IO.File.Create(file)
            ' The file layout is a 4-byte length of the uncompressed data in the machine's byte
            ' order, followed by the deflate-compressed data.
            o.Write(BitConverter.GetBytes(data.Length), 0, 4)
            Using z As New ICSharpCode.SharpZipLib.Zip.Compression.Streams.DeflaterOutputStream(o)
                z.Write(data, 0, data.Length)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The page mixes parts the converter must drop with parts it must keep. The parts to drop are
    ''' conditional comments, document properties, a style block and list markers. The parts to keep
    ''' are headings, a list paragraph at level 2 of list l0, revision marks, and an image whose
    ''' v:shapes value equals the OLE object's ShapeID. That object's ObjectID _1 names the storage
    ''' WriteOleData writes.
    ''' </summary>
    Private Const WordPage As String = "<html xmlns:o=""urn:schemas-microsoft-com:office:office"" xmlns=""http://www.w3.org/TR/REC-html40""><head><title>T</title>" &
        "<!--[if gte mso 9]><xml><o:DocumentProperties><o:Author>Ann</o:Author></o:DocumentProperties></xml><![endif]-->" &
        "<style><!-- p.MsoNormal {margin:0cm} --></style></head><body>" &
        "<h1>One <span style='color:red'>Head</span></h1><p class=MsoNormal>Text&nbsp;<ins>new</ins><del>old</del><o:p></o:p></p>" &
        "<p class=MsoListParagraph style='mso-list:l0 level2 lfo1'><![if !supportLists]><span>1.</span><![endif]>Item</p>" &
        "<h2>Two</h2><p>Eq <span><![if !vml]><img src=""p_files/image002.gif"" v:shapes=""_x0000_i1025""><![endif]></span>" &
        "<!--[if gte mso 9]><xml><o:OLEObject Type=""Embed"" ProgID=""Equation.3"" ShapeID=""_x0000_i1025"" ObjectID=""_1""></o:OLEObject></xml><![endif]--></p>" &
        "</body></html>"

    <Fact>
    Public Sub ConvertsAWordPageWithTheDefaultOptions()
        Dim d As String = NewFolder()
        Dim page As String = WriteFile(d, "p.htm", WordPage)
        Directory.CreateDirectory(Path.Combine(d, "p_files"))
        WriteOleData(Path.Combine(d, "p_files", "oledata.mso"))
        Dim out As String = Path.Combine(d, "out")
        ' MathML is switched on so the equation object replaces its image.
        Dim run As PluginRun = Convert(Options(out, "<MathML>true</MathML>"), page)
        Dim xml As String = Path.Combine(out, "p.xml")
        ' The run must log one file entry and one link entry, and the link entry's message is the
        ' output path.
        Assert.Equal("file,link", run.Categories())
        Assert.Equal(xml, run.Entries(1)(1))

        Dim doc As XmlDocument = Load(xml)
        Dim m As XmlNamespaceManager = Ns(doc)
        Assert.Equal(Namespaces.xmlns, doc.DocumentElement.NamespaceURI)
        ' None of these may survive: style elements, spans, XML islands, style attributes,
        ' office-namespace elements or comments.
        Assert.Empty(doc.SelectNodes("//h:style | //h:span | //h:xml | //@style | //*[namespace-uri()='" & Namespaces.xmlns_o & "'] | //comment()", m).Cast(Of XmlNode))
        Assert.Equal("T", doc.SelectSingleNode("/h:html/h:head", m).InnerText)
        ' Each heading starts its own div in the body, so two headings give two divs.
        Assert.Equal(2, doc.SelectNodes("//h:body/h:div[h:h1 or h:h2]", m).Count)
        Assert.Equal("One Head", doc.SelectSingleNode("//h:div/h:h1", m).InnerText)
        ' Class names are lowercased, so MsoNormal becomes msonormal.
        Assert.Equal("msonormal", doc.SelectSingleNode("//h:h1/../h:p/@class", m).Value)
        ' By default the non-breaking space stays as character 160, and both inserted and deleted
        ' text remain.
        Assert.Equal("Text" & ChrW(160) & "newold", doc.SelectSingleNode("//h:h1/../h:p", m).InnerText)
        ' The mso-list style becomes ext:list and ext:level attributes, while the number text 1.
        ' is kept.
        Dim item As XmlElement = CType(doc.SelectSingleNode("//h:p[@ext:list]", m), XmlElement)
        Assert.Equal("l0", item.GetAttribute("list", Namespaces.xmlns_ext))
        Assert.Equal("2", item.GetAttribute("level", Namespaces.xmlns_ext))
        Assert.Equal("1.Item", item.InnerText)
        ' The equation's fraction appears as MathML inside the paragraph, and no img element is
        ' left.
        Assert.Equal("α", doc.SelectSingleNode("//h:p/m:math/m:mrow/m:mfrac/m:mrow/m:msup/m:mi", m).InnerText)
        Assert.Empty(doc.SelectNodes("//h:img", m).Cast(Of XmlNode))
    End Sub

    <Fact>
    Public Sub OptionalStepsChangeThePage()
        Dim d As String = NewFolder()
        ' Each part of this page triggers one of the options set below.
        Dim page As String = WriteFile(d, "p.htm", "<html><head><style>b {x:y}</style></head><body>" &
            "<p style='mso-list:l3 level1'><![if !supportLists]><span>a)</span><![endif]>Item , here</p><p><a name=x>A</a> " &
            "<span style='mso-element:field-begin'></span>PAGE<span style='mso-element:field-end'></span></p>" &
            "<br style='page-break-before:always'><p><img src='i.gif'><del>old</del><ins>new</ins></p></body></html>")
        IO.File.WriteAllText(Path.Combine(d, "i.gif"), "GIF")
        Dim out As String = Path.Combine(d, "out")
        Convert(Options(out, "<RemoveUselessAnchors>true</RemoveUselessAnchors><ChangeNBSPToSpace>true</ChangeNBSPToSpace><RemoveSpaceBeforePunct>true</RemoveSpaceBeforePunct>",
                        "<AddFieldGroups>true</AddFieldGroups><RemoveAutonumeration>true</RemoveAutonumeration><SaveRawXML>true</SaveRawXML><SaveStyle>true</SaveStyle>",
                        "<MoveImages>true</MoveImages><InsertPageMarkers>true</InsertPageMarkers><AcceptRevisions>true</AcceptRevisions>"), page)
        Dim doc As XmlDocument = Load(Path.Combine(out, "p.xml"))
        Dim m As XmlNamespaceManager = Ns(doc)
        ' RemoveSpaceBeforePunct turns Item , here into Item, here, and RemoveAutonumeration drops
        ' the a) marker.
        Assert.Equal("Item, here", doc.SelectSingleNode("//h:p[@ext:list='l3']", m).InnerText)
        ' AddFieldGroups wraps the text between the field-begin and field-end spans in ext:field.
        ' RemoveUselessAnchors keeps only the anchor's text, A.
        Assert.Equal("A PAGE", doc.SelectSingleNode("//h:p[ext:field]", m).InnerText)
        Assert.Equal("PAGE", doc.SelectSingleNode("//ext:field", m).InnerText)
        ' The page-break br becomes an ext:page marker. Accepting revisions drops del and unwraps
        ' ins, leaving new.
        Assert.Empty(doc.SelectNodes("//h:a | //h:br | //h:del | //h:ins", m).Cast(Of XmlNode))
        Assert.NotNull(doc.SelectSingleNode("//h:body/ext:page", m))
        Assert.Equal("new", doc.SelectSingleNode("//h:p[h:img]", m).InnerText)
        ' MoveImages copies the image into an images folder under the output folder and rewrites
        ' src to match.
        Assert.Equal("images/i.gif", doc.SelectSingleNode("//h:img/@src", m).Value)
        Assert.True(IO.File.Exists(Path.Combine(out, "images", "i.gif")))
        ' SaveStyle writes the style block's text to a .css named after the page. SaveRawXML keeps
        ' a .raw.xml from before cleanup, in which the field spans still exist.
        Assert.Equal("b {x:y}", IO.File.ReadAllText(Path.Combine(out, "p.css")))
        Assert.NotNull(Load(Path.Combine(out, "p.raw.xml")).SelectSingleNode("//h:span[@style='mso-element:field-begin']", m))
    End Sub

    <Fact>
    Public Sub RtfGoesThroughWord()
        Dim d As String = NewFolder()
        ' The .rtf holds HTML text. It is first turned into an .htm beside the output, and by
        ' default that .htm is then deleted.
        Dim rtf As String = WriteFile(d, "letter.rtf", "<p>From <b>Word</b></p>")
        Dim out As String = Path.Combine(d, "out")
        Assert.Equal("file,link", Convert(Options(out), rtf).Categories())
        Assert.Equal("From Word", Load(Path.Combine(out, "letter.xml")).DocumentElement.InnerText)
        Assert.False(IO.File.Exists(Path.Combine(out, "letter.htm")))

        ' Keeping the generated .htm and setting OutputExtension makes letter.xhtml appear beside
        ' letter.htm.
        Convert(Options(out, "<RemoveGeneratedHTMLFile>false</RemoveGeneratedHTMLFile><OutputExtension>xhtml</OutputExtension>"), rtf)
        Assert.True(IO.File.Exists(Path.Combine(out, "letter.htm")))
        Assert.True(IO.File.Exists(Path.Combine(out, "letter.xhtml")))
    End Sub

    <Fact>
    Public Sub RawXmlGoesThroughXslAndCdataAttributes()
        Dim d As String = NewFolder()
        ' A .raw.xml input is loaded as XML as it stands, and the output takes its name without
        ' .raw.
        Dim raw As String = WriteFile(d, "doc.raw.xml", "<html xmlns=""http://www.w3.org/1999/xhtml""><body><p>Hi</p></body></html>")
        ' The stylesheet wraps its result in an element marked w2x:cdata=xml, so the CDATA step
        ' has something to convert.
        Dim xsl As String = WriteFile(d, "t.xsl", "<xsl:stylesheet version=""1.0"" exclude-result-prefixes=""h"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"" xmlns:h=""http://www.w3.org/1999/xhtml"" xmlns:w2x=""" & Namespaces.xmlns_ext & """>" &
            "<xsl:param name=""who""/><xsl:template match=""/""><out w2x:cdata=""xml""><xsl:value-of select=""$who""/><b><xsl:value-of select=""//h:p""/></b></out></xsl:template></xsl:stylesheet>")
        Dim out As String = Path.Combine(d, "out")
        ' ArgsInitializer gives semicolon-separated name=value pairs as XSL parameters. x has no
        ' matching param in the stylesheet.
        Convert(Options(out, "<CDATAAttrs>true</CDATAAttrs><ApplyXSL>true</ApplyXSL><XSLFileName>" & xsl & "</XSLFileName><ArgsInitializer>who=Ann;x=1</ArgsInitializer>"), raw)
        Dim doc As XmlDocument = Load(Path.Combine(out, "doc.xml"))
        Assert.Equal("out", doc.DocumentElement.Name)
        ' After CDATAAttrs, the marked element holds one CDATA section with its children
        ' serialized, and the marker attribute is gone.
        Assert.Equal(XmlNodeType.CDATA, doc.DocumentElement.FirstChild.NodeType)
        Assert.Equal("Ann<b>Hi</b>", doc.DocumentElement.FirstChild.Value)
        Assert.Equal(0, doc.DocumentElement.Attributes.Count)
    End Sub

    <Fact>
    Public Sub OptionsRoundTripAndLinks()
        Dim o As Options = New WordXMLPluginManager().CreateOptionsInstance()
        ' AllInfo is a preset, and the round trip must keep it.
        CType(o, WordXMLOptions).Data.SetMode(ListMode.AllInfo)
        CType(o, WordXMLOptions).Data.OutputPath = "/x/a|b}"
        Dim back As Options = New WordXMLPluginManager().CreateOptionsInstance()
        back.FromXmlString(o.ToXmlString())
        Assert.Equal(o.ToXmlString(), back.ToXmlString())
        Dim x As New XmlDocument()
        x.LoadXml(back.ToXmlString())
        Assert.Equal("/x/a|b}", x.SelectSingleNode("/*/OutputPath").InnerText)
        Assert.Equal(ListMode.AllInfo, CType(back, WordXMLOptions).Data.Mode)
        ' The bar and brace in OutputPath are escaped in the link text the same way as other
        ' links.
        Assert.Contains("{/x/a||b|}|outputpath}", back.GetDescription())
        Assert.Contains("{all options|options}", back.GetDescription())
        Assert.False(back.DoChangeAction("unknown"))
    End Sub

    <Theory>
    <InlineData(ListMode.AllInfo)>
    <InlineData(ListMode.AllInfoButStyles)>
    <InlineData(ListMode.MinInfoAddProp)>
    <InlineData(ListMode.MinInfo)>
    Public Sub PresetsAreRecognisedAgain(mode As ListMode)
        Dim data As New WordXMLOptionsData()
        ' New data starts in Custom mode.
        Assert.Equal(ListMode.Custom, data.Mode)
        data.SetMode(mode)
        ' Of these presets, only AllInfo saves raw XML and keeps styles. None of them turns
        ' non-breaking spaces into spaces.
        Assert.Equal(mode = ListMode.AllInfo, data.SaveRawXML)
        Assert.Equal(mode <> ListMode.AllInfo, data.RemoveStyle)
        Assert.False(data.ChangeNBSPToSpace)
        ' RecalculateMode works out the preset from the current flags.
        data.RecalculateMode()
        Assert.Equal(mode, data.Mode)
        ' Setting Custom changes no flags. After one flag is moved away from the preset,
        ' RecalculateMode gives Custom.
        data.SetMode(ListMode.Custom)
        Assert.Equal(mode <> ListMode.AllInfo, data.RemoveStyle)
        data.ChangeNBSPToSpace = True
        data.RecalculateMode()
        Assert.Equal(ListMode.Custom, data.Mode)
    End Sub

    <Fact>
    Public Sub CdataAttributesBecomeCdataSections()
        Dim doc As New XmlDocument()
        doc.LoadXml("<r xmlns:w2x=""" & Namespaces.xmlns_ext & """><a w2x:cdata=""xml"">1<b>2</b></a>" &
                    "<h w2x:cdata=""html""><p class=""c"" xmlns=""http://www.w3.org/1999/xhtml"">x<br/></p></h>" &
                    "<t w2x:cdata=""text"">a<i>b<n w2x:cdata=""text"">c</n></i></t></r>")
        ' Returns True when any marker was converted. The second call finds none and returns
        ' False.
        Assert.True(XmlPostProcess.RemoveCDATAAttrs(doc))
        ' xml mode serializes the element's children into a single CDATA section.
        Assert.Equal("<a><![CDATA[1<b>2</b>]]></a>", doc.SelectSingleNode("/r/a").OuterXml)
        ' html mode writes HTML syntax: the xmlns is dropped and br has no closing slash.
        Assert.Equal("<p class=""c"">x<br></p>", doc.SelectSingleNode("/r/h").FirstChild.Value.Trim())
        ' text mode wraps each text node in its own CDATA section in place, keeps the child
        ' elements, and also converts nested markers.
        Assert.Equal("<t><![CDATA[a]]><i><![CDATA[b]]><n><![CDATA[c]]></n></i></t>", doc.SelectSingleNode("/r/t").OuterXml)
        Assert.False(XmlPostProcess.RemoveCDATAAttrs(doc))
    End Sub
End Class
