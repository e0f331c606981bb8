' Holds the converter's option flags and a ListMode preset that summarizes them, and keeps the two
' in step in both directions. Boolean fields tagged with IncludeInListAttribute carry a
' description and the preset flags they belong to. Both methods find these fields through
' reflection, so adding a tagged public field is enough to make it take part. SetMode pushes a
' preset down into the tagged fields, and RecalculateMode derives the preset back from the values
' the fields currently hold.
Option Strict On
Option Explicit On 

Imports System
Imports System.Drawing.Design

Public Class WordXMLOptionsData
    Public Sub New()
        ' Field initializers have already run at this point, so Mode reflects the default flag
        ' values. Fields assigned later, for example by XmlSerializer, leave Mode stale until
        ' RecalculateMode runs again.
        Me.RecalculateMode()
    End Sub

    Public Sub RecalculateMode()
        Dim t As Type = Me.GetType()
        Dim fields As System.Collections.IEnumerator = t.GetFields().GetEnumerator()
        ' Starts with every preset flag and strips the ones that any tagged field contradicts.
        ' Because only And is used, the order in which GetFields returns the fields doesn't change
        ' the result.
        Dim newMode As ListMode = ListMode.AllInfo Or ListMode.AllInfoButStyles or ListMode.MinInfoAddProp or ListMode.MinInfo
        While fields.MoveNext()
            Dim fi As System.Reflection.FieldInfo = DirectCast(fields.Current, System.Reflection.FieldInfo)
            Dim attrs As Object() = fi.GetCustomAttributes(GetType(IncludeInListAttribute), False)
            If attrs.Length > 0
                Dim i As IncludeInListAttribute = DirectCast(attrs(0),IncludeInListAttribute)
                Dim bvalue As Boolean = CBool(fi.GetValue(Me))
                ' A True field keeps only the presets that enable it, and a False field removes
                ' those presets. Example: RemoveStyle True leaves AllInfoButStyles, MinInfoAddProp
                ' and MinInfo. RemoveXML True then narrows that to MinInfo alone, and SaveRawXML
                ' False drops AllInfo, which was already gone.
                If bvalue Then
                    newMode = newMode And i.Mode
                Else
                    newMode = newMode And Not i.Mode
                End If
            End If

        End While

        Me.Mode = newMode
    End Sub

    Public Sub SetMode(m as ListMode)
        ' Custom leaves every field as it is and only records the mode, so the user's individual
        ' choices survive.
        If m <> ListMode.Custom Then
            Dim t As Type = Me.GetType()
            Dim fields As System.Collections.IEnumerator = t.GetFields().GetEnumerator()
            While fields.MoveNext()
                Dim fi As System.Reflection.FieldInfo = DirectCast(fields.Current, System.Reflection.FieldInfo)
                Dim attrs As Object() = fi.GetCustomAttributes(GetType(IncludeInListAttribute), False)
                If attrs.Length > 0
                    Dim i As IncludeInListAttribute = DirectCast(attrs(0),IncludeInListAttribute)
                    ' A field is turned on when the requested mode shares any flag with its
                    ' attribute. For example, SetMode(MinInfo) sets RemoveXML to True and
                    ' SaveRawXML to False.
                    fi.SetValue(Me, (m And i.Mode) <> 0)
                End If

            End While
        End If

        Me.Mode = m
    End Sub

    ''' <summary>
    ''' Not written to XML; it can be rebuilt from the tagged fields with RecalculateMode.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Mode As ListMode

    ''' <summary>
    ''' The default output folder is a subfolder of the user's Documents folder, joined with a
    ''' hard-coded backslash.
    ''' </summary>
    Public OutputPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\My XML files"
    <IncludeInList("Remove styles elements and attributes", ListMode.AllInfoButStyles Or ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveStyle As Boolean = True
    <IncludeInList("Remove script elements and attributes", ListMode.AllInfoButStyles Or ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveScript As Boolean = True
    <IncludeInList("Remove Office tags (o:*) except document properties", ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveOTags As Boolean = True
    <IncludeInList("Remove VML tags (v:*)", ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveVTags As Boolean = True
    <IncludeInList("Remove XML data islands", ListMode.MinInfo)> _
    Public RemoveXML As Boolean = True
    <IncludeInList("Remove SPAN tags", ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveSPAN As Boolean = True
    <IncludeInList("Remove extraneous anchor and bookmark tags", ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveUselessAnchors As Boolean = False
    <IncludeInList("Remove IE hide/show tags", ListMode.MinInfo)> _
    Public ExpandShowHideTags As Boolean = True
    <IncludeInList("Clean HTML header", ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public CleanHeader As Boolean = True
    <IncludeInList("Make CLASS attribute values in lower case", ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public ClassAttributeLowerCase As Boolean = True
    <IncludeInList("Replace NBSP to regular space")> _
    Public ChangeNBSPToSpace As Boolean = False
    <IncludeInList("Remove space before punctuation")> _
    Public RemoveSpaceBeforePunct As Boolean = False
    <IncludeInList("Separate header tags and content by DIV", ListMode.AllInfo Or ListMode.AllInfoButStyles Or ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public AddHeaderDIV As Boolean = True
    <IncludeInList("Group field content")> _
    Public AddFieldGroups As Boolean = False
    <IncludeInList("Add possible list attributes", ListMode.AllInfo Or ListMode.AllInfoButStyles Or ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public AddPosibleListAttributes As Boolean = True
    <IncludeInList("Remove Auto-Numeration", ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveAutonumeration As Boolean = False
    <IncludeInList("Save raw XML file", ListMode.AllInfo)> _
    Public SaveRawXML As Boolean = False
    <IncludeInList("Save CSS file", ListMode.AllInfo)> _
    Public SaveStyle As Boolean = False
    <IncludeInList("Place Word images into single subfolder")> _
    Public MoveImages As Boolean = False
    <IncludeInList("Remove generated HTM file", ListMode.AllInfo Or ListMode.AllInfoButStyles Or ListMode.MinInfoAddProp Or ListMode.MinInfo)> _
    Public RemoveGeneratedHTMLFile As Boolean = True
    <IncludeInList("Post publishing")> _
    Public PostPublishing As Boolean = False
    <IncludeInList("Use EXSLT library for transformation")> _
    Public UseEXSLT As Boolean = False
    <IncludeInList("Use multiple output transformation")> _
    Public UseMulti As Boolean = False
    <IncludeInList("Insert page markers")> _
    Public InsertPageMarkers As Boolean = False
    <IncludeInList("Post process of 'cdata' attributes")> _
    Public CDATAAttrs As Boolean = False
    <IncludeInList("Convert Equation objects to MathML")> _
    Public MathML As Boolean = False
    <IncludeInList("Remove revision information")> _
    Public AcceptRevisions As Boolean = False
    <IncludeInList("Remove SmartTags")> _
    Public RemoveSmartTags As Boolean = False
    ''' <summary>
    ''' The fields from here down have no IncludeInList attribute, so SetMode and RecalculateMode
    ''' neither read nor change them.
    ''' </summary>
    Public ApplyXSL As Boolean = False
    Public XSLFileName As String = ""
    Public ImagesFolder As String = "images"
    Public UserMode As Boolean = False
    Public OutputExtension As String = Nothing
    Public ArgsInitializer As String = Nothing
    ''' <summary>
    ''' During XML deserialization, elements named CustomOptions that match no other member are kept
    ''' here as raw nodes and are written back on serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyElement("CustomOptions")> _
    Public CustomOptions() As System.Xml.XmlNode = Nothing
   
End Class
