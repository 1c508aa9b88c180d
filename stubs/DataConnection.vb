' Stand-in for the maker's payroll data layer. It reads the payrolls from a small XML file
' (Payrolls.xml beside this file is a sample) and writes the high-water marks back to it.
Imports Microsoft.VisualBasic.Compatibility.VB6

Namespace VELROLIXPayrollData

    Public Class DataConnection

        Private ReadOnly m_File As String

        Public Sub New(ByVal PayrollFile As String)
            m_File = PayrollFile
        End Sub

        Private Function Payrolls() As XmlDocument
            Dim Doc As New XmlDocument
            Doc.Load(m_File)
            Return Doc
        End Function

        ''' <summary>Fills the combo with the payroll names, each carrying its id.</summary>
        Public Sub PopulatePRCB(ByVal Cbo As ComboBox, ByVal ClearFirst As Boolean)
            If ClearFirst Then Cbo.Items.Clear()
            For Each P As XmlElement In Payrolls().SelectNodes("Payrolls/Payroll")
                SetItemData(Cbo, Cbo.Items.Add(P.GetAttribute("Name")), CInt(P.GetAttribute("Id")))
            Next
        End Sub

        ''' <summary>Payroll names and their ids. The one caller passes Nothing, so Cbo is not read.</summary>
        Public Function PopulatePRList(ByVal Cbo As ComboBox) As Dictionary(Of String, String)
            Dim RetVal As New Dictionary(Of String, String)
            For Each P As XmlElement In Payrolls().SelectNodes("Payrolls/Payroll")
                RetVal(P.GetAttribute("Name")) = P.GetAttribute("Id")
            Next
            Return RetVal
        End Function

        Public Property HighWaterMark(ByVal Typ As String, ByVal PRID As Integer) As Long
            Get
                Dim N As XmlNode = Payrolls().SelectSingleNode("Payrolls/Payroll[@Id='" & PRID & "']/HWM[@Type='" & Typ & "']")
                If N Is Nothing Then Return 0
                Return CLng(Val(N.InnerText))
            End Get
            Set(ByVal Value As Long)
                Dim Doc As XmlDocument = Payrolls()
                Dim P As XmlElement = CType(Doc.SelectSingleNode("Payrolls/Payroll[@Id='" & PRID & "']"), XmlElement)
                Dim N As XmlElement = CType(P.SelectSingleNode("HWM[@Type='" & Typ & "']"), XmlElement)
                If N Is Nothing Then
                    N = CType(P.AppendChild(Doc.CreateElement("HWM")), XmlElement)
                    N.SetAttribute("Type", Typ)
                End If
                N.InnerText = CStr(Value)
                Doc.Save(m_File)
            End Set
        End Property

    End Class

End Namespace
