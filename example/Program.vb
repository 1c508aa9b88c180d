' The calling payroll program's part and no more: it hands the Notifications dialog, or with
' "export" the Export Notifications dialog, its folders, settings files, payroll data and
' handlers. Everything lives in one work folder: UserSettings.xml, Settings.xml and Payrolls.xml,
' the notice folders under Notices/ and the exports under Exports/.
Imports System.IO
Imports BRANOLIN
Imports VELROLIXPayrollData

Public Module Program

    Private Work As String
    Private DataCon As DataConnection

    <STAThread>
    Public Sub Main(ByVal Args() As String)
        Application.EnableVisualStyles()
        Open(AppDomain.CurrentDomain.BaseDirectory)
        If Args.Length > 0 AndAlso Args(0) = "export" Then
            Application.Run(NewExport())
        Else
            Application.Run(NewNotifications())
        End If
    End Sub

    Public Sub Open(ByVal WorkFolder As String)
        Work = WorkFolder
        DataCon = New DataConnection(Path.Combine(Work, "Payrolls.xml"))
    End Sub

    Public Function NewNotifications() As frmDPS
        Dim F As New frmDPS
        HandIn(F)
        F._DataCon = DataCon
        F.DPSNextFileName = AddressOf NextNoticeFile
        F.MoveDPS = AddressOf KeepNoticeFiles
        Return F
    End Function

    Public Function NewExport() As frmDPSExp
        Dim F As New frmDPSExp
        HandIn(F)
        F.DataCon = DataCon
        F.DPSNextFileName = AddressOf NextFile
        F.CSVDateFormat = "DD/MM/YYYY"
        F.DefPath = Directory.CreateDirectory(Path.Combine(Work, "Exports")).FullName
        Return F
    End Function

    ''' <summary>What both dialogs read, under the same names.</summary>
    Private Sub HandIn(ByVal F As Object)
        F.RTINOTFolder = NoticeFolder("RTINOT")
        F.P9NOTFolder = NoticeFolder("P9NOT")
        F.P6NOTFolder = NoticeFolder("P6NOT")
        F.SL1NOTFolder = NoticeFolder("SL1NOT")
        F.SL2NOTFolder = NoticeFolder("SL2NOT")
        F.PGL1NOTFolder = NoticeFolder("PGL1NOT")
        F.PGL2NOTFolder = NoticeFolder("PGL2NOT")
        F.ARNOTFolder = NoticeFolder("ARNOT")
        F.NOTNOTFolder = NoticeFolder("NOTNOT")
        F.SettingsFile = Path.Combine(Work, "UserSettings.xml")
        F.AppSettingsFile = Path.Combine(Work, "Settings.xml")
        F.AdvSettings = New VELROLIXAdvancedSettings.AdvSettings With {.UserSettingsFile = F.SettingsFile}
        F.SERVSTAT = "0"
        F.VENDORID = "1234"
        F.MenuForm = New Form
        F.ValidateFolder = New ValidateFolder(AddressOf FolderExists)
        F.LoadPRDataForDPS = New LoadPRDataForDPS(AddressOf LoadPayroll)
    End Sub

    ''' <summary>The folder for a type such as "P9NOT", made if missing, ending in a separator.</summary>
    Private Function NoticeFolder(ByVal FolderType As String) As String
        Return Directory.CreateDirectory(Path.Combine(Work, "Notices", FolderType)).FullName & Path.DirectorySeparatorChar
    End Function

    Private Function FolderExists(ByVal FolderType As String, ByVal Caption As String) As Boolean
        If Directory.Exists(Path.Combine(Work, "Notices", FolderType)) Then Return True
        MsgBox("The folder for " & FolderType & " notices is missing.", MsgBoxStyle.Exclamation, Caption)
        Return False
    End Function

    Private Sub LoadPayroll(ByVal PRID As Integer, ByRef UserName As String, ByRef Password As String, ByRef TaxRef As String, ByRef HWM As Integer, ByVal Typ As String)
        Dim Doc As New XmlDocument
        Doc.Load(Path.Combine(Work, "Payrolls.xml"))
        Dim P As XmlElement = CType(Doc.SelectSingleNode("Payrolls/Payroll[@Id='" & PRID & "']"), XmlElement)
        UserName = P.GetAttribute("User")
        Password = P.GetAttribute("Password")
        TaxRef = P.GetAttribute("EmpRef")
        If Typ <> "" Then HWM = CInt(DataCon.HighWaterMark(Typ, PRID))
    End Sub

    Private Function NextNoticeFile(ByVal FolderType As String, ByVal PayrollName As String, ByVal PR As String) As String
        Return NextFile(NoticeFolder(FolderType), Left(FolderType, Len(FolderType) - 3), PayrollName.Replace(" ", ""), "xml", "")
    End Function

    ''' <summary>Typ_Ref_date-time.Ext in Fldr, numbered on where that name is taken.</summary>
    Private Function NextFile(ByVal Fldr As String, ByVal Typ As String, ByVal Ref As String, ByVal Ext As String, ByVal Suffix As String) As String
        Dim Stem As String = Path.Combine(Fldr, Typ & If(Ref <> "", "_" & Ref, "") & "_" & Format(Now, "yyyyMMdd_HHmmss") & Suffix)
        Dim RetVal As String = Stem & "." & Ext
        Dim N As Integer = 1
        Do While File.Exists(RetVal)
            N += 1
            RetVal = Stem & "_" & N & "." & Ext
        Loop
        Return RetVal
    End Function

    ''' <summary>Notice files stay where they are written.</summary>
    Private Sub KeepNoticeFiles(ByVal Typ As String)
    End Sub

End Module
