Imports System.Net

''' <summary>
''' A work folder laid out as the example program's (UserSettings.xml, Settings.xml and
''' Payrolls.xml), handed to Example.Program, with the DPS stand-in started on a free loopback
''' port over notices the test writes.
''' </summary>
Public Class Work
    Implements IDisposable

    ''' <summary>
    ''' References of payrolls 1, 2 and 3. Payroll 1's entry in Payrolls.xml writes its reference
    ''' without the slash; the other two use these constants as they stand.
    ''' </summary>
    Public Const Weekly As String = "123/AB456"
    Public Const Monthly As String = "475/ZT12345"
    Public Const Refused As String = "999/ZZ999"

    ''' <summary>
    ''' A new folder under the temp path for each Work, so tests share no files; Dispose deletes it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dps" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Notices writes each category's file here, and the server is started over this folder.
    ''' </summary>
    Public ReadOnly Data As String = Path.Combine(Folder, "data")
    Public ReadOnly UserSettings As String = Path.Combine(Folder, "UserSettings.xml")
    Public ReadOnly Port As Integer
    Private ReadOnly Server As HttpListener

    ''' <summary>Payrolls is the number of payrolls: Weekly, Monthly, then Refused.</summary>
    Public Sub New(Optional ByVal DPSMax As Integer = 1000, Optional ByVal Payrolls As Integer = 2,
                   Optional ByVal Format As String = "XML", Optional ByVal MultiPayrollPerFile As String = "0")
        Directory.CreateDirectory(Data)
        ' Binding to port 0 lets the system pick a free loopback port. The port is read, then
        ' released for the server to take.
        Dim L As New Sockets.TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Port = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
        Server = DPSServer.Start(Port, Data)
        ' The format and file mode are written as given, so tests can pass values in any case. The
        ' Server entry points the program at the port just chosen.
        File.WriteAllText(UserSettings, "<HSDRTI><DPS><Format>" & Format & "</Format><MultiPayrollPerFile>" & MultiPayrollPerFile &
                          "</MultiPayrollPerFile><Server>http://127.0.0.1:" & Port & "</Server></DPS></HSDRTI>")
        File.WriteAllText(Path.Combine(Folder, "Settings.xml"), "<HSDRTI><DPSMax>" & DPSMax & "</DPSMax></HSDRTI>")
        Dim P() As String = {"<Payroll Id='1' Name='Weekly' EmpRef='123AB456' User='wk' Password='wkpass' />",
                             "<Payroll Id='2' Name='Monthly' EmpRef='" & Monthly & "' User='mn' Password='mnpass' />",
                             "<Payroll Id='3' Name='Refused' EmpRef='" & Refused & "' User='rf' Password='rfpass' />"}
        ' Only the first Payrolls entries are kept. The default of 2 leaves out the Refused
        ' payroll.
        File.WriteAllText(Path.Combine(Folder, "Payrolls.xml"), "<Payrolls>" & String.Join("", P.Take(Payrolls)) & "</Payrolls>")
        ' Open comes last, after all three settings files exist.
        Example.Program.Open(Folder)
    End Sub

    ''' <summary>Writes the service's notices of one category.</summary>
    Public Sub Notices(ByVal Typ As String, ByVal ParamArray Items() As String)
        ' Each call replaces the category's file, so all of a category's notices must be passed in
        ' one call.
        File.WriteAllText(Path.Combine(Data, Typ & ".xml"), "<Notices>" & String.Join("", Items) & "</Notices>")
    End Sub

    ''' <summary>An RTI generic notification carrying the display items GetDataForSS reads.</summary>
    Public Shared Function Generic(ByVal Seq As Integer, ByVal EmpRef As String) As String
        ' The sequence and reference go into the root's attributes and EmployerRef. The display
        ' items are split between the change's information and action items and a separate
        ' information section, each under its own namespace prefix.
        Return $"<gen:GenericNotification xmlns:gen='urn:gen' xmlns:ch='urn:ch' xmlns:inf='urn:inf' FormType='GEN' IssueDate='2026-05-01' SequenceNumber='{Seq}'>" &
            $"<gen:EmployerRef>{EmpRef}</gen:EmployerRef><gen:EmployerName>Acme</gen:EmployerName><gen:MessageTypeID>41</gen:MessageTypeID>" &
            "<gen:MessageTypeTitle>Late filing</gen:MessageTypeTitle><gen:MessageText>Filed &quot;late&quot;</gen:MessageText><gen:Content><ch:Change>" &
            "<ch:InformationItem><ch:DisplayName>Forename</ch:DisplayName><ch:Value>Ann</ch:Value></ch:InformationItem>" &
            "<ch:InformationItem><ch:DisplayName>Surname</ch:DisplayName><ch:Value>Lee</ch:Value></ch:InformationItem>" &
            "<ch:InformationItem><ch:DisplayName>NINO</ch:DisplayName><ch:Value>AB123456C</ch:Value></ch:InformationItem>" &
            "<ch:ActionItem><ch:DisplayName>Second Forename</ch:DisplayName><ch:Value>Marie</ch:Value></ch:ActionItem>" &
            "<ch:ActionItem><ch:DisplayName>Date of Birth</ch:DisplayName><ch:Value>1980-03-14</ch:Value></ch:ActionItem></ch:Change>" &
            "<inf:Information><inf:InformationItem><inf:DisplayName>Period Ending</inf:DisplayName><inf:Value>2026-04-05</inf:Value></inf:InformationItem>" &
            "</inf:Information></gen:Content></gen:GenericNotification>"
    End Function

    ''' <summary>A notice of a category other than RTI's generic ones, with the fields GetDataForSS reads.</summary>
    Public Shared Function Notice(ByVal Typ As String, ByVal Seq As Integer, ByVal EmpRef As String, Optional ByVal IssueDate As String = "2026-05-01") As String
        ' Head starts with a space and stops after EmployerRef, so each case writes its own
        ' element name in front of it. The default namespace is urn:<Typ>, which is why the tests
        ' select by local-name().
        Dim Head As String = $" xmlns='urn:{Typ}' FormType='{Typ}' IssueDate='{IssueDate}' SequenceNumber='{Seq}' TaxYearEnd='2027'><EmployerRef>{EmpRef}</EmployerRef>"
        ' Two Forename elements; the spreadsheet rows join them into one Forename cell.
        Dim Person As String = "<Name><Title>Ms</Title><Forename>Ann</Forename><Forename>Marie</Forename><Surname>Lee</Surname></Name><NINO>AB123456C</NINO><WorksNumber>W" & Seq & "</WorksNumber>"
        Select Case Typ
            Case "RTI"
                ' RTI uses its own name layout and PayId in place of WorksNumber, so it leaves out
                ' Person.
                Return $"<RTINot{Head}<Name><Ttl>Ms</Ttl><Fore>Ann</Fore><Initials>A</Initials><Sur>Lee</Sur></Name><NINOProvided>AB123456C</NINOProvided><PayId>W{Seq}</PayId><NINOToUse>AB123456D</NINOToUse><MessageID>70</MessageID></RTINot>"
            Case "P9"
                Return $"<CodingNoticeP9{Head}{Person}<EffectiveDate>2026-04-06</EffectiveDate><CodingUpdate><TaxCode TaxRegime='S' Week1Month1Indicator='X'>1257L</TaxCode></CodingUpdate></CodingNoticeP9>"
            Case "P6"
                Return $"<CodingNoticesP6P6B{Head}{Person}<EffectiveDate>2026-04-06</EffectiveDate><CodingUpdate><TaxCode>1100L</TaxCode><TotalPreviousPay>1234.5</TotalPreviousPay><TotalPreviousTax>200</TotalPreviousTax></CodingUpdate></CodingNoticesP6P6B>"
            Case "SL1"
                Return $"<StudentLoanStart{Head}{Person}<LoanStartDate>2026-04-06</LoanStartDate><PlanType>02</PlanType></StudentLoanStart>"
            Case "SL2"
                Return $"<StudentLoanEnd{Head}{Person}<StopDate>2026-04-06</StopDate></StudentLoanEnd>"
            Case "PGL1"
                Return $"<PostgraduateLoanStart{Head}{Person}<LoanStartDate>2026-04-06</LoanStartDate></PostgraduateLoanStart>"
            ' Any other category, PGL2 included, becomes a postgraduate loan stop.
            Case Else
                Return $"<PostgraduateLoanStop{Head}{Person}<LoanStopDate>2026-04-06</LoanStopDate></PostgraduateLoanStop>"
        End Select
    End Function

    ''' <summary>The stored high-water mark of a category for a payroll.</summary>
    Public Function HWM(ByVal Typ As String, ByVal PRID As Integer) As Long
        ' Opens Payrolls.xml afresh on each call, so it reads whatever the forms stored there.
        Return New VELROLIXPayrollData.DataConnection(Path.Combine(Folder, "Payrolls.xml")).HighWaterMark(Typ, PRID)
    End Function

    ''' <summary>An RTIDPS for the payroll's employer reference, signed in.</summary>
    Public Function Session(ByVal EmpRef As String) As RTIDPS
        ' Signs in with payroll 1's user and password whatever EmpRef is passed.
        Dim S As New RTIDPS(UserSettings) With {.Username = "wk", .Password = "wkpass", .EmpRef = EmpRef, .VendorID = "1234"}
        S.Init_RequestToken(True)
        Return S
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The list is copied first because closing a form removes it from OpenForms.
        For Each F As Form In Application.OpenForms.Cast(Of Form)().ToList()
            F.Close()
        Next
        ' The server is stopped before its data folder is deleted.
        Server.Stop()
        Directory.Delete(Folder, True)
    End Sub

End Class

Public Module UI

    ''' <summary>
    ''' Runs Act while answering the modal windows it opens: a message box is closed and its text
    ''' kept, any other modal window goes to Answer. Returns the message box texts in order.
    ''' </summary>
    Public Function Modal(ByVal Act As Action, Optional ByVal Answer As Action(Of Form) = Nothing) As List(Of String)
        Dim Seen As New List(Of String)
        ' A WinForms timer ticks on the UI thread. The modal window's message loop keeps pumping
        ' it, so the handler runs while Act waits in a dialog.
        Dim T As New Timer With {.Interval = 20}
        AddHandler T.Tick, Sub()
                               For Each F As Form In Application.OpenForms.Cast(Of Form)().Where(Function(W) W.Modal).ToList()
                                   ' A window is taken for a message box when it has a private
                                   ' msgbox_text field. Any other modal window goes to Answer, or
                                   ' stays open when there is none.
                                   Dim Msg As Reflection.FieldInfo = F.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                   If Msg IsNot Nothing Then
                                       Seen.Add(CStr(Msg.GetValue(F)))
                                       F.Close()
                                   ElseIf Answer IsNot Nothing Then
                                       ' The timer is paused while Answer runs. Answer may click
                                       ' buttons that open further windows, and ticks must not
                                       ' reenter the handler meanwhile.
                                       T.Stop()
                                       Answer(F)
                                       T.Start()
                                   End If
                               Next
                           End Sub
        ' An exception in a window's handler, Answer's included, fails the test instead of
        ' leaving Mono's exception window open.
        Dim Thrown As Exception = Nothing
        ' Keeps only the first exception; later ones are dropped.
        Dim Catcher As Threading.ThreadExceptionEventHandler = Sub(sender, e) Thrown = If(Thrown, e.Exception)
        AddHandler Application.ThreadException, Catcher
        T.Start()
        Try
            Act()
        Finally
            ' The cleanup is in Finally, so a failing Act leaves no timer or handler behind for
            ' the next test.
            T.Stop()
            T.Dispose()
            RemoveHandler Application.ThreadException, Catcher
        End Try
        ' Raised only after cleanup, wrapping the first handler exception.
        If Thrown IsNot Nothing Then Throw New Exception("A window's handler failed", Thrown)
        Return Seen
    End Function

    ''' <summary>The open non-modal windows whose title is this file, as the XML viewer stand-in names them.</summary>
    Public Function Viewers(ByVal FileName As String) As Integer
        ' Counts by exact title, so tests pass the full saved path.
        Return Application.OpenForms.Cast(Of Form)().Count(Function(F) F.Text = FileName)
    End Function

End Module
