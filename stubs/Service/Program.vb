' Stand-in for the data and report web services (SiloFunctions) that Automator calls: SOAP 1.1
' on 127.0.0.1 for FetchRecords, ExecuteCommand and PortalReport, with the SQL and the answers
' TripleDES-encoded as FunctionBAS does it. The SQL Server SQL that Automator sends is rewritten
' for MariaDB and run there. The report renderer is not rebuilt: PortalReport writes a plain
' one-page PDF naming the report and its parameters, and serves it over HTTP.
' Options: --port 8731 --key YOUR_SERVICE_KEY --db "<MySqlConnector connection string>" --files DIR

Module Program
    Private Settings As New Dictionary(Of String, String) From {
        {"port", "8731"}, {"key", "YOUR_SERVICE_KEY"}, {"files", "reports"},
        {"db", "Server=127.0.0.1;Database=automator;User ID=automator;Password=automator"}}
    Private Const Tempuri As String = "http://tempuri.org/"

    Sub Main(args As String())
        For i As Integer = 0 To args.Length - 2 Step 2
            Settings(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Directory.CreateDirectory(Settings("files"))
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(BaseUrl())
        Listener.Start()
        Console.WriteLine("Listening on " & BaseUrl())
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Try
                Handle(Context)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Context.Response.StatusCode = 500
            End Try
            Context.Response.Close()
        Loop
    End Sub

    Private Function BaseUrl() As String
        Return "http://127.0.0.1:" & Settings("port") & "/"
    End Function

    Private Sub Handle(Context As HttpListenerContext)
        Dim Response As HttpListenerResponse = Context.Response
        If Context.Request.HttpMethod = "GET" Then
            Dim FilePath As String = Path.Combine(Settings("files"), Path.GetFileName(Context.Request.Url.AbsolutePath))
            If Not File.Exists(FilePath) Then
                Response.StatusCode = 404
                Return
            End If
            Response.ContentType = "application/pdf"
            Dim Bytes As Byte() = File.ReadAllBytes(FilePath)
            Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Return
        End If
        Dim Call_ As XElement = XDocument.Load(Context.Request.InputStream).Root.Elements().First(Function(e) e.Name.LocalName = "Body").Elements().First()
        Dim Args As String() = Call_.Elements().Select(Function(e) e.Value).ToArray()
        Dim Result As String
        Select Case Call_.Name.LocalName
            Case "FetchRecords"
                Result = FetchRecords(Args(0))
            Case "ExecuteCommand"
                Result = Encrypt(ExecuteCommand(Decrypt(Args(0))))
            Case "PortalReport"
                Result = PortalReport(Args(0), Args(1), Args(2), Args(3))
            Case Else
                Throw New InvalidOperationException("Unknown method " & Call_.Name.LocalName)
        End Select
        Dim Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim Ns As XNamespace = Tempuri
        Dim Answer As New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName),
            New XElement(Soap + "Body", New XElement(Ns + (Call_.Name.LocalName & "Response"), New XElement(Ns + (Call_.Name.LocalName & "Result"), Result)))))
        Response.ContentType = "text/xml; charset=utf-8"
        Dim Body As Byte() = Encoding.UTF8.GetBytes(Answer.ToString(SaveOptions.DisableFormatting))
        Response.OutputStream.Write(Body, 0, Body.Length)
    End Sub

    ' TripleDES as FunctionBAS does it: the key is the MD5 of the setting, ECB, UTF-8 text. The
    ' 16-byte key K1K2 is given as K1K2K1, the same cipher, as OpenSSL takes no 16-byte key.
    Private Function Cipher() As TripleDES
        Dim Hash As Byte() = MD5.HashData(Encoding.ASCII.GetBytes(Settings("key")))
        Dim DES As TripleDES = TripleDES.Create()
        DES.Key = Hash.Concat(Hash.Take(8)).ToArray()
        Return DES
    End Function

    Private Function Encrypt(Text As String) As String
        Return Convert.ToBase64String(Cipher().EncryptEcb(Encoding.UTF8.GetBytes(Text), PaddingMode.PKCS7))
    End Function

    Private Function Decrypt(Text As String) As String
        Return Encoding.UTF8.GetString(Cipher().DecryptEcb(Convert.FromBase64String(Text), PaddingMode.PKCS7))
    End Function

    ''' <summary>Answers the rows in ADO's XML format, encrypted; a query that fails answers "".</summary>
    Private Function FetchRecords(EncryptedSQL As String) As String
        Try
            Using Connection As New MySqlConnection(Settings("db"))
                Connection.Open()
                Using Command As New MySqlCommand(Rewrite(Decrypt(EncryptedSQL)), Connection), Reader As MySqlDataReader = Command.ExecuteReader()
                    Return Encrypt(AdoXml(Reader))
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("FetchRecords: " & ex.Message)
            Return ""
        End Try
    End Function

    Private Function ExecuteCommand(SQL As String) As String
        Try
            Using Connection As New MySqlConnection(Settings("db"))
                Connection.Open()
                Using Command As New MySqlCommand(Rewrite(SQL), Connection)
                    Command.ExecuteNonQuery()
                End Using
            End Using
            Return "OK"
        Catch ex As Exception
            Console.WriteLine("ExecuteCommand: " & ex.Message)
            Return ex.Message
        End Try
    End Function

    Private Const Operand As String = "'(?:[^']|'')*'|[A-Za-z_][\w.]*"

    ''' <summary>Rewrites the SQL Server constructs that Automator sends into MariaDB's.</summary>
    Friend Function Rewrite(SQL As String) As String
        Const Arg As String = "((?:[^()]|\([^()]*\))+?)"
        Dim Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        SQL = Regex.Replace(SQL, "\bdbo\.", "", Opt)
        SQL = Regex.Replace(SQL, "\bGETDATE\(\)", "NOW()", Opt)
        ' Sunday boundaries crossed from the first date to the second, as SQL Server counts weeks.
        SQL = Regex.Replace(SQL, "\bDATEDIFF\(\s*wk\s*,\s*" & Arg & "\s*,\s*" & Arg & "\s*\)", "((DATEDIFF($2, $1) + DAYOFWEEK($1) - DAYOFWEEK($2)) DIV 7)", Opt)
        ' Only DATEPART(MONTH, ...) is rewritten; the other dateparts, which SQL Server accepts,
        ' reach MariaDB unchanged.
        SQL = Regex.Replace(SQL, "\bDATEPART\(\s*MONTH\s*,\s*" & Arg & "\s*\)", "MONTH($1)", Opt)
        ' Only the 'yyyy-MM-dd' pattern of FORMAT is rewritten; SQL Server's FORMAT takes any .NET
        ' format string, and any other pattern is left as is for MariaDB, whose FORMAT formats
        ' numbers.
        SQL = Regex.Replace(SQL, "\bFORMAT\(\s*" & Arg & "\s*,\s*'yyyy-MM-dd'\s*\)", "DATE_FORMAT($1, '%Y-%m-%d')", Opt)
        ' A chain joined by + becomes CONCAT only when it holds a quoted literal: 'A' + Name gives
        ' CONCAT('A', Name), while First + Last stays an addition for MariaDB, though SQL Server
        ' joins two string columns with +.
        SQL = Regex.Replace(SQL, "(?:" & Operand & ")(?:\s*\+\s*(?:" & Operand & "))+|'(?:[^']|'')*'",
            Function(m) If(m.Value.StartsWith("'") AndAlso Not m.Value.Contains("+") OrElse Not m.Value.Contains("'"), m.Value,
                "CONCAT(" & String.Join(", ", Regex.Matches(m.Value, Operand).Select(Function(o) o.Value)) & ")"), Opt)
        ' Only UPDATE t SET ... FROM t ... WHERE, with the FROM naming the updated table first,
        ' becomes MariaDB's UPDATE t JOIN ... SET form; SQL Server also accepts an alias as the
        ' target, and such text is left unchanged.
        SQL = Regex.Replace(SQL, "^\s*UPDATE\s+(\w+)\s+SET\s+((?:(?!\bWHERE\b).)+?)\s+FROM\s+\1\s+((?:(?!\bWHERE\b).)+?)\s+WHERE\s+", "UPDATE $1 $3 SET $2 WHERE ", Opt)
        ' Only a TOP right after the first SELECT of the text is moved into a trailing LIMIT; SQL
        ' Server also accepts TOP in subqueries and TOP (n) in parentheses, and both pass through
        ' unchanged.
        Dim Top As Match = Regex.Match(SQL, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s+(\d+)\s+", Opt)
        If Top.Success Then SQL = Top.Groups(1).Value & SQL.Substring(Top.Length) & " LIMIT " & Top.Groups(2).Value
        Return SQL
    End Function

    ''' <summary>The rows as a recordset persisted in ADO's XML format.</summary>
    Private Function AdoXml(Reader As MySqlDataReader) As String
        Dim Xml As New StringBuilder("<xml xmlns:s='uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882' xmlns:dt='uuid:C2F41010-65B3-11d1-A29F-00AA00C14882' xmlns:rs='urn:schemas-microsoft-com:rowset' xmlns:z='#RowsetSchema'>" & vbLf)
        Xml.Append("<s:Schema id='RowsetSchema'><s:ElementType name='row' content='eltOnly'>" & vbLf)
        Dim Names As New List(Of String)
        For i As Integer = 0 To Reader.FieldCount - 1
            Dim Name As String = Reader.GetName(i)
            ' Repeated names (Select * over a JOIN) and names that are not XML names get a
            ' generated name, the real one standing in rs:name, as ADO does.
            Dim XmlName As String = Name
            If Names.Contains(Name, StringComparer.OrdinalIgnoreCase) OrElse Not Regex.IsMatch(Name, "^[A-Za-z_][\w.-]*$") Then XmlName = "c" & i
            Names.Add(XmlName)
            Xml.Append("<s:AttributeType name='" & XmlName & "'" & If(XmlName = Name, "", " rs:name='" & Escape(Name) & "'") & " rs:number='" & (i + 1) & "'>")
            Xml.Append("<s:datatype dt:type='" & AdoType(Reader.GetFieldType(i)) & "'/></s:AttributeType>" & vbLf)
        Next
        Xml.Append("<s:extends type='rs:rowbase'/></s:ElementType></s:Schema>" & vbLf & "<rs:data>" & vbLf)
        Do While Reader.Read()
            Xml.Append("<z:row")
            For i As Integer = 0 To Reader.FieldCount - 1
                If Not Reader.IsDBNull(i) Then Xml.Append(" " & Names(i) & "='" & Escape(AdoValue(Reader.GetValue(i))) & "'")
            Next
            Xml.Append("/>" & vbLf)
        Loop
        Return Xml.Append("</rs:data>" & vbLf & "</xml>").ToString()
    End Function

    Private Function AdoType(Type As Type) As String
        Select Case Type
            Case GetType(Boolean) : Return "boolean"
            Case GetType(Byte), GetType(SByte) : Return "ui1"
            Case GetType(Short), GetType(UShort) : Return "i2"
            Case GetType(Integer) : Return "int"
            Case GetType(Long), GetType(UInteger), GetType(ULong) : Return "i8"
            Case GetType(Decimal) : Return "number"
            Case GetType(Single) : Return "r4"
            Case GetType(Double) : Return "float"
            Case GetType(DateTime) : Return "dateTime"
            Case Else : Return "string"
        End Select
    End Function

    Private Function AdoValue(Value As Object) As String
        If TypeOf Value Is DateTime Then Return CDate(Value).ToString("yyyy-MM-ddTHH:mm:ss")
        Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Markup and control characters as character references, so the text
    ''' survives the XML parser.</summary>
    Private Function Escape(Text As String) As String
        Dim Out As New StringBuilder
        For Each R As Rune In Text.EnumerateRunes()
            If R.Value < 32 OrElse "&<>'""".Contains(ChrW(R.Value)) Then Out.Append("&#" & R.Value & ";") Else Out.Append(R.ToString())
        Next
        Return Out.ToString()
    End Function

    ''' <summary>A plain one-page PDF naming the report and each parameter with its value.</summary>
    Private Function PortalReport(ReportPath As String, FileName As String, Names As String, Values As String) As String
        Try
            Dim Lines As New List(Of String) From {"Report: " & ReportPath}
            Dim NameList As String() = Names.Split(";"c), ValueList As String() = Values.Split(";"c)
            For i As Integer = 0 To NameList.Length - 1
                Lines.Add(NameList(i) & ": " & If(i < ValueList.Length, ValueList(i), ""))
            Next
            Dim Text As String = String.Join(" T* ", Lines.Select(Function(l) "(" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj"))
            Dim Content As String = "BT /F1 12 Tf 16 TL 50 800 Td " & Text & " ET"
            Dim Objects As String() = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
                "<< /Length " & Content.Length & " >>" & vbLf & "stream" & vbLf & Content & vbLf & "endstream"}
            Dim Pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim Offsets As New List(Of Integer)
            For i As Integer = 0 To Objects.Length - 1
                Offsets.Add(Pdf.Length)
                Pdf.Append((i + 1) & " 0 obj" & vbLf & Objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim XrefAt As Integer = Pdf.Length
            Pdf.Append("xref" & vbLf & "0 " & (Objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each Offset As Integer In Offsets
                Pdf.Append(Offset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            Pdf.Append("trailer << /Size " & (Objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & XrefAt & vbLf & "%%EOF" & vbLf)
            Dim Name As String = Path.GetFileName(FileName) & ".pdf"
            File.WriteAllText(Path.Combine(Settings("files"), Name), Pdf.ToString(), Encoding.ASCII)
            Return BaseUrl() & "Reports/" & Name
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function
End Module
