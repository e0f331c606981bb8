''' <summary>
''' Base class of Equation Item
''' </summary>
Public MustInherit Class EquationObject
    Implements ICloneable

    ''' <summary>
    ''' Back reference to the enclosing container, set by ReadRow as each item is added. XmlIgnore
    ''' keeps this child-to-parent link out of the XML, so no cycle forms. Items built by ReadFrom
    ''' keep Parent as Nothing.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Parent As EquationObject

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The clone shares the same Parent and, for a container,
    ''' the same SubItems collection object, so adding a child through one shows up in the other.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function

End Class

Public MustInherit Class EquationContainer
    Inherits EquationObject

    ''' <summary>
    ''' Holds the child items in reading order. ReadRow appends each child here and sets that
    ''' child's Parent to this container.
    ''' </summary>
    <Xml.Serialization.XmlArrayItem("eo")> _
    Public ReadOnly SubItems As New EquationObjectCollection()

End Class


''' <summary>
''' Typed wrapper over CollectionBase's ArrayList, with every member going straight to InnerList.
''' Remove of an absent item does nothing, and IndexOf returns -1 for one.
''' </summary>
Public Class EquationObjectCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As EquationObject
        Get
            ' The cast fails only if something other than an EquationObject reached InnerList
            ' through CollectionBase's untyped IList members. A stored Nothing comes back as
            ' Nothing.
            Return CType(Me.InnerList(index), EquationObject)
        End Get

        Set(ByVal Value As EquationObject)
            InnerList(index) = Value
        End Set

    End Property

    ''' <summary>
    ''' There is no null or duplicate check, so the same item or Nothing can be stored more than
    ''' once.
    ''' </summary>
    Public Sub Add(ByVal e As EquationObject)
        Me.InnerList.Add(e)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal e As EquationObject)
        Me.InnerList.Insert(index, e)
    End Sub

    Public Sub Remove(ByVal e As EquationObject)
        Me.InnerList.Remove(e)
    End Sub

    Public Function IndexOf(ByVal e As EquationObject) As Integer
        Return Me.InnerList.IndexOf(e)
    End Function

End Class

Public Class Equation
    Inherits EquationContainer

    ''' <summary>
    ''' Serializes the whole tree under an Equation root. SubItems declares its items only as
    ''' EquationObject, so XmlSerializer can write a concrete item only if its type is in this extra
    ''' list. An item of any unlisted type makes Serialize throw.
    ''' </summary>
    Public Sub WriteTo(ByVal xw As Xml.XmlWriter)

        Dim Ser As New Xml.Serialization.XmlSerializer(GetType(Equation), _
                            New System.Type() {GetType(EquationAppend), _
                                                GetType(EquationChar), _
                                                GetType(EquationContainer), _
                                                GetType(EquationMatrix), _
                                                GetType(EquationRow), _
                                                GetType(EquationRows), _
                                                GetType(EquationTemplate), _
                                                GetType(EquationSize), _
                                                GetType(EquationMissingParam), _
                                                GetType(EquationFontSize), _
                                                GetType(EquationFontDef)})
        Ser.Serialize(xw, Me)

    End Sub

    ''' <summary>
    ''' Must list the same extra types as WriteTo; otherwise elements written for a derived item
    ''' cannot be read back as that type.
    ''' </summary>
    Public Shared Function ReadFrom(ByVal xr As Xml.XmlReader) As Equation

        Dim Ser As New Xml.Serialization.XmlSerializer(GetType(Equation), _
                            New System.Type() {GetType(EquationAppend), _
                                                GetType(EquationChar), _
                                                GetType(EquationContainer), _
                                                GetType(EquationMatrix), _
                                                GetType(EquationRow), _
                                                GetType(EquationRows), _
                                                GetType(EquationTemplate), _
                                                GetType(EquationSize), _
                                                GetType(EquationMissingParam), _
                                                GetType(EquationFontSize), _
                                                GetType(EquationFontDef)})

        Return CType(Ser.Deserialize(xr), Equation)

    End Function
End Class


#Region " Equation Elements "

Public Class EquationTemplate
    Inherits EquationContainer

    ''' <summary>
    ''' Filled in this order from the three bytes after a &amp;H3 record. The template's children
    ''' follow it in the stream as a nested level ended by a zero byte.
    ''' </summary>
    Public TemplateCode As Byte
    Public Param1 As Byte
    Public Param2 As Byte

End Class


Public Class EquationSize
    Inherits EquationObject

    ''' <summary>
    ''' ReadStream turns start bytes 10 to 14 directly into size items, with Code holding that byte.
    ''' </summary>
    Public Const FULLSIZE As Integer = 10
    Public Const SUBSIZE As Integer = 11
    Public Const SUBSUBSIZE As Integer = 12
    Public Const SYMBOLSIZE As Integer = 13
    Public Const SUBSYMBSIZE As Integer = 14

    Public Code As Byte

End Class

Public Class EquationRows
    Inherits EquationContainer

    ''' <summary>
    ''' Read from the first byte after a &amp;H4 record; Param1 comes from the second.
    ''' </summary>
    Public Align As AlignType
    Public Param1 As Byte

    Public Sub New()
        MyBase.New()
    End Sub

End Class


Public Class EquationRow
    Inherits EquationContainer
End Class


Public Class EquationReader

    ''' <summary>
    ''' The version byte sits at offset 28 and the records begin at offset 33, so the stream must be
    ''' seekable. Only versions 2 and 3 are accepted. A stream too short to reach offset 28 yields
    ''' -1 from ReadByte and is rejected as an unsupported version.
    ''' </summary>
    Public Function Parse(ByVal s As System.IO.Stream) As Equation

        Dim ctx As New ReaderContext()

        s.Position = 28
        ctx.Version = s.ReadByte()

        If ctx.Version < 2 OrElse ctx.Version > 3 Then
            Throw New Exception("This version of Math Editor is not suppurted")
        End If
        s.Position = 33

        Dim res As New Equation

        Dim t As String = System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile.ToLower
        If (t.IndexOf("/web.") < 0) Then
            ReadRow(s, res, ctx)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Opens the file read-only and closes it in the Finally block, so the handle is released even
    ''' when parsing throws.
    ''' </summary>
    Public Function Parse(ByVal path As String) As Equation

        Dim fs As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
        Try
            Return Parse(fs)
        Finally
            fs.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads one record. Its first byte selects the item kind and fixes how many bytes follow,
    ''' leaving the stream at the next record's first byte. A zero byte returns Nothing, which
    ''' ReadRow treats as the end of the current nesting level.
    ''' </summary>
    Private Function ReadStream(ByVal s As System.IO.Stream, _
                    ByVal ctx As ReaderContext) As EquationObject

        Dim startByte As Byte = CByte(s.ReadByte)
        Select Case startByte
            Case &H0
                Return Nothing
            Case &H1
                Dim res As New EquationRow
                Return res
            Case &H2, &H12, &H22, &H32
                Dim res As New EquationChar
                ' The high nibble of the start byte becomes the context: &H2 gives 0, &H12 gives 1
                ' and &H32 gives 3.
                res.Context = startByte >> 4
                res.Type = CByte(s.ReadByte)
                Dim c As Integer = s.ReadByte
                ' In version 3 the character code takes two bytes, low byte first, so &H41 then
                ' &H03 gives &H0341. Version 2 reads only one byte.
                If (ctx.IsUnicode) Then c = c Or (s.ReadByte << 8)
                res.Symbol = Convert.ToChar(c)
                Return res
            Case &H3
                Dim res As New EquationTemplate
                res.TemplateCode = CByte(s.ReadByte)
                res.Param1 = CByte(s.ReadByte)
                res.Param2 = CByte(s.ReadByte)
                Return res
            Case &H4
                Dim res As New EquationRows
                res.Align = CType(s.ReadByte, AlignType)
                res.Param1 = CByte(s.ReadByte)
                Return res
            Case &H5
                Dim res As New EquationMatrix
                res.Param1 = CByte(s.ReadByte)
                Dim ab As Byte = CByte(s.ReadByte)
                res.Align = CType(ab And &H7F, AlignType)
                ' Only the low seven bits hold the alignment; the high bit is the flag.
                res.EqualRows = (ab And &H80) <> 0
                ab = CByte(s.ReadByte)
                res.VAlign = CType(ab And &H7F, VAlignType)
                res.EqualCols = (ab And &H80) <> 0
                res.Rows = s.ReadByte()
                res.Cols = s.ReadByte()

                ' VB array sizes are upper bounds, so there are Rows + 1 row borders and Cols + 1
                ' column borders.
                res.RowBorders = New BorderType(res.Rows) {}
                res.ColBorders = New BorderType(res.Cols) {}

                ' Each border takes two bits, rounded up to whole bytes. The ci bytes hold the
                ' Rows + 1 row borders and come first, then the ri bytes hold the Cols + 1 column
                ' borders. For Rows = 2 and Cols = 3, ci = (6 + 7) \ 8 = 1 and ri = (8 + 7) \ 8 =
                ' 1, so two bytes are read.
                Dim ri As Integer = ((res.Cols + 1) * 2 + 7) \ 8
                Dim ci As Integer = ((res.Rows + 1) * 2 + 7) \ 8
                Dim cnt As Integer = ri + ci
                Dim borders As Byte() = New Byte(cnt - 1) {}
                s.Read(borders, 0, cnt)
                Dim bits As New BitArray(borders)
                For r As Integer = 0 To res.Rows
                    ' True converts to -1 in VB, so a set first bit adds 1 and a set second bit
                    ' adds 2, giving a value from 0 to 3. BitArray numbers bits from the low bit
                    ' of the first byte.
                    res.RowBorders(r) = CType(-CShort((bits.Item(r * 2))) - 2 * CInt((bits.Item(r * 2 + 1))), BorderType)
                Next
                For c As Integer = 0 To res.Cols
                    ' Column borders start at bit ci * 8, just past the row border bytes. With one
                    ' row byte, column 0 uses bits 8 and 9.
                    res.ColBorders(c) = CType(-CShort((bits.Item(c * 2 + ci * 8))) - 2 * CInt((bits.Item(c * 2 + ci * 8 + 1))), BorderType)
                Next
                Return res

            Case &H6
                Dim res As New EquationAppend
                res.Code = CByte(s.ReadByte)
                res.Param1 = CByte(s.ReadByte)
                ' Version 2 records carry two parameter bytes; version 3 records carry three.
                If ctx.Version > 2 Then
                    res.Param2 = CByte(s.ReadByte)
                End If
                Return res

            Case &H8
                Dim res As New EquationFontDef
                res.id = s.ReadByte
                ' The typeface is a signed byte, so &HFF is -1, which BuildTokens keys as 129.
                If res.id > 127 Then res.id -= 256
                res.attrs = s.ReadByte

                Dim sb As New Text.StringBuilder
                Dim b As Byte
                b = CByte(s.ReadByte)
                ' Name bytes are read up to a zero terminator, and each byte becomes one
                ' character.
                While (b <> 0)
                    sb.Append(ChrW(b))
                    b = CByte(s.ReadByte)
                End While
                res.Name = sb.ToString
                Return res

            Case &H9
                Dim res As New EquationFontSize()
                res.Param1 = s.ReadByte
                ' Size takes two bytes, low byte first, so &H0C then &H01 gives 268.
                res.Size = s.ReadByte
                res.Size += (s.ReadByte << 8)
                Return res

            Case &H11
                Return New EquationMissingParam()

            ' Covers start bytes 10 through 14 (&HA to &HE).
            Case EquationSize.FULLSIZE To EquationSize.SUBSYMBSIZE
                Dim res As New EquationSize
                res.Code = startByte
                Return res

            Case Else
                ' Any unknown start byte aborts the whole parse, because ReadRow does not catch
                ' this exception.
                Throw New NotImplementedException( _
                        "Element of Equation " & startByte.ToString("X2") & " is not implemented")
        End Select
    End Function

    ''' <summary>
    ''' Builds the tree without recursion. Each container record becomes the current target while
    ''' the previous target is pushed, a zero byte pops back to the pushed target, and a zero byte
    ''' with nothing pushed ends the read. For bytes 01, a character record, 00, 00: a row is added
    ''' to c, the character goes into the row, the first 00 returns to c and the second stops.
    ''' </summary>
    Private Sub ReadRow(ByVal s As System.IO.Stream, ByVal c As EquationContainer, _
                            ByVal ctx As ReaderContext)
        Dim pending As New System.Collections.Stack()
        Dim current As EquationContainer = c
        Do
            Dim eo As EquationObject = ReadStream(s, ctx)
            If eo Is Nothing Then
                If pending.Count = 0 Then Exit Do
                current = CType(pending.Pop(), EquationContainer)
            Else
                eo.Parent = current
                current.SubItems.Add(eo)
                ' Row, template, rows and matrix items are containers, so the records after them
                ' become their children until the matching zero byte.
                If TypeOf eo Is EquationContainer Then
                    pending.Push(current)
                    current = CType(eo, EquationContainer)
                End If
            End If
        Loop
    End Sub

End Class

Class ReaderContext
    Public Version As Integer = 0
    ''' <summary>
    ''' Version 3 counts as Unicode, which makes each character code two bytes wide.
    ''' </summary>
    Public ReadOnly Property IsUnicode() As Boolean
        Get
            Return (Version > 2)
        End Get
    End Property

End Class

Public Class EquationMatrix
    Inherits EquationContainer

    Public Param1 As Byte
    Public Align As AlignType
    Public VAlign As VAlignType
    ''' <summary>
    ''' Each flag comes from the high bit of the corresponding alignment byte.
    ''' </summary>
    Public EqualCols, EqualRows As Boolean
    Public Rows, Cols As Integer

    Public RowBorders As BorderType()
    Public ColBorders As BorderType()


End Class

Public Class EquationFontSize
    Inherits EquationObject

    Public Param1 As Integer
    Public Size As Integer
End Class

Public Class EquationFontDef
    Inherits EquationObject

    Public id As Integer
    Public attrs As Integer
    Public Name As String
End Class

Public Class EquationChar
    Inherits EquationObject

    ' Common Contexts 
    Public Const TEXTSTYLE As Integer = &H81
    Public Const FUNCSTYLE As Integer = &H82
    Public Const VARSTYLE As Integer = &H83
    Public Const LCGREEKSTYLE As Integer = &H84
    Public Const UCGREEKSTYLE As Integer = &H85
    Public Const SYMBOLSTYLE As Integer = &H86
    Public Const MATRIXSTYLE As Integer = &H87
    Public Const NUMBERSTYLE As Integer = &H88

    ' Special Symbols
    Public Const SPACE1 As Integer = &H98
    Public Const SPACE2 As Integer = &H97
    Public Const MATHSTYLE1 As Integer = &H96
    Public Const MATHSTYLE2 As Integer = &H8B

    Public Context As Byte
    Public Type As Byte
    Public Symbol As String

End Class

Public Class EquationAppend
    Inherits EquationObject

    Public Code As Byte
    Public Param1 As Byte
    Public Param2 As Byte
End Class

Public Class EquationMissingParam
    Inherits EquationObject
End Class

#End Region
