Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' One DPS session for one employer reference: a token from the authentication service, then
''' counts and retrievals of one category at a time. The optional HSDRTI/DPS/Server node of the
''' user settings file (e.g. "http://127.0.0.1:8085") replaces the scheme and host of both
''' clients' built-in addresses.
''' </summary>
Public Class RTIDPS

    Private Const DPSVersion As Integer = 1
    Private Const DPSService As String = "PAYE"
    Private Const DPSEntityType As String = "EmpRef"
    Private Const WrapperNS As String = "http://www.govtalk.gov.uk/taxation/DPSwrapper/1"

    Private ReadOnly m_USF As String
    Private m_DPS As dps

    Public IsTest As Boolean
    Public Username As String
    Public Password As String
    Public EmpRef As String
    Public VendorID As String
    Public PrevHWMK As String = "0"
    Public SecToken As String = ""

    Public Sub New(ByVal UserSettingsFile As String)
        m_USF = UserSettingsFile
    End Sub

    ''' <summary>
    ''' Quiet is set by the batch export; otherwise the reason for a missing token is shown.
    ''' </summary>
    Public Sub Init_RequestToken(ByVal Quiet As Boolean)
        SecToken = ""
        Try
            Dim Auth As New dpsauthentication(IsTest, m_USF)
            Auth.Url = ServerUrl(Auth.Url)
            Auth.AuthHdr = New AuthHdr With {.Username = Username, .Password = Password}
            SecToken = Auth.DPSrequestToken(DPSVersion, VendorID)
        Catch ex As Exception
            If Not Quiet Then MsgBox("No DPS security token was given: " & ex.Message, MsgBoxStyle.Exclamation, "   Notifications")
        End Try
    End Sub

    ''' <summary>The number of notices of this category above PrevHWMK.</summary>
    Public Function Query(ByVal DataType As String) As Long
        Return Client().DPSquery(DPSVersion, VendorID, DPSService, DPSEntityType, EmpRef, DataType, PrevHWMK)
    End Function

    ''' <summary>
    ''' At most NItems notices above PrevHWMK, as the text of a DPSretrieveResponse element
    ''' holding the DPSdata, with no XML declaration.
    ''' </summary>
    Public Function Retrieve(ByVal DataType As String, ByVal NItems As String) As String
        Dim Data As DPSdata = Client().DPSretrieve(DPSVersion, VendorID, DPSService, DPSEntityType, EmpRef, DataType, PrevHWMK, NItems)
        Dim Ser As New XmlSerializer(GetType(DPSdata), New XmlRootAttribute("DPSdata") With {.Namespace = WrapperNS})
        Dim NS As New XmlSerializerNamespaces
        NS.Add("", WrapperNS)
        Dim SW As New StringWriter
        Using XW As XmlWriter = XmlWriter.Create(SW, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            Ser.Serialize(XW, Data, NS)
        End Using
        Return "<DPSretrieveResponse>" & SW.ToString() & "</DPSretrieveResponse>"
    End Function

    ''' <summary>The dps client, made on first use.</summary>
    Private Function Client() As dps
        If m_DPS Is Nothing Then
            m_DPS = New dps(IsTest, m_USF)
            m_DPS.Url = ServerUrl(m_DPS.Url)
        End If
        Return m_DPS
    End Function

    Private Function ServerUrl(ByVal Url As String) As String
        If Not File.Exists(m_USF) Then Return Url
        Dim Doc As New XmlDocument
        Doc.Load(m_USF)
        Dim N As XmlNode = Doc.SelectSingleNode("HSDRTI/DPS/Server")
        If N Is Nothing OrElse N.InnerText.Trim() = "" Then Return Url
        Return New Uri(New Uri(N.InnerText.Trim()), New Uri(Url).PathAndQuery).ToString()
    End Function

End Class
