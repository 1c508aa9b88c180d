' Exports notification messages for every payroll into XML, CSV or Excel files, with one notice
' category picked per run in a list that behaves like a radio group. The export button loads the
' payroll list, and Process runs once for each payroll: it gets a security token, asks how many
' messages are waiting, then fetches batches until none are left. SaveFile writes the gathered
' batches to a file, and SaveErr writes an error document in the same place when something fails.
' The chosen format and the file-per-payroll choice are read from an XML user settings file when
' the form loads and written back when it closes. Several public properties pass straight through
' to shared fields on DPSFunctions, so setting them changes what DPSFunctions uses.
#Region "Imported Namespaces"

Imports System.Xml
Imports VELROLIXPayrollData
Imports System.Windows.Forms

#End Region

Public Class frmDPSExp

    #Region "Print Run Related"

    ''' <summary>
    ''' Re-entrancy guard for the list handlers: checking or unchecking items in code raises
    ''' ItemCheck and selection events again, and this flag makes those nested events return at
    ''' once.
    ''' </summary>
    Dim ItemProc As Boolean

    ''' <summary>
    ''' Data layer used to load the payroll list and to store each payroll's high-water mark after
    ''' its messages are saved.
    ''' </summary>
    Public DataCon As DataConnection

    Public AdvSettings As VELROLIXAdvancedSettings.AdvSettings

    Protected m_SettingsFile As String

    Protected m_AppSettingsFile As String

    Protected MaxRexPerFile As Long

    ''' <summary>
    ''' Folder for each notice category, returned by FolderPath for whichever category is checked.
    ''' </summary>
    Public RTINOTFolder As String
    Public P9NOTFolder As String
    Public P6NOTFolder As String
    Public SL1NOTFolder As String
    Public SL2NOTFolder As String
    Public PGL1NOTFolder As String
    Public PGL2NOTFolder As String
    Public ARNOTFolder As String
    Public NOTNOTFolder As String
    ''' <summary>
    ''' Parsed with SToB in Process to set the test flag on each RTIDPS session.
    ''' </summary>
    Public SERVSTAT As String
    Public VENDORID As String

    Public TaxCodeUpd As TaxCodesUpd
    Public ValidateFolder As ValidateFolder
    ''' <summary>
    ''' Delegate that Process calls to fill in the user name, password, employer reference and
    ''' stored high-water mark for one payroll.
    ''' </summary>
    Public LoadPRDataForDPS As LoadPRDataForDPS
    Public AutosetPR As Int32 = -1

    #End Region

    Public Property SettingsFile() As String
        Get
            Return m_SettingsFile
        End Get
        Set(ByVal Value As String)
            m_SettingsFile = Value
        End Set
    End Property

    Public Property AppSettingsFile() As String
        Get
            Return m_AppSettingsFile
        End Get
        Set(ByVal Value As String)
            m_AppSettingsFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads or writes the inner text of the node at XPath N in the settings file. The file is
    ''' reloaded on every access. The getter returns "" when the file is missing or the node is
    ''' absent. The setter needs the file to exist, builds any missing path through GetNode, and
    ''' saves at once.
    ''' </summary>
    Private Property UserSettings(ByVal N As String) As String
        Get
            Dim UserSettingsXML As XmlDocument
            Dim Val As String = ""
            Dim XNode As XmlNode

            If Dir(m_SettingsFile) <> "" Then
                UserSettingsXML = New XmlDocument
                UserSettingsXML.Load(m_SettingsFile)
                XNode = UserSettingsXML.SelectSingleNode(N)
                If XNode IsNot Nothing Then Val = XNode.InnerText
                XNode = Nothing
            End If


            Return Val
        End Get
        Set(ByVal Value As String)
            Dim UserSettingsXML As New XmlDocument
            UserSettingsXML.Load(m_SettingsFile)
            GetNode(UserSettingsXML, N).InnerText = Value
            UserSettingsXML.Save(m_SettingsFile)
            UserSettingsXML = Nothing
        End Set
    End Property

    Private Property Format() As String
        Get
            Format = UserSettings("HSDRTI/DPS/Format")
        End Get
        Set(ByVal Value As String)
            UserSettings("HSDRTI/DPS/Format") = Value
        End Set
    End Property

    Private Property MultiPayrollPerFile() As String
        Get
            MultiPayrollPerFile = UserSettings("HSDRTI/DPS/MultiPayrollPerFile")
        End Get
        Set(ByVal Value As String)
            UserSettings("HSDRTI/DPS/MultiPayrollPerFile") = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the folder text box. A trailing backslash is dropped only when the value is
    ''' longer than three characters, so "D:\Out\" becomes "D:\Out" while a drive root such as "C:\"
    ''' stays as it is.
    ''' </summary>
    Property DefPath() As String
        Get
            DefPath = Folder.Text
        End Get
        Set(ByVal Value As String)
            If Value <> "" Then
                If Value.Length > 3 Then
                    If Value.EndsWith("\") Then Value = Mid(Value, 1, Value.Length - 1)
                End If
            End If
            Folder.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' This property and the four after it store nothing on the form; they read and write shared
    ''' fields on DPSFunctions.
    ''' </summary>
    Property DPSNextFileName() As DPSNextFileNameA
        Get
            DPSNextFileName = DPSFunctions.DPSNextFileNameA
        End Get
        Set(ByVal Value As DPSNextFileNameA)
            DPSFunctions.DPSNextFileNameA = Value
        End Set
    End Property

    Property MoveDPS() As MoveDPSA
        Get
            MoveDPS = DPSFunctions.MoveDPSA
        End Get
        Set(ByVal Value As MoveDPSA)
            DPSFunctions.MoveDPSA = Value
        End Set
    End Property

    Property TestMode() As Boolean
        Get
            TestMode = DPSFunctions.TestMode
        End Get
        Set(ByVal Value As Boolean)
            DPSFunctions.TestMode = Value
        End Set
    End Property

    Property CSVDateFormat() As String
        Get
            CSVDateFormat = DPSFunctions.CSVDateFormat
        End Get
        Set(ByVal Value As String)
            DPSFunctions.CSVDateFormat = Value
        End Set
    End Property

    Property MenuForm() As System.Windows.Forms.Form 
        Get
            MenuForm = DPSFunctions.PRMenu
        End Get
        Set(ByVal Value As System.Windows.Forms.Form)
            DPSFunctions.PRMenu = Value
        End Set
    End Property

    Private ReadOnly Property optRTI() As Boolean
        Get
            Return lvCats.Items("RTI").Checked
        End Get
    End Property

    Private ReadOnly Property optP9() As Boolean
        Get
            Return lvCats.Items("P9").Checked
        End Get
    End Property

    Private ReadOnly Property optP6() As Boolean
        Get
            Return lvCats.Items("P6").Checked
        End Get
    End Property

    Private ReadOnly Property optSL1() As Boolean
        Get
            Return lvCats.Items("SL1").Checked
        End Get
    End Property

    Private ReadOnly Property optSL2() As Boolean
        Get
            Return lvCats.Items("SL2").Checked
        End Get
    End Property

    Private ReadOnly Property optPGL1() As Boolean
        Get
            Return lvCats.Items("PGL1").Checked
        End Get
    End Property

    Private ReadOnly Property optPGL2() As Boolean
        Get
            Return lvCats.Items("PGL2").Checked
        End Get
    End Property

    ''' <summary>
    ''' The Load handler inserts no item keyed "AR", so the lookup gives Nothing and reading Checked
    ''' throws; the Catch turns that into False.
    ''' </summary>
    Private ReadOnly Property optAR() As Boolean
        Get
            Try
                Return lvCats.Items("AR").Checked
            Catch Ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Like optAR, the "NOT" key is not inserted in Load, so the exception path returns False.
    ''' </summary>
    Private ReadOnly Property optNOT() As Boolean
        Get
            Try
                Return lvCats.Items("NOT").Checked
            Catch Ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True only when exactly one category is checked, whether there are zero or several.
    ''' </summary>
    Private ReadOnly Property IsChecked() As Boolean
        Get
            Dim I, Cnt As Integer
            Cnt = 0

            For I = 0 To lvCats.Items.Count - 1
                If lvCats.Items(I).Checked Then Cnt = Cnt + 1
            Next I

            Return Cnt = 1
        End Get
    End Property

    ''' <summary>
    ''' Checks categories in a fixed order and the first checked one wins; returns "" when none is
    ''' checked.
    ''' </summary>
    Private ReadOnly Property NotType() As String
        Get
            If optRTI Then
                Return "RTI"
            ElseIf optP9 Then
                Return "P9"
            ElseIf optP6 Then
                Return "P6"
            ElseIf optSL1 Then
                Return "SL1"
            ElseIf optSL2 Then
                Return "SL2"
            ElseIf optPGL1 Then
                Return "PGL1"
            ElseIf optPGL2 Then
                Return "PGL2"
            ElseIf optAR Then
                Return "AR"
            ElseIf optNOT Then
                Return "NOT"
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same order as NotType to pick that category's folder field, or "" when nothing is
    ''' checked.
    ''' </summary>
    Private ReadOnly Property FolderPath() As String
        Get
            If optRTI Then
                Return RTINOTFolder
            ElseIf optP9() Then
                Return P9NOTFolder
            ElseIf optP6() Then
                Return P6NOTFolder
            ElseIf optSL1 Then
                Return SL1NOTFolder
            ElseIf optSL2 Then
                Return SL2NOTFolder
            ElseIf optPGL1 Then
                Return PGL1NOTFolder
            ElseIf optPGL2 Then
                Return PGL2NOTFolder
            ElseIf optAR Then
                Return ARNOTFolder
            ElseIf optNOT Then
                Return NOTNOTFolder
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives the category key with "NOT" added, for example "P9NOT", or stays "" when nothing is
    ''' checked.
    ''' </summary>
    Private ReadOnly Property FolderType() As String
        Get
            FolderType = ""
            If optRTI Then
                FolderType = "RTINOT"
            ElseIf optP9() Then
                FolderType = "P9NOT"
            ElseIf optP6() Then
                FolderType = "P6NOT"
            ElseIf optSL1 Then
                FolderType = "SL1NOT"
            ElseIf optSL2 Then
                FolderType = "SL2NOT"
            ElseIf optPGL1 Then
                FolderType = "PGL1NOT"
            ElseIf optPGL2 Then
                FolderType = "PGL2NOT"
            ElseIf optAR Then
                FolderType = "ARNOT"
            ElseIf optNOT Then
                FolderType = "NOTNOT"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Record count per category. With no category checked, no branch returns, so the result is the
    ''' Integer default of 0.
    ''' </summary>
    Private ReadOnly Property NumOfRec() As Integer
        Get
            If optRTI Then
                Return 500
            ElseIf optP9 Then
                Return 1500
            ElseIf optP6 Then
                Return 1500
            ElseIf optSL1 Then
                Return 2000
            ElseIf optSL2 Then
                Return 2000
            ElseIf optPGL1 Then
                Return 2000
            ElseIf optPGL2 Then
                Return 2000
            ElseIf optAR Then
                Return 600
            ElseIf optNOT Then
                Return 500
            End If
        End Get
    End Property

    Private Sub CancelBtn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the format and the file-per-payroll choice when the form closes. If no format button
    ''' is checked, "" is saved. The second setting is stored inverted: a checked chkOFPP is written
    ''' as "0".
    ''' </summary>
    Private Sub frmDPSExp_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Dim Frmt As String
        Frmt = ""
        If optXML.Checked = True Then Frmt = "XML"
        If optCSV.Checked = True Then Frmt = "CSV"
        If optExcel.Checked = True Then Frmt = "XLS"
        Format = Frmt
        MultiPayrollPerFile = CStr(IIf(chkOFPP.Checked = True, "0", "1"))
    End Sub

    Private Sub frmDPSExp_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Undoes the inversion used when the form closes, so a stored "0" gives a checked box.
        chkOFPP.Checked = Not LiteFunctions.SToB(MultiPayrollPerFile)
        ' Only these seven keys are inserted; the option properties and the radio-like handlers
        ' find items by these keys.
        lvCats.Items.Insert(0, "RTI", "RTI Notices", "")
        lvCats.Items.Insert(1, "P9", "Tax Code Notices(P9)", "")
        lvCats.Items.Insert(2, "P6", "Tax Code Notices(P6/P6B)", "")
        lvCats.Items.Insert(3, "SL1", "Student Loan Start Notices(SL1)", "")
        lvCats.Items.Insert(4, "SL2", "Student Loan End Notices(SL2)", "")
        lvCats.Items.Insert(5, "PGL1", "Postgraduate Loan Start Notices(PGL1)", "")
        lvCats.Items.Insert(6, "PGL2", "Postgraduate Loan End Notices(PGL2)", "")
        ' The stored format is matched without regard to case. An unknown or empty value leaves
        ' all three buttons unchecked, so the export refuses to run until one is picked.
        Select Case UCase(Format)
            Case "XML"
                optXML.Checked = True
                optExcel.Checked = False
                optCSV.Checked = False
            Case "XLS"
                optXML.Checked = False
                optExcel.Checked = True
                optCSV.Checked = False
            Case "CSV"
                optXML.Checked = False
                optExcel.Checked = False
                optCSV.Checked = True
            Case Else
                optXML.Checked = False
                optExcel.Checked = False
                optCSV.Checked = False
        End Select
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the item's state changes, so NewValue gives the state it is about to
    ''' take. When an item is being checked, every other item is unchecked, which keeps at most one
    ''' item checked. The guard stops those code-driven unchecks from running this handler again.
    ''' </summary>
    Private Sub lvCats_ItemCheck(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ItemCheckEventArgs) Handles lvCats.ItemCheck
        Dim ClickLvItem As ListViewItem
        Dim I As Integer
        ClickLvItem = lvCats.Items(eventArgs.Index)
        If ItemProc Then Exit Sub
        ItemProc = True
        ClickLvItem.Selected = True
        If eventArgs.NewValue = CheckState.Checked Then
            For I = 0 To lvCats.Items.Count - 1
                If lvCats.Items(I).Name <> ClickLvItem.Name Then lvCats.Items(I).Checked = False
            Next I
        End If
        ItemProc = False
    End Sub

    ''' <summary>
    ''' Selecting an item toggles its check box, so clicking the label has the same effect as
    ''' clicking the box. Deselection events are ignored. ItemProc also stops the ItemCheck handler
    ''' from acting on the toggle made here, so this handler unchecks the others itself.
    ''' </summary>
    Private Sub lvCats_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvCats.ItemSelectionChanged
        Dim I As Integer
        If ItemProc Or Not e.IsSelected Then Exit Sub
        ItemProc = True
        e.Item.Checked = Not e.Item.Checked
        If e.Item.Checked Then
            For I = 0 To lvCats.Items.Count - 1
                If lvCats.Items(I).Name <> e.Item.Name Then lvCats.Items(I).Checked = False
            Next I
        End If
        ItemProc = False
    End Sub

    ''' <summary>
    ''' Same toggle-and-clear logic as the selection handler, taking the item directly instead of
    ''' from event arguments.
    ''' </summary>
    Private Sub lvCats_ItemClick(ByVal Item As ListViewItem)
        Dim I As Integer
        If ItemProc Then Exit Sub
        ItemProc = True
        Item.Checked = Not Item.Checked
        If Item.Checked Then
            For I = 0 To lvCats.Items.Count - 1
                If lvCats.Items(I).Name <> Item.Name Then lvCats.Items(I).Checked = False
            Next I
        End If
        ItemProc = False
    End Sub

    ''' <summary>
    ''' Retrieves all pending messages of type NT for one payroll and writes them in format FT. It
    ''' returns the last file name written. It returns Nothing when no token is issued, no messages
    ''' are waiting or an error occurs; the caller treats that the same as "" and does not count the
    ''' payroll. NoM returns the message count and FileToUse carries the open file between calls.
    ''' NoL is passed on to the save routines.
    ''' </summary>
    Private Function Process(ByVal prID As Integer, ByVal NT As String, ByRef NoM As Long, ByVal FT As String, ByRef FileToUse As String, ByRef NoL As Long) As String
        Dim TR As String
        Dim UNAME, PSW, PN As String
        Dim XStr As String
        Dim FNm As String
        Dim more As Boolean
        Dim hmk As Integer
        Dim RID As Integer
        Dim XObj As XmlDocument
        Dim RTIDPS As RTIDPS
        '--------------------------- Turn On Error Trap -------------------------------------
        On Error GoTo Err_

        NoM = 0
        TR = "" : UNAME = "" : PSW = "" : PN = "" : hmk = 0

        ' This starting value is replaced by the count that Query returns, once a token has been
        ' obtained.
        RID = NumOfRec
        Call LoadPRDataForDPS(prID, UNAME, PSW, TR, hmk, NT)

        RTIDPS = New RTIDPS(SettingsFile)
        RTIDPS.IsTest = LiteFunctions.SToB(SERVSTAT)
        RTIDPS.Username = UNAME
        RTIDPS.Password = PSW
        ' The employer reference is given a slash after its third character before it is sent.
        RTIDPS.EmpRef = ProcTR(TR)
        RTIDPS.VendorID = VENDORID
        RTIDPS.PrevHWMK = CStr(hmk)
        RTIDPS.Init_RequestToken(True)
        ' With no token the function stops here, and NoM stays 0 for the caller.
        If RTIDPS.SecToken = "" Then Exit Function

        RID = RTIDPS.Query(NT)
        If RID <= 0 Then Exit Function

        Dim CRC As Long
        CRC = 0
        Dim FileCRC As Long
        Dim MRPF As Long
        Dim RFC As Long
        FileCRC = 0
        MRPF = LiteFunctions.GetMaxRecPerDPSFile(m_AppSettingsFile)
        ' Each pass fetches one batch. ProcessDPS sets more, the new high-water mark and RFC, the
        ' number of records in the batch, and the batch is appended to the document being built.
        ' DoEvents keeps the form painting during long fetches.
        Do
            RFC = 0
            XStr = RTIDPS.Retrieve(NT, CStr(RID))
            Call DPSFunctions.ProcessDPS(XStr, more, hmk, PN, NT, RFC)
            DPSFunctions.AppendToXMLObj(XObj, XStr, "")

            ' update HWMK 
            RTIDPS.PrevHWMK = CStr(hmk)

            CRC = CRC + RFC
            FileCRC = FileCRC + RFC

            Call Windows.Forms.Application.DoEvents()

            ' With the per-payroll option on, the file is saved once the batch that crosses MRPF
            ' is added. For example, with MRPF 1000 and batches of 400, the save happens after the
            ' third batch with 1200 records, so a file can exceed MRPF by part of a batch.
            If chkOFPP.Checked = True Then
                If FileCRC >= MRPF Then
                    Call SaveFile(XObj, FT, FileToUse, FNm, TR, NT, NoL)
                    ' The high-water mark is stored only once the batches it covers are saved, so
                    ' a failure part-way through leaves the unsaved ones to be fetched again.
                    DataCon.HighWaterMark(NT, prID) = hmk
                    XObj = Nothing : FileToUse = "" : FileCRC = 0
                End If
            End If

        Loop Until Not more

        NoM = RID

        ' Saves whatever is left after the last flush. If FileCRC is 0, no file is written and FNm
        ' may still be unset.
        If FileCRC > 0 Then
            Call SaveFile(XObj, FT, FileToUse, FNm, TR, NT, NoL)
        End If
        DataCon.HighWaterMark(NT, prID) = hmk

        NoM = RID

        Return FNm

        '--------------------------- Error Handler ------------------------------------------
Err_:
        ' Any runtime error jumps here. An error document is written in place of the data, and
        ' Nothing is returned, so the caller does not count this payroll.
        Call SaveErr(prID, NT, NoM, FT, FileToUse, NoL, FNm, TR)
        Process = Nothing
        '------------------------------------------------------------------------------------
    End Function

    ''' <summary>
    ''' A new file is started when each payroll gets its own file or when no file is open yet.
    ''' Otherwise the batch is appended to FileToUse, which is how several payrolls share one file
    ''' when chkOFPP is off. In per-payroll mode the employer reference, with its slashes removed,
    ''' is passed as the name part; for example "123/AB456" gives "123AB456".
    ''' </summary>
    Private Sub SaveFile(ByVal xObj As XmlDocument, ByVal FT As String, ByRef FileToUse As String, ByRef File As String, ByVal tr As String, ByVal NT As String, ByRef NoL As Long)

        Dim Ref As String
        Select Case UCase(FT)
            Case "XML"
                If chkOFPP.Checked = True OrElse FileToUse = "" Then
                    Ref = ""
                    If chkOFPP.Checked = True Then Ref = tr.Replace("/", "")
                    File = DPSFunctions.SaveXMLFileA(xObj, NT, Ref, Folder.Text, Not chkOFPP.Checked)
                    FileToUse = File
                Else
                    File = DPSFunctions.SaveXMLFileA(xObj, FileToUse, True)
                End If
            Case "CSV"
                If chkOFPP.Checked = True OrElse FileToUse = "" Then
                    Ref = ""
                    If chkOFPP.Checked = True Then Ref = tr.Replace("/", "")
                    File = DPSFunctions.SaveCSVFileA(xObj, NT, Ref, Folder.Text, NoL, False)
                    FileToUse = File
                Else
                    File = DPSFunctions.SaveCSVFileA(xObj, NT, FileToUse, NoL, False)
                End If
            Case "XLS"
                If chkOFPP.Checked = True OrElse FileToUse = "" Then
                    Ref = ""
                    If chkOFPP.Checked = True Then Ref = tr.Replace("/", "")
                    File = DPSFunctions.SaveXLSFileA(xObj, NT, Ref, Folder.Text, NoL, False)
                    FileToUse = File
                Else
                    File = DPSFunctions.SaveXLSFileA(xObj, NT, FileToUse, NoL, False)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Builds a wrapper document with a header holding the service, the entity, the data type, an
    ''' error flag of "1" and the current Err description. It saves this through the same branches
    ''' as SaveFile, so the error appears in the file the data would have gone to. For CSV and XLS,
    ''' the final flag passed is True here where SaveFile passes False.
    ''' </summary>
    Private Sub SaveErr(ByVal prID As Integer, ByVal NT As String, ByRef NoM As Long, ByVal FT As String, ByRef FileToUse As String, ByRef NoL As Long, ByRef File As String, ByVal tr As String)
        Dim Root As XmlElement
        Dim xObj As XmlDocument
        Dim NS As String
        Dim Hd As XmlElement


        xObj = New XmlDocument

        ' All header elements are created in this namespace.
        NS = "http://www.govtalk.gov.uk/taxation/DPSwrapper/1"

        Root = xObj.CreateElement("DPSdata", NS)
        Hd = xObj.CreateElement("DPSheader", NS)
        Root.AppendChild(Hd)
        xObj.AppendChild(Root)

        Call SetText(Hd, "Service", "PAYE", NS)
        Call SetText(Hd, "EntityType", "EmpRef", NS)
        Call SetText(Hd, "Entity", tr, NS)
        Call SetText(Hd, "DataType", NT, NS)
        Call SetText(Hd, "Error", "1", NS)
        Call SetText(Hd, "ErrorMessage", Err.Description, NS)

        Dim Ref As String

        Select Case UCase(FT)
            Case "XML"
                If chkOFPP.Checked = True OrElse FileToUse = "" Then
                    Ref = ""
                    If chkOFPP.Checked = True Then Ref = tr.Replace("/", "")
                    File = DPSFunctions.SaveXMLFileA(xObj, NT, Ref, Folder.Text, Not chkOFPP.Checked)
                    FileToUse = File
                Else
                    File = DPSFunctions.SaveXMLFileA(xObj, FileToUse, True)
                End If
            Case "CSV"
                If chkOFPP.Checked = True OrElse FileToUse = "" Then
                    Ref = ""
                    If chkOFPP.Checked = True Then Ref = tr.Replace("/", "")
                    File = DPSFunctions.SaveCSVFileA(xObj, NT, Ref, Folder.Text, NoL, True)
                    FileToUse = File
                Else
                    File = DPSFunctions.SaveCSVFileA(xObj, NT, FileToUse, NoL, True)
                End If
            Case "XLS"
                If chkOFPP.Checked = True OrElse FileToUse = "" Then
                    Ref = ""
                    If chkOFPP.Checked = True Then Ref = tr.Replace("/", "")
                    File = DPSFunctions.SaveXLSFileA(xObj, NT, Ref, Folder.Text, NoL, True)
                    FileToUse = File
                Else
                    File = DPSFunctions.SaveXLSFileA(xObj, NT, FileToUse, NoL, True)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Creates a child element in namespace NS through the parent's owner document, sets its text
    ''' and appends it last, so headers keep the order of the calls.
    ''' </summary>
    Private Sub SetText(ByVal Nd As XmlElement, ByVal Name As String, ByVal value As String, ByVal NS As String)
        Dim Fld As XmlElement

        Fld = Nd.OwnerDocument.CreateElement(Name, NS)
        Fld.InnerText = value
        Nd.AppendChild(Fld)

    End Sub

    ''' <summary>
    ''' Inserts "/" after the third character unless one is already there. For example, "123AB456"
    ''' becomes "123/AB456", and "123/AB456" is returned unchanged. A value shorter than four
    ''' characters such as "12" becomes "12/", because Mid past the end gives "".
    ''' </summary>
    Private Function ProcTR(ByRef tr As String) As String
        If Mid(tr, 4, 1) <> "/" Then
            ProcTR = Mid(tr, 1, 3) & "/" & Mid(tr, 4)
        Else
            ProcTR = tr
        End If
    End Function

    ''' <summary>
    ''' Sets the bar maximum to the number of chunks, rounded up. For example, NoRec 1050 with RPC
    ''' 500 gives 2 plus 1, so 3, while NoRec 0 gives 0. RPC must not be 0, or the integer division
    ''' throws.
    ''' </summary>
    Private Sub SpecialInitPB(ByRef NoRec As Integer, ByRef RPC As Integer)
        Dim MaxValue As Integer

        MaxValue = NoRec \ RPC
        If NoRec > 0 Then
            If NoRec Mod RPC > 0 Then
                MaxValue = MaxValue + 1
            End If
        End If

        Prog.Minimum = 0
        Prog.Maximum = MaxValue
        Prog.Value = 0

    End Sub

    ''' <summary>
    ''' Stops at Maximum, so extra calls leave the bar full and do not raise an out-of-range error.
    ''' </summary>
    Private Sub IncPB()
        If Prog.Value < Prog.Maximum Then
            Prog.Value = Prog.Value + 1
        End If
    End Sub

    ''' <summary>
    ''' The folder box changes only when the dialog reports OK; cancelling keeps the old path.
    ''' </summary>
    Private Sub SaveAsBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveAsBtn.Click
        Dim FoldSel As New frmFoldSel

        FoldSel.Text = "   Save As"
        FoldSel.SetPath(Folder.Text)
        FoldSel.ShowDialog()
        If FoldSel.IsOK = True Then
            Folder.Text = FoldSel.Path
        End If
        FoldSel = Nothing


    End Sub

    ''' <summary>
    ''' Checks that exactly one category, a format and a folder are chosen. It then runs Process for
    ''' each payroll in turn, disables the button while working, and reports totals at the end.
    ''' FileToUse and NoL start empty and pass from one payroll to the next, so without chkOFPP
    ''' every payroll writes into the same file.
    ''' </summary>
    Private Sub ExportBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportBtn.Click
        Dim TNoM, TNoC As Long
        ' This local Format hides the Format property, so what is chosen here is only written to
        ' the settings file when the form closes.
        Dim Format, FileToUse As String
        Dim DIC As Dictionary(Of String, String)
        Dim Nprs As Integer
        Dim I As Integer
        Dim NoM As Long

        TNoM = 0L
        TNoC = 0L

        If lvCats.CheckedItems.Count <> 1 Then
            MsgBox("Please select a notification category.", vbExclamation, "   Invalid Value")
            Exit Sub
        End If

        If optExcel.Checked = False And optCSV.Checked = False And optXML.Checked = False Then
            MsgBox("Please select the format of the export file.", vbExclamation, "   Invalid Value")
            Exit Sub
        End If

        If Folder.Text = "" Then
            MsgBox("Please select a location to save the export file to.", vbExclamation, "   Invalid Value")
            Exit Sub
        End If

        MaxRexPerFile = LiteFunctions.GetMaxRecPerDPSFile(SettingsFile)

        lblProg.Text = "Processing"
        lblProg.Visible = True
        lblProg.Refresh()
        Prog.Visible = True
        Prog.Refresh()
        ExportBtn.Enabled = False

        Try
            Format = "" : FileToUse = ""

            If optCSV.Checked = True Then Format = "CSV"
            If optXML.Checked = True Then Format = "XML"
            If optExcel.Checked = True Then Format = "XLS"


            ' Dictionary values are payroll IDs held as text; Val turns them into numbers, and
            ' text that is not numeric gives 0.
            DIC = DataCon.PopulatePRList(Nothing)
            Nprs = DIC.Count
            I = 0

            NoM = 0L
            Dim NoL As Long = 0L
            Prog.Minimum = 0
            If Nprs > 0 Then
                Prog.Maximum = Nprs
                Prog.Value = 0
                For Each selP As String In DIC.Values

                    I = I + 1

                    lblProg.Text = "Processing payroll " & CStr(I) & " of " & CStr(Nprs)
                    lblProg.Refresh()

                    ' NotType is read again on each pass, but the category cannot change while the
                    ' loop runs.
                    Dim File As String = Process(CInt(Val(selP)), NotType, NoM, Format, FileToUse, NoL)
                    ' Only payrolls that wrote a file are counted, and their message counts added
                    ' to the total.
                    If File <> "" Then
                        TNoC = TNoC + 1L
                        TNoM = TNoM + NoM
                    End If
                    Prog.Value = I
                    Prog.Refresh()
                Next
            End If

            If TNoM > 0L Then
                ' Plural endings follow the totals. For example, TNoM 1 and TNoC 1 give "1 message
                ' retrieved for 1 payroll.", while TNoC 3 gives "payrolls.".
                MsgBox(CStr(TNoM) & " message" & IIf(TNoM > 1L, "s", "") & " retrieved for " & TNoC & " payroll" & IIf(TNoC <> 1L, "s.", "."), vbInformation, "   Export Notifications")
            Else
                MsgBox("There are no messages to be retrieved.", vbInformation, "   Export Notifications")
            End If
        Catch ex As Exception
            ' Errors outside Process's own handler end the whole run. Control still reaches the
            ' reset below, because this Catch takes every exception.
            MsgBox(ex.Message, vbExclamation, "   Error Occurred")
        End Try

        lblProg.Text = ""
        lblProg.Visible = False
        Prog.Visible = False
        ExportBtn.Enabled = True

    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Opens the folder only when it is set and exists on disk.
        If Folder.Text <> "" Then
            With My.Computer.FileSystem
                If .DirectoryExists(Folder.Text) = True Then
                    Call DPSFunctions.OpenFile(Folder.Text)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the element at path N, creating any missing elements along the way. The first
    ''' segment is looked up or created at document level and each later one under the element
    ''' before it. For example, an empty document with "HSDRTI/DPS/Format" gains all three elements.
    ''' The first segment must match any existing root element, because an XmlDocument accepts only
    ''' one.
    ''' </summary>
    Private Function GetNode(ByRef Doc As XmlDocument, ByRef N As String) As XmlElement
        Dim Ch As XmlElement = Nothing
        Dim Pr As XmlElement = Nothing
        Dim I As Integer
        Dim A As String()

        Ch = Doc.SelectSingleNode(N)

        If Ch Is Nothing Then

            A = Split(N, "/")

            For I = 0 To UBound(A)
                If Pr Is Nothing Then
                    Ch = Doc.SelectSingleNode(A(I))
                    If Ch Is Nothing Then
                        Ch = Doc.CreateElement(A(I))
                        Doc.AppendChild(Ch)
                    End If
                Else
                    Ch = Pr.SelectSingleNode(A(I))
                    If Ch Is Nothing Then
                        Ch = Doc.CreateElement(A(I))
                        Pr.AppendChild(Ch)
                    End If
                End If
                Pr = Ch
            Next I
            Pr = Nothing
        End If

        GetNode = Ch
    End Function

End Class
