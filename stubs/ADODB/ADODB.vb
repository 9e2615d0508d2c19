' Stand-in for COM's ADO (ADODB), which can't run here: only the members that Automator
' calls. Recordset.Open reads a recordset persisted in ADO's XML format from a Stream.

Public Enum StreamWriteEnum
    adWriteChar = 0
End Enum

''' <summary>Declared by FunctionBAS and never opened.</summary>
Public Class Connection
End Class

''' <summary>A text stream held in memory.</summary>
Public Class Stream
    Private ReadOnly Text As New System.Text.StringBuilder
    ''' <summary>
    ''' Position counts characters of the text in this stub, while ADO's Stream counts bytes.
    ''' </summary>
    Public Property Position As Integer

    Public Sub Open()
        Text.Clear()
        Position = 0
    End Sub

    Public Sub WriteText(ByVal Data As String, Optional ByVal Options As StreamWriteEnum = StreamWriteEnum.adWriteChar)
        Text.Insert(Position, Data)
        Position += Data.Length
    End Sub

    Friend Function ReadText() As String
        Dim Rest As String = Text.ToString(Position, Text.Length - Position)
        Position = Text.Length
        Return Rest
    End Function

    Public Sub Close()
        Text.Clear()
    End Sub
End Class

Public Class Field
    Private ReadOnly Owner As Recordset
    Private ReadOnly Index As Integer
    Friend ReadOnly Name As String

    Friend Sub New(ByVal Owner As Recordset, ByVal Index As Integer, ByVal Name As String)
        Me.Owner = Owner
        Me.Index = Index
        Me.Name = Name
    End Sub

    Public ReadOnly Property Value As Object
        Get
            Return Owner.CurrentRow()(Index)
        End Get
    End Property
End Class

Public Class Fields
    Private ReadOnly List As New List(Of Field)

    Friend Sub Add(ByVal Item As Field)
        List.Add(Item)
    End Sub

    ''' <summary>By name, without regard to case; the first of repeated names, as ADO does.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                For Each f As Field In List
                    If String.Equals(f.Name, Index, StringComparison.OrdinalIgnoreCase) Then Return f
                Next
                ' ADO raises COM error 3265 here; this stub throws IndexOutOfRangeException with
                ' the same text, so a caller that reads the error number gets a different one.
                Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & Index)
            End If
            Return List(CInt(Index))
        End Get
    End Property
End Class

Public Class Recordset
    Private Const SchemaNS As String = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882"
    Private Const TypeNS As String = "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882"
    Private Const RowsetNS As String = "urn:schemas-microsoft-com:rowset"
    Private Const RowNS As String = "#RowsetSchema"

    Private ReadOnly Rows As New List(Of Object())
    Private RowIndex As Integer
    Private IsOpen As Boolean
    Private FieldList As New Fields

    Public ReadOnly Property Fields As Fields
        Get
            CheckOpen()
            Return FieldList
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            CheckOpen()
            Return RowIndex >= Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        ' ADO raises COM error 3021 here; this stub throws InvalidOperationException with ADO's
        ' text, as CurrentRow does below.
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        RowIndex += 1
    End Sub

    Public Sub Close()
        CheckOpen()
        IsOpen = False
        Rows.Clear()
    End Sub

    ''' <summary>Reads the schema (field names and types) and the rows of ADO's XML format.</summary>
    Public Sub Open(ByVal Source As Object)
        Dim Doc As New XmlDocument
        ' Source must be a Stream in this stub, while ADO's Open also takes SQL text or a table
        ' name run through a connection.
        Doc.LoadXml(CType(Source, Stream).ReadText())
        Dim ns As New XmlNamespaceManager(Doc.NameTable)
        ns.AddNamespace("s", SchemaNS)
        ns.AddNamespace("dt", TypeNS)
        ns.AddNamespace("rs", RowsetNS)
        ns.AddNamespace("z", RowNS)
        Dim XmlNames As New List(Of String)
        Dim Types As New List(Of String)
        FieldList = New Fields
        For Each Attr As XmlElement In Doc.SelectNodes("//s:Schema/s:ElementType/s:AttributeType", ns)
            Dim Name As String = Attr.GetAttribute("name", RowsetNS)
            If Name = "" Then Name = Attr.GetAttribute("name")
            Dim DataType As XmlElement = Attr.SelectSingleNode("s:datatype", ns)
            FieldList.Add(New Field(Me, XmlNames.Count, Name))
            XmlNames.Add(Attr.GetAttribute("name"))
            Types.Add(If(DataType Is Nothing, "string", DataType.GetAttribute("type", TypeNS)))
        Next
        Rows.Clear()
        For Each Row As XmlElement In Doc.SelectNodes("//rs:data/z:row", ns)
            Dim Values(XmlNames.Count - 1) As Object
            For i As Integer = 0 To XmlNames.Count - 1
                Dim Node As XmlAttribute = Row.Attributes(XmlNames(i))
                Values(i) = If(Node Is Nothing, DBNull.Value, Convert(Node.Value, Types(i)))
            Next
            Rows.Add(Values)
        Next
        RowIndex = 0
        IsOpen = True
    End Sub

    Private Shared Function Convert(ByVal Text As String, ByVal DataType As String) As Object
        Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Select Case DataType
            Case "boolean"
                Return Text = "1" OrElse Text.Equals("true", StringComparison.OrdinalIgnoreCase)
            Case "ui1"
                Return Byte.Parse(Text, Inv)
            Case "i1", "i2"
                Return Short.Parse(Text, Inv)
            Case "int", "i4", "ui2"
                Return Integer.Parse(Text, Inv)
            Case "i8", "ui4", "ui8"
                Return Long.Parse(Text, Inv)
            Case "number", "fixed.14.4"
                Return Decimal.Parse(Text, Globalization.NumberStyles.Float, Inv)
            Case "r4"
                Return Single.Parse(Text, Inv)
            Case "float", "r8"
                Return Double.Parse(Text, Inv)
            Case "dateTime", "dateTime.tz", "date"
                Return Date.Parse(Text, Inv)
            Case Else
                Return Text
        End Select
    End Function

    Friend Function CurrentRow() As Object()
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Return Rows(RowIndex)
    End Function

    Private Sub CheckOpen()
        If Not IsOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
    End Sub
End Class
