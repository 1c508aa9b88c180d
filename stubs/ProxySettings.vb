' Stand-in for the maker's proxy settings assembly. The choice and the application's address
' are read from the user settings file (HSDRTI/Proxy/Option and HSDRTI/Proxy/Address); the
' machine's proxy is the one the environment names in http_proxy.
Namespace VELROLIXProxySet

    Public Class Settings

        Public Enum ProxyOptions
            NoProxy
            PCProxy
            AppPCProxy
        End Enum

        Public Shared Function ProxyOption(ByVal USF As String) As ProxyOptions
            Dim S As String = Setting(USF, "HSDRTI/Proxy/Option")
            If S = "" Then Return ProxyOptions.NoProxy
            Return CType([Enum].Parse(GetType(ProxyOptions), S, True), ProxyOptions)
        End Function

        Public Shared ReadOnly Property PCProxy As String
            Get
                Return Environment.GetEnvironmentVariable("http_proxy")
            End Get
        End Property

        Public Shared Function AppPCProxy(ByVal USF As String) As String
            Return Setting(USF, "HSDRTI/Proxy/Address")
        End Function

        Private Shared Function Setting(ByVal USF As String, ByVal Path As String) As String
            If Not IO.File.Exists(USF) Then Return ""
            Dim Doc As New XmlDocument
            Doc.Load(USF)
            Dim N As XmlNode = Doc.SelectSingleNode(Path)
            If N Is Nothing Then Return ""
            Return N.InnerText.Trim()
        End Function

    End Class

End Namespace
