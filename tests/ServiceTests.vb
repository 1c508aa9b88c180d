''' <summary>The DPS web service jobs through RTIDPS and the generated clients, against the stand-in.</summary>
Public Class ServiceTests

    <Fact>
    Public Sub TokenNeedsUserAndPasswordAndOnlyTheFormSaysWhy()
        Using W As New Work
            ' A session that Work builds for the weekly frequency should already hold a token, so
            ' the normal path is shown working before the failure cases.
            Assert.NotEqual("", W.Session(Work.Weekly).SecToken)

            Dim S As New RTIDPS(W.UserSettings) With {.Username = "wk", .Password = ""}
            ' With True the missing-password case stays silent: Modal collects no messages and the
            ' token stays empty. With False, exactly one message is shown and it mentions the
            ' password.
            Assert.Empty(Modal(Sub() S.Init_RequestToken(True)))
            Assert.Equal("", S.SecToken)
            Dim Said As List(Of String) = Modal(Sub() S.Init_RequestToken(False))
            Assert.Equal("", S.SecToken)
            Assert.Contains("password", Assert.Single(Said))
        End Using
    End Sub

    <Fact>
    Public Sub QueryCountsNoticesAboveTheMarkForTheEmployer()
        Using W As New Work
            ' Only the session's frequency counts. Notice 11 is monthly, so it is skipped.
            W.Notices("P9", Work.Notice("P9", 10, Work.Weekly), Work.Notice("P9", 11, Work.Monthly),
                      Work.Notice("P9", 20, Work.Weekly), Work.Notice("P9", 30, Work.Weekly))
            Dim S As RTIDPS = W.Session(Work.Weekly)
            S.PrevHWMK = 10
            ' With the mark at 10, the weekly notices 20 and 30 lie above it, giving 2. Notice 10
            ' itself is not counted. P6 has no notices, so it gives 0.
            Assert.Equal(2L, S.Query("P9"))
            Assert.Equal(0L, S.Query("P6"))
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveInBatchesUntilNoMoreDataAndMergeThem()
        Using W As New Work
            W.Notices("SL1", Work.Notice("SL1", 5, Work.Weekly), Work.Notice("SL1", 7, Work.Weekly), Work.Notice("SL1", 9, Work.Weekly))
            Dim S As RTIDPS = W.Session(Work.Weekly)
            ' Doc starts as Nothing, and the first AppendToXMLObj call has to create it, since
            ' Doc.NameTable is used afterwards.
            Dim Doc As XmlDocument = Nothing
            Dim More As Boolean, HWM As Integer, NR As Long

            ' A batch size of 2 returns notices 5 and 7. ProcessDPS then reports more data, a
            ' high-water mark of 7 and 2 records.
            Dim First As String = S.Retrieve("SL1", "2")
            Assert.StartsWith("<DPSretrieveResponse", First)
            ProcessDPS(First, More, HWM, "", "SL1", NR)
            Assert.True(More)
            Assert.Equal(7, HWM)
            Assert.Equal(2L, NR)
            AppendToXMLObj(Doc, First, "")

            ' Feeding the returned mark back as PrevHWMK makes the second Retrieve start after
            ' sequence 7, so it returns only 9 and ends the run.
            S.PrevHWMK = HWM
            Dim Second As String = S.Retrieve("SL1", "2")
            ProcessDPS(Second, More, HWM, "", "SL1", NR)
            Assert.False(More)
            Assert.Equal(9, HWM)
            AppendToXMLObj(Doc, Second, "")

            Dim NS As New XmlNamespaceManager(Doc.NameTable)
            NS.AddNamespace("w", "http://www.govtalk.gov.uk/taxation/DPSwrapper/1")
            NS.AddNamespace("n", "urn:SL1")
            ' These assertions fix the merged header. The high-water mark comes from the last
            ' batch, and NItemsReturned is 3, matching the 2 + 1 records appended. The records
            ' keep their order 5, 7, 9.
            Assert.Equal("0", Doc.SelectSingleNode("w:DPSdata/w:DPSheader/w:Got", NS).InnerText)
            Assert.Equal("4", Doc.SelectSingleNode("w:DPSdata/w:DPSheader/w:NItems", NS).InnerText)
            Assert.Equal("3", Doc.SelectSingleNode("w:DPSdata/w:DPSheader/w:NItemsReturned", NS).InnerText)
            Assert.Equal("9", Doc.SelectSingleNode("w:DPSdata/w:DPSheader/w:HighWaterMark", NS).InnerText)
            Assert.Equal({"5", "7", "9"}, Doc.SelectNodes("w:DPSdata/n:StudentLoanStart/@SequenceNumber", NS).Cast(Of XmlNode)().Select(Function(N) N.Value))
        End Using
    End Sub

    <Fact>
    Public Sub Date2IndexGivesTheMarkBeforeThatDate()
        Using W As New Work
            W.Notices("P6", Work.Notice("P6", 10, Work.Weekly, "2026-04-01"), Work.Notice("P6", 20, Work.Weekly, "2026-05-01"),
                      Work.Notice("P6", 30, Work.Weekly, "2026-06-01"))
            Dim S As RTIDPS = W.Session(Work.Weekly)
            Dim C As New dps(False, W.UserSettings) With {.Url = "http://127.0.0.1:" & W.Port & "/dps/service"}
            ' The date 1 May 2026 gives 10, the mark of the last notice dated before it. Notice 20
            ' is dated that very day, so it is excluded.
            Dim Got As Long = C.DPSdate2index(1, "1234", "PAYE", "EmpRef", Work.Weekly, "P6", #5/1/2026#)
            Assert.Equal(10L, Got)
            S.PrevHWMK = Got
            ' Querying from mark 10 then counts notices 20 and 30.
            Assert.Equal(2L, S.Query("P6"))
        End Using
    End Sub

    <Fact>
    Public Sub BeginEndAndAsyncFormsGiveTheSameCount()
        Using W As New Work
            W.Notices("P9", Work.Notice("P9", 10, Work.Weekly), Work.Notice("P9", 20, Work.Weekly))
            Dim C As New dps(False, W.UserSettings) With {.Url = "http://127.0.0.1:" & W.Port & "/dps/service"}
            ' The synchronous call, the Begin/End pair and the event-based form below must all
            ' return the same count for one query.
            Assert.Equal(2L, C.DPSquery(1, "1234", "PAYE", "EmpRef", Work.Weekly, "P9", "0"))
            Assert.Equal(2L, C.EndDPSquery(C.BeginDPSquery(1, "1234", "PAYE", "EmpRef", Work.Weekly, "P9", "0", Nothing, Nothing)))

            Dim Done As New Threading.ManualResetEvent(False)
            ' Result starts at -1, so if the event never fires, the assertion fails instead of
            ' passing by chance.
            Dim Result As Long = -1
            AddHandler C.DPSqueryCompleted, Sub(sender, e)
                                                Result = e.Result
                                                Done.Set()
                                            End Sub
            C.DPSqueryAsync(1, "1234", "PAYE", "EmpRef", Work.Weekly, "P9", "0")
            Dim Until As Date = Now.AddSeconds(20)
            ' The loop pumps the message loop so a completion posted back to this thread can run.
            ' It gives up after 20 seconds.
            Do Until Done.WaitOne(10) OrElse Now > Until
                Application.DoEvents()
            Loop
            Assert.Equal(2L, Result)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedEmployerReachesTheCallerAsError5AndIsShownPlain()
        Using W As New Work
            W.Notices("P9", Work.Notice("P9", 10, Work.Weekly))
            Dim S As RTIDPS = W.Session(Work.Refused)
            Dim Number As Integer, Description As String = ""
            ' The refused employer must surface as error number 5 carrying the text asserted
            ' below. DispErr2 must then show exactly that text once.
            Dim Said As List(Of String) = Modal(Sub() QueryAsTheFormsDo(S, Number, Description))
            Assert.Equal(5, Number)
            Assert.Equal("Unauthorised for EmpRef " & Work.Refused, Description)
            Assert.Equal({Description}, Said)
        End Using
    End Sub

    Private Sub QueryAsTheFormsDo(ByVal S As RTIDPS, ByRef Number As Integer, ByRef Description As String)
        On Error GoTo Shown
        S.Query("P9")
        ' Exit Sub stops a successful query from falling into the handler.
        Exit Sub
Shown:
        ' Number and Description are copied before DispErr2 runs, so the test sees the raised
        ' values whatever the display does to Err.
        Number = Err.Number
        Description = Err.Description
        DispErr2()
    End Sub

    <Fact>
    Public Sub ClientsTakeTheProxyTheUserSettingsChoose()
        Using W As New Work
            Dim Choose = Sub(Opt As String)
                             File.WriteAllText(W.UserSettings, "<HSDRTI><Proxy><Option>" & Opt & "</Option><Address>http://localhost:3128</Address></Proxy></HSDRTI>")
                         End Sub
            ' NoProxy leaves the client with no proxy. AppPCProxy takes the address written in the
            ' settings file. PCProxy takes it from the http_proxy environment variable.
            Choose("NoProxy")
            Assert.Null(New dps(False, W.UserSettings).Proxy)
            Choose("AppPCProxy")
            ' The Uri behind WebProxy.Address adds the trailing slash, which is why the expected
            ' strings end in "/".
            Assert.Equal("http://localhost:3128/", CType(New dpsauthentication(False, W.UserSettings).Proxy, WebProxy).Address.ToString())
            Choose("PCProxy")
            Environment.SetEnvironmentVariable("http_proxy", "http://localhost:8080")
            Try
                Assert.Equal("http://localhost:8080/", CType(New dps(False, W.UserSettings).Proxy, WebProxy).Address.ToString())
            Finally
                ' The variable is cleared in Finally so a failed assertion cannot leave the proxy
                ' set for other tests in the process.
                Environment.SetEnvironmentVariable("http_proxy", Nothing)
            End Try
        End Using
    End Sub

End Class
