' Stand-in for HMRC's DPS and DPS-authentication SOAP services, which can't be had here. It
' answers the four operations of src/Reference.vb on loopback from a folder holding one file per
' category (RTI.xml, P9.xml, ...), each notice an element in its own namespace with a
' SequenceNumber and an IssueDate attribute and an EmployerRef child. Sign-in is a plain stand-in:
' any non-empty user name and password get a fresh token.
' Usage: DPSServer.exe PORT DATAFOLDER
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text

Public Module DPSServer

    Private Const SoapNS As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const DpsNS As String = "https://tpvs.hmrc.gov.uk/dps"
    Private Const AuthNS As String = "https://tpvs.hmrc.gov.uk/dpsauthentication"
    Private Const WrapperNS As String = "http://www.govtalk.gov.uk/taxation/DPSwrapper/1"

    Public Sub Main(ByVal Args() As String)
        Start(CInt(Args(0)), Args(1))
        Console.WriteLine("DPS stand-in listening on http://127.0.0.1:" & Args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts answering on a background thread; Stop the listener to end.</summary>
    Public Function Start(ByVal Port As Integer, ByVal DataFolder As String) As HttpListener
        Dim L As New HttpListener
        L.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        L.Start()
        Dim T As New Threading.Thread(Sub() Serve(L, DataFolder)) With {.IsBackground = True}
        T.Start()
        Return L
    End Function

    Private Sub Serve(ByVal L As HttpListener, ByVal DataFolder As String)
        Do
            Dim C As HttpListenerContext
            Try
                C = L.GetContext()
            Catch
                Exit Do
            End Try
            Dim Status As Integer = 200
            Dim Body As String
            Try
                Dim Req As New XmlDocument
                Req.Load(C.Request.InputStream)
                Body = Answer(Req, DataFolder)
            Catch ex As Exception
                Status = 500
                Body = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            End Try
            Dim Bytes() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & SoapNS & """><soap:Body>" & Body & "</soap:Body></soap:Envelope>")
            C.Response.StatusCode = Status
            C.Response.ContentType = "text/xml; charset=utf-8"
            C.Response.ContentLength64 = Bytes.Length
            C.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            C.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal Req As XmlDocument, ByVal DataFolder As String) As String
        Dim Op As XmlElement = Nothing
        For Each N As XmlNode In Req.GetElementsByTagName("Body", SoapNS)(0).ChildNodes
            If TypeOf N Is XmlElement Then Op = CType(N, XmlElement) : Exit For
        Next
        If Op.LocalName = "DPSrequestToken" Then
            If Arg(Req.DocumentElement, "Username") = "" Or Arg(Req.DocumentElement, "Password") = "" Then
                Throw New Exception("Authentication failed: a user name and a password are needed")
            End If
            Return Result(Op.LocalName, AuthNS, Guid.NewGuid().ToString("N"))
        End If

        ' Unlike the real DPS service, which needs the security token that DPSrequestToken hands
        ' out, these operations never read any token, so query, date2index and retrieve answer
        ' without a sign-in. An employer reference is let through only when some category file in
        ' the data folder holds at least one notice for it. A reference with no notices anywhere
        ' gets the "Unauthorised" fault.
        Dim Entity As String = Arg(Op, "entity")
        Dim DataType As String = Arg(Op, "dataType")
        If Not Directory.GetFiles(DataFolder, "*.xml").Any(Function(F) Notices(F, Entity).Any()) Then
            Throw New Exception("Unauthorised for EmpRef " & Entity)
        End If
        Dim All As List(Of XmlElement) = Notices(Path.Combine(DataFolder, DataType & ".xml"), Entity)

        Select Case Op.LocalName
            Case "DPSquery"
                Dim Got As Long = CLng(Val(Arg(Op, "got")))
                Return Result(Op.LocalName, DpsNS, CStr(All.Where(Function(N) Seq(N) > Got).Count()))
            Case "DPSdate2index"
                Dim From As Date = XmlConvert.ToDateTime(Arg(Op, "date"), XmlDateTimeSerializationMode.Unspecified)
                Dim Before = All.Where(Function(N) CDate(N.GetAttribute("IssueDate")) < From)
                Return Result(Op.LocalName, DpsNS, CStr(If(Before.Any(), Before.Max(Function(N) Seq(N)), 0)))
            Case "DPSretrieve"
                Dim Got As Long = CLng(Val(Arg(Op, "got")))
                Dim Above As List(Of XmlElement) = All.Where(Function(N) Seq(N) > Got).ToList()
                Dim Batch As List(Of XmlElement) = Above.Take(CInt(Val(Arg(Op, "nItems")))).ToList()
                Dim SB As New StringBuilder
                SB.Append("<DPSretrieveResponse xmlns=""" & DpsNS & """><DPSdata xmlns=""" & WrapperNS & """><DPSheader>")
                SB.Append(Field("Service", Arg(Op, "service"))).Append(Field("EntityType", Arg(Op, "entityType")))
                SB.Append(Field("Entity", Entity)).Append(Field("DataType", DataType))
                SB.Append(Field("Got", CStr(Got))).Append(Field("NItems", Arg(Op, "nItems")))
                SB.Append(Field("VendorID", Arg(Op, "vendorID")))
                SB.Append(Field("MoreData", If(Above.Count > Batch.Count, "true", "false")))
                SB.Append(Field("HighWaterMark", CStr(If(Batch.Any(), Seq(Batch.Last()), Got))))
                SB.Append(Field("NItemsReturned", CStr(Batch.Count)))
                SB.Append(Field("Timestamp", XmlConvert.ToString(Now, XmlDateTimeSerializationMode.Local)))
                SB.Append("</DPSheader>")
                For Each N As XmlElement In Batch
                    SB.Append(N.OuterXml)
                Next
                Return SB.Append("</DPSdata></DPSretrieveResponse>").ToString()
        End Select
        Throw New Exception("Unknown operation " & Op.LocalName)
    End Function

    ''' <summary>The notices in one category file for one employer reference, by sequence number.</summary>
    Private Function Notices(ByVal FileName As String, ByVal Entity As String) As List(Of XmlElement)
        Dim RetVal As New List(Of XmlElement)
        If Not File.Exists(FileName) Then Return RetVal
        Dim Doc As New XmlDocument
        Doc.Load(FileName)
        For Each N As XmlNode In Doc.DocumentElement.ChildNodes
            If TypeOf N Is XmlElement AndAlso Arg(CType(N, XmlElement), "EmployerRef") = Entity Then RetVal.Add(CType(N, XmlElement))
        Next
        Return RetVal.OrderBy(Function(N) Seq(N)).ToList()
    End Function

    Private Function Seq(ByVal N As XmlElement) As Long
        Return CLng(N.GetAttribute("SequenceNumber"))
    End Function

    ''' <summary>The text of the first element of that local name under E, whatever its namespace.</summary>
    Private Function Arg(ByVal E As XmlElement, ByVal Name As String) As String
        Dim N As XmlNode = E.SelectSingleNode(".//*[local-name()='" & Name & "']")
        If N Is Nothing Then Return ""
        Return N.InnerText
    End Function

    Private Function Field(ByVal Name As String, ByVal Value As String) As String
        Return "<" & Name & ">" & SecurityElement.Escape(Value) & "</" & Name & ">"
    End Function

    Private Function Result(ByVal Op As String, ByVal NS As String, ByVal Value As String) As String
        Return "<" & Op & "Response xmlns=""" & NS & """><" & Op & "Result>" & SecurityElement.Escape(Value) & "</" & Op & "Result></" & Op & "Response>"
    End Function

End Module
