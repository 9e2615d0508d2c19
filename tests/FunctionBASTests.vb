' The rules and error paths in FunctionBAS that every pass rests on, called as the passes call them.
Public Class FunctionBASTests

    <Fact>
    Public Sub RefusedCommandsAndEmptyQueriesComeBackAsThePassesExpect()
        Reset()
        Dim Answer As String = ExecuteCommand("Update NoSuchTable SET Processed = 1")
        ' A refused command answers text rather than throwing: the fixed prefix, then the
        ' database's message naming the table.
        Assert.StartsWith("Error 5532433: ", Answer)
        Assert.Contains("NoSuchTable", Answer)
        ' A query that matches no row answers "0".
        Assert.Equal("0", RetrieveData("Select IDTask FROM Tasks WHERE IDTask = 99", "IDTask", False, False))
    End Sub

    <Fact>
    Public Sub SendMailAddsTheManagerAndTheTrimmedStoreMailsUnlessTestMode()
        Reset()
        Sql("UPDATE Stores SET OwnerMail = @p0, StoreMail = @p1, GMMail = @p2", " owner@example.test" & vbCrLf, "store@example.test  ", vbCrLf & "gm@example.test")
        Assert.Equal("OK", SendMail("ann@example.test", "<p>Hello</p>", "Rules", "", False, 1))
        ' SendMail writes the Stores addresses back trimmed of spaces and line breaks.
        Assert.Equal("owner@example.test store@example.test gm@example.test", Sql("SELECT CONCAT_WS(' ', OwnerMail, StoreMail, GMMail) FROM Stores"))
        SetTestMode(True)
        Try
            Assert.Equal("OK", SendMail("manager@storegroup.example", "<p>Hello</p>", "Test", "", False, 1))
        Finally
            SetTestMode(False)
        End Try
        Dim Sent As String() = Mails()
        ' Outside test mode, the store's three addresses and Bob, who runs the store, are added to
        ' the recipient, and the manager goes in Cc; in test mode only the given address gets the
        ' mail.
        Assert.Equal("ann@example.test, owner@example.test, store@example.test, gm@example.test, bob@example.test", Header(Sent(0), "To"))
        Assert.Equal("manager@storegroup.example", Header(Sent(0), "Cc"))
        Assert.Equal("manager@storegroup.example", Header(Sent(1), "To"))
        Assert.Equal("", Header(Sent(1), "Cc"))
    End Sub
End Class
