Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Xml

Module FunctionBAS

    ''' <summary>
    ''' Shared web-service proxy that every query and command in this module goes through.
    ''' ConnectServer replaces it with a fresh instance, so settings made on an earlier instance are
    ''' lost.
    ''' </summary>
    Public SiloFunction As New MaestroService.SiloFunctions
    Public conSQL As ADODB.Connection

    ''' <summary>
    ''' Returns True unless creating the proxy throws. Creating it does not contact the server.
    ''' </summary>
    Public Function ConnectServer() As Boolean

        Dim bConnect As Boolean = False

        Try

            SiloFunction = New MaestroService.SiloFunctions
            ' The timeout is in milliseconds: 60 * 1000 * 10 = 600000, which is ten minutes. This
            ' allows for long-running remote queries.
            SiloFunction.Timeout = 60 * 1000 * 10

            bConnect = True

        Catch ex As Exception
            Feedback(ex, ex.Message)
        End Try

        Return bConnect

    End Function

    ''' <summary>
    ''' Returns "OK" after a successful send. Otherwise it returns the exception message. Every
    ''' failure is also reported through Feedback, so callers can test the result for "OK" without
    ''' handling exceptions.
    ''' </summary>
    Public Function SendMail(ByVal Recipient As String, ByVal Body As String, ByVal Subject As String, Optional ByVal AttachedFile As String = "", Optional UseBody As Boolean = False, Optional ByVal IDStore As Double = 0) As String

        Dim sReturn As String = ""

        Try

            ' With UseBody set, the file named by AttachedFile is read as the HTML body and is not
            ' attached. Without it, the file, if one is named, is attached.
            If UseBody Then
                Body = My.Computer.FileSystem.ReadAllText(AttachedFile)
            End If

            ' RecipientString is a comma-joined list used only to avoid adding an address twice.
            ' Its checks use Contains, a substring test, so an address that appears inside a
            ' longer listed address counts as already present.
            Dim RecipientString As String = ""

            Dim smtpN As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient
            smtpN.UseDefaultCredentials = False
            smtpN.Credentials = New System.Net.NetworkCredential("reports@storegroup.example", "YOUR_SMTP_PASSWORD")

            smtpN.Host = My.Settings.SmtpHost
            smtpN.Port = My.Settings.SmtpPort
            smtpN.EnableSsl = False

            Dim Message As New System.Net.Mail.MailMessage()

            With Message

                ' For any other recipient, the fixed manager address is copied. When the recipient
                ' is that manager address, it goes into To instead and is not copied to itself.
                If Recipient <> "manager@storegroup.example" Then
                    .CC.Add("manager@storegroup.example")
                    RecipientString &= ",manager@storegroup.example"
                Else
                    If Not RecipientString.Contains(Recipient) Then
                        .To.Add(Recipient)
                        RecipientString &= "," & Recipient
                    End If
                End If

                ' The support address goes only into the list of addresses to skip, never into the
                ' message. If a store row holds that address, it is therefore never added.
                RecipientString &= ",support@itvendor.example"
                ' In the manager case, the recipient is already in the list, so this adds nothing.
                ' In every other case, it adds the recipient to To.
                If Not RecipientString.Contains(Recipient) Then
                    .To.Add(Recipient)
                    RecipientString &= "," & Recipient
                End If

                RecipientString = RecipientString.Trim
                If Left(RecipientString, 1) = "," Then RecipientString = Right(RecipientString, Len(RecipientString) - 1)

                ' With the default IDStore of 0, this normally finds no row, and only the fixed
                ' addresses receive the mail.
                Dim rsMail As ADODB.Recordset = RecordsetCreator("Select * FROM Stores JOIN Persons ON Stores.IDPerson = Persons.IDPerson WHERE IDStore = " & IDStore)

                If Not rsMail.EOF Then
                    Do While Not rsMail.EOF
                        Dim MyOwnerMail As String = Convert.ToString(rsMail.Fields("OwnerMail").Value)
                        Dim StoreMail As String = Convert.ToString(rsMail.Fields("StoreMail").Value)
                        Dim GMMail As String = Convert.ToString(rsMail.Fields("GMMail").Value)
                        Dim Mail As String = Convert.ToString(rsMail.Fields("Mail").Value)

                        ' Line breaks and outer spaces are removed from the three store addresses.
                        ' The cleaned values are then written back to the store row, so later
                        ' reads get the tidy form. The Mail field from the joined Persons row is
                        ' neither cleaned nor written back.
                        MyOwnerMail = Trim(MyOwnerMail.Replace(vbCrLf, ""))
                        StoreMail = Trim(StoreMail.Replace(vbCrLf, ""))
                        GMMail = Trim(GMMail.Replace(vbCrLf, ""))

                        ExecuteCommand("Update Stores SET OwnerMail = '" & MyOwnerMail.Replace("'", "''") & "', StoreMail = '" & StoreMail.Replace("'", "''") & "', GMMail = '" & GMMail.Replace("'", "''") & "' WHERE IDStore = " & IDStore)

                        ' In test mode, store and person addresses are still cleaned and saved but
                        ' never added, so the mail goes only to the fixed addresses.
                        If Not My.Settings.TestMode Then

                            ' A value counts as an address only if it contains "@". Blank or
                            ' placeholder values are skipped.
                            If MyOwnerMail.Contains("@") Then
                                If Not RecipientString.Contains(MyOwnerMail) Then
                                    .To.Add(MyOwnerMail)
                                    RecipientString &= "," & MyOwnerMail
                                End If
                            End If

                            If StoreMail.Contains("@") Then
                                If Not RecipientString.Contains(StoreMail) Then
                                    .To.Add(StoreMail)
                                    RecipientString &= "," & StoreMail
                                End If
                            End If
                            If GMMail.Contains("@") Then
                                If Not RecipientString.Contains(GMMail) Then
                                    .To.Add(GMMail)
                                    RecipientString &= "," & GMMail
                                End If
                            End If
                            If Mail.Contains("@") Then
                                If Not RecipientString.Contains(Mail) Then
                                    .To.Add(Mail)
                                    RecipientString &= "," & Mail
                                End If
                            End If

                        End If

                        rsMail.MoveNext()

                    Loop
                End If

                rsMail.Close()
                rsMail = Nothing

                .IsBodyHtml = True
                .Body = Body
                .Subject = Subject
                .From = New System.Net.Mail.MailAddress("reports@storegroup.example")

                If Not UseBody Then
                    If AttachedFile <> "" Then
                        .Attachments.Add(New System.Net.Mail.Attachment(AttachedFile))
                    End If
                End If

            End With

            ' The send has its own handler, so an SMTP failure still reaches the Dispose calls
            ' below. An exception while building the message skips them and goes to the outer
            ' handler.
            Try

                smtpN.Send(Message)

                Feedback(Nothing, "Mail sent to " & Recipient)

                sReturn = "OK"

            Catch ex As System.Exception

                Feedback(ex, "We could not send a mail to your mail address: " & ex.Message & vbCrLf & If(ex.InnerException Is Nothing, "", ex.InnerException.Message))

                sReturn = ex.Message

            End Try

            Message.Dispose()
            smtpN.Dispose()

        Catch ex As Exception

            Feedback(ex, "We could not send a mail to your mail address: " & ex.Message & vbCrLf & If(ex.InnerException Is Nothing, "", ex.InnerException.Message))

            sReturn = ex.Message

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Reads a rule's RuleValue by name. A missing rule is first inserted with DefaultValue and
    ''' read back, so the first call stores the default and later calls return the stored value. It
    ''' returns "" on any error.
    ''' </summary>
    Public Function RetrieveRule(ByVal RuleName As String, ByVal DefaultValue As String) As String

        Dim Value As String = ""

        Try

            Dim rsValue As ADODB.Recordset = RecordsetCreator("Select * From Rules Where RuleName = '" & SqlText(RuleName) & "'")

            If rsValue.EOF Then
                ExecuteCommand("Insert Into Rules (RuleName, RuleValue) Values ('" & SqlText(RuleName) & "', '" & SqlText(DefaultValue) & "')")
                rsValue = RecordsetCreator("Select * From Rules Where RuleName = '" & SqlText(RuleName) & "'")
            End If

            Value = rsValue.Fields("RuleValue").Value

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, ex.Message)

        End Try

        Return Value

    End Function

    ''' <summary>
    ''' Same lookup-or-insert as RetrieveRule, but it returns the rule's IDRule key. It returns 0
    ''' when the read fails.
    ''' </summary>
    Public Function IdentifyRule(ByVal RuleName As String, ByVal DefaultValue As String) As Double

        Dim Value As Double

        Try

            Dim rsValue As ADODB.Recordset = RecordsetCreator("Select * From Rules Where RuleName = '" & SqlText(RuleName) & "'")

            If rsValue.EOF Then
                ExecuteCommand("Insert Into Rules (RuleName, RuleValue) Values ('" & SqlText(RuleName) & "', '" & SqlText(DefaultValue) & "')")
                rsValue = RecordsetCreator("Select * From Rules Where RuleName = '" & SqlText(RuleName) & "'")
            End If

            Value = rsValue.Fields("IDRule").Value

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, ex.Message)

        End Try

        Return Value

    End Function

    ''' <summary>
    ''' The order of steps matters. Apostrophes are doubled first, so the value can sit inside a
    ''' quoted SQL literal. Example with default flags: "Tom's 50% &amp; more?" becomes "Tom''s 50
    ''' and more.". Script keeps % and &amp;, IsMail keeps ?, and bCapture also strips hyphens. On
    ''' an exception it returns "".
    ''' </summary>
    Public Function CleanString(ByVal Raw As String, Optional IsMail As Boolean = False, Optional Script As Boolean = False, Optional bCapture As Boolean = False) As String

        Dim Clean As String = ""

        Try
            Clean = Raw

            Clean = Clean.Replace("'", "''")
            If Not Script Then Clean = Clean.Replace("%", "")
            If Not Script Then Clean = Clean.Replace("&", "and")
            If Not IsMail Then Clean = Clean.Replace("?", ".")
            Clean = Clean.Replace("""", "")
            If bCapture Then Clean = Clean.Replace("-", "")
            Clean = Trim(Clean)

        Catch ex As Exception

        End Try

        Return Clean

    End Function

    Public Sub SayMessage(ByVal Message As String)

        Try


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes a time-stamped line to the top of the feedback list. Once the list holds more than 50
    ''' items, it is emptied completely rather than trimmed. Any error while logging is swallowed,
    ''' so logging never throws to the caller.
    ''' </summary>
    Public Sub Feedback(ByVal ErrObject As System.Exception, ByVal Message As String, Optional SQL As String = "")

        Try

            If fNode.lstFeedback.Items.Count > 50 Then fNode.lstFeedback.Items.Clear()

            fNode.lstFeedback.Items.Insert(0, Format(Now, "HH:mm:ss") & vbTab & Message)

            ' Lets the form repaint, so messages appear during long, blocking operations.
            Application.DoEvents()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Paired with DecryptTripleDES. The key is the MD5 hash of the ASCII key text, giving 16
    ''' bytes, which Triple DES takes as a two-part key. The result is Base64 text suitable for
    ''' sending to the service. The service must use the same key text and mode to read it.
    ''' </summary>
    Public Function EncryptTripleDES(ByVal sIn As String, ByVal sKey As String) As String

        Dim DES As New TripleDESCryptoServiceProvider
        ' Hash the key. 
        Dim hashMD5 As New MD5CryptoServiceProvider
        DES.Key = hashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        ' Set the cipher mode.
        DES.Mode = CipherMode.ECB
        ' Create the encryptor.
        Dim DESEncrypter As ICryptoTransform = DES.CreateEncryptor
        ' Get a byte array of the string.
        Dim Buffer As Byte() = Encoding.UTF8.GetBytes(sIn)
        ' Transform and return the string.
        Return Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

    End Function


    Public Function DecryptTripleDES(ByVal sOut As String, ByVal sKey As String) As String

        Dim DES As New TripleDESCryptoServiceProvider
        ' Hash the key. 
        Dim hashMD5 As New MD5CryptoServiceProvider
        DES.Key = hashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        ' Set the cipher mode.
        DES.Mode = CipherMode.ECB
        ' Create the decryptor.
        Dim DESDecrypter As ICryptoTransform = DES.CreateDecryptor
        ' Input must be the Base64 output of EncryptTripleDES made with the same key text. Bad
        ' Base64 or a wrong key makes this throw.
        Dim Buffer As Byte() = Convert.FromBase64String(sOut)
        ' Transform and return the string.
        Return Encoding.UTF8.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

    End Function

    ''' <summary>
    ''' Every query takes this path: encrypt the SQL, call FetchRecords, decrypt the reply, then
    ''' rebuild an ADO recordset from the XML. An empty reply returns a new Recordset that was never
    ''' opened.
    ''' </summary>
    Public Function RecordsetCreator(ByVal SQL As String) As ADODB.Recordset

        Dim rsReturn As New ADODB.Recordset
        Dim XML As String = ""

        Try

            Dim EncryptedSQL As String = EncryptTripleDES(SQL, My.Settings.ServiceKey)
            Dim EncryptedXML As String = SiloFunction.FetchRecords(EncryptedSQL)

            If EncryptedXML = "" Then Return rsReturn

            XML = DecryptTripleDES(EncryptedXML, My.Settings.ServiceKey)

            ' RecordsetFromXMLString returns Nothing when it cannot parse the XML. That Nothing is
            ' passed straight back to the caller.
            rsReturn = RecordsetFromXMLString(XML, SQL)

        Catch ex As Exception
            Feedback(ex, "Error A-000: " & ex.Message, SQL)

        End Try

        Return rsReturn

    End Function

    ''' <summary>
    ''' The text must be a recordset saved by ADO in XML form. Opening a Recordset on the stream
    ''' loads that data. No function result is assigned on failure, so the result is Nothing.
    ''' </summary>
    Public Function RecordsetFromXMLString(ByVal sXML As String, ByVal MySQL As String) As ADODB.Recordset

        Try

            Dim stmXML As New ADODB.Stream
            stmXML.Open()
            stmXML.WriteText(sXML, ADODB.StreamWriteEnum.adWriteChar)
            ' The stream must be rewound after writing, or the Recordset would open from the end
            ' and read nothing.
            stmXML.Position = 0
            Dim rsXML As New ADODB.Recordset
            rsXML.Open(stmXML)
            stmXML.Close()
            stmXML = Nothing
            RecordsetFromXMLString = rsXML
            rsXML = Nothing

        Catch ex As Exception
            Feedback(ex, "Error SQL-2000: " & sXML)
        End Try

    End Function

    ''' <summary>
    ''' Sends an encrypted non-query command to the service. It returns "OK" on success and "Error
    ''' 5532433: " plus the reply otherwise. It returns "" if the call or decryption throws.
    ''' </summary>
    Public Function ExecuteCommand(ByVal SQL As String) As String

        Dim strSQL As String = ""
        Dim OrigSQL As String = SQL

        Try

            ' Every occurrence of "NaN" in the text becomes "0", including inside quoted values.
            ' For example, "Set Qty = NaN" is sent as "Set Qty = 0".
            SQL = SQL.Replace("NaN", "0")
            Dim strEncryptedSQL As String = EncryptTripleDES(SQL, My.Settings.ServiceKey)
            Dim strEncrypted As String = SiloFunction.ExecuteCommand(strEncryptedSQL)

            Dim Executed As String = DecryptTripleDES(strEncrypted, My.Settings.ServiceKey)

            strSQL = Executed

            If Executed <> "OK" Then
                Feedback(Nothing, "Error 5532433: " & Executed, OrigSQL)
                strSQL = "Error 5532433: " & Executed
                Return strSQL
            End If

        Catch ex As Exception
            Feedback(ex, "Error 5532433: " & ex.Message, OrigSQL)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' FieldName is the column matched against the quoted Criteria, and KeyField is the column
    ''' returned. A missing row or an error gives "0" rather than "", so callers always receive a
    ''' number-like string.
    ''' </summary>
    Public Function RetrieveValue(ByVal TableName As String, ByVal FieldName As String, ByVal KeyField As String, ByVal Criteria As String) As String

        Dim rsValue As ADODB.Recordset
        Dim Value As String = ""

        Try
            Criteria = CleanString(Criteria)

            Dim LookupSQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & Criteria & "'"
            rsValue = RecordsetCreator(LookupSQL)

            If Not rsValue.EOF Then
                Value = rsValue.Fields(KeyField).Value
            End If

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, "Error 8091: " & ex.Message)
        End Try

        If Value = "" Then Value = "0"

        Return Value

    End Function

    ''' <summary>
    ''' Returns FieldName from the first row of the caller's SQL. bDate formats it as dd/MM/yyyy,
    ''' and bTime adds HH:mm:ss; bDate wins if both are set. An empty result becomes "0".
    ''' </summary>
    Public Function RetrieveData(ByVal SQL As String, ByVal FieldName As String, Optional ByVal bDate As Boolean = False, Optional ByVal bTime As Boolean = False) As String

        Dim rsValue As ADODB.Recordset
        Dim Value As String = ""

        Try

            rsValue = RecordsetCreator(SQL)

            If Not rsValue.EOF Then
                If bDate Then
                    Value = Format(CDate(rsValue.Fields(FieldName).Value), "dd/MM/yyyy")
                Else
                    If bTime Then
                        Value = Format(CDate(rsValue.Fields(FieldName).Value), "dd/MM/yyyy HH:mm:ss")
                    Else
                        Value = rsValue.Fields(FieldName).Value
                    End If
                End If
            End If

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, "Error 8091: " & ex.Message)
        End Try

        System.Windows.Forms.Application.DoEvents()

        If Value = "" Then Value = 0

        Return Value

    End Function

    ''' <summary>
    ''' The roles are reversed from RetrieveValue: KeyField is matched and FieldName is returned.
    ''' Criteria is placed unquoted, so it must already be a valid SQL value such as a number. A
    ''' miss returns "".
    ''' </summary>
    Public Function RetrieveDescription(ByVal TableName As String, ByVal FieldName As String, ByVal KeyField As String, ByVal Criteria As String) As String

        Dim rsValue As ADODB.Recordset
        Dim Value As String = ""

        Try
            Dim LookupSQL As String = "Select * From " & TableName & " Where " & KeyField & " = " & Criteria
            rsValue = RecordsetCreator(LookupSQL)

            If Not rsValue.EOF Then
                Value = rsValue.Fields(FieldName).Value
            End If

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, "Error 9000: " & ex.Message)
        End Try

        Return Value

    End Function


    ''' <summary>
    ''' Finds the row whose FieldName equals the cleaned Criteria. If there is none, it inserts a
    ''' row with only that column set and reads it back. It returns that row's KeyField, typically
    ''' its generated key.
    ''' </summary>
    Public Function RetrieveValueWithInput(ByVal TableName As String, ByVal FieldName As String, ByVal KeyField As String, ByVal Criteria As String) As String

        Dim rsValue As ADODB.Recordset
        Dim Value As String = ""

        Try

            Criteria = CleanString(Criteria)

            ' A blank value, after cleaning, returns "" without querying or inserting.
            If Criteria = "" Then Return Value

            Dim LookupSQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & Criteria & "'"
            rsValue = RecordsetCreator(LookupSQL)

            If rsValue.EOF Then
                ExecuteCommand("Insert Into " & TableName & " (" & FieldName & ") Values ('" & Criteria & "')")
                rsValue = RecordsetCreator(LookupSQL)
            End If

            Value = rsValue.Fields(KeyField).Value

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, "Error F-300: " & ex.Message)
        End Try

        Return Value

    End Function

    ''' <summary>
    ''' Like RetrieveValueWithInput, but the match and any inserted row also carry RefField =
    ''' RefKey. The same text under different parents therefore gets separate rows.
    ''' </summary>
    Public Function RetrieveValueWithKey(ByVal TableName As String, ByVal FieldName As String, ByVal KeyField As String, ByVal RefField As String, ByVal RefKey As Double, ByVal Criteria As String) As String

        Dim rsValue As ADODB.Recordset
        Dim Value As String = ""

        Try

            Dim LookupSQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & SqlText(Criteria) & "' AND " & RefField & " = " & RefKey

            rsValue = RecordsetCreator(LookupSQL)

            If rsValue.EOF Then
                ExecuteCommand("Insert Into " & TableName & " (" & FieldName & "," & RefField & ") Values ('" & SqlText(Criteria) & "'," & RefKey & ")")
                rsValue = RecordsetCreator(LookupSQL)
            End If

            Value = rsValue.Fields(KeyField).Value

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, "Error F-311: " & ex.Message)
        End Try

        Return Value

    End Function

    ''' <summary>
    ''' Same lookup as RetrieveValueWithKey without inserting. A miss returns "".
    ''' </summary>
    Public Function RetrieveValueWithKeyNormal(ByVal TableName As String, ByVal FieldName As String, ByVal KeyField As String, ByVal RefField As String, ByVal RefKey As Double, ByVal Criteria As String) As String

        Dim rsValue As ADODB.Recordset
        Dim Value As String = ""

        Try

            Dim LookupSQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & SqlText(Criteria) & "' AND " & RefField & " = " & RefKey

            rsValue = RecordsetCreator(LookupSQL)

            If Not rsValue.EOF Then
                Value = rsValue.Fields(KeyField).Value
            End If

            rsValue.Close()
            rsValue = Nothing

        Catch ex As Exception
            Feedback(ex, "Error F-311: " & ex.Message)
        End Try

        Return Value

    End Function

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal. O'Brien becomes O''Brien, and Nothing becomes
    ''' "".
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("'", "''")
    End Function

End Module
