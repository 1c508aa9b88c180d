Option Strict Off
Option Explicit On
Imports System.Xml
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports VELROLIXPayrollData
Imports VELROLIXXmlViewer
Partial Public Class frmDPS
    Inherits System.Windows.Forms.Form
    'variable to indicate if it is processing something
    Private ItemProc As Boolean

    'determines if we want the program to automatically populate
    'the payroll combo with a specific employer
    'if there is only 1 employer and payroll then that should be used
    'instead of this -1
    Public AutosetPR As Integer = -1

#Region "Declarations"

#End Region

#Region "Public Form Properties"

    'these are to handle settings and appsettings values
    'from differrent clients
    'the form knows NOTHING about the app or settings file objects
    'etc and ONLY needs to know about the file names of these files
    Protected m_SettingsFile As String

    'path to the app settings file that contains things like
    'max number of records to retrieve - may or may not
    'actually use it
    Protected m_AppSettingsFile As String

    Protected MaxRexPerFile As Long ' determines max records that can be stored in 1 xml file


    'set of folder paths used for processing
    'they get populated with a subroutine that in turn will get values
    'populated from advanced settings
    'they need to be populated before doing anything here
    Public RTINOTFolder As String
    Public P9NOTFolder As String
    Public P6NOTFolder As String
    Public SL1NOTFolder As String
    Public SL2NOTFolder As String
    Public PGL1NOTFolder As String
    Public PGL2NOTFolder As String
    Public ARNOTFolder As String
    Public NOTNOTFolder As String

    'which server status are we in; test or live
    'test will be 2; live 0
    'value comes from VELROLIX settings file
    Public SERVSTAT As String

    'VELROLIX provided vendor id for DPS subsription only
    'NOT used for SPS/EPS
    'value is obtained from VELROLIX settings file
    Public VENDORID As String

    ''' <summary>
    ''' The settings file path is only stored here; RTIDPS is built from it in both Process and
    ''' ProcessGetCounts, so it must be set before either button is used.
    ''' </summary>
    Public Property SettingsFile() As String
        Get
            Return m_SettingsFile
        End Get
        Set(ByVal value As String)
            m_SettingsFile = value
        End Set
    End Property

    Public Property AppSettingsFile() As String
        Get
            Return m_AppSettingsFile
        End Get
        Set(ByVal value As String)
            m_AppSettingsFile = value
        End Set
    End Property

    ''' <summary>
    ''' These properties hold no state of their own; reads and writes go straight through to
    ''' DPSFunctions.
    ''' </summary>
    Public Property DPSNextFileName() As DPSNextFileName
        Get
            Return DPSFunctions.DPSNextFileName
        End Get
        Set(ByVal value As DPSNextFileName)
            DPSFunctions.DPSNextFileName = value
        End Set
    End Property

    Public Property MoveDPS() As MoveDPS
        Get
            Return DPSFunctions.MoveDPS
        End Get
        Set(ByVal value As MoveDPS)
            DPSFunctions.MoveDPS = value
        End Set
    End Property

    Public Property TestMode() As Boolean
        Get
            Return DPSFunctions.TestMode
        End Get
        Set(ByVal value As Boolean)
            DPSFunctions.TestMode = value
        End Set
    End Property

    Public Property MenuForm() As System.Windows.Forms.Form
        Get
            Return DPSFunctions.PRMenu
        End Get
        Set(ByVal value As System.Windows.Forms.Form)
            DPSFunctions.PRMenu = value
        End Set
    End Property

#End Region

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'do not reset the load time values here

    End Sub

#Region "Global Variables"

#End Region

    Private Sub CancelBtn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelBtn.Click
        Close()
    End Sub

    Private Sub CMsgBtn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CMsgBtn.Click
        On Error GoTo L0
        If cboPayroll.SelectedIndex < 0 Then
            MsgBox("Please select a payroll", MsgBoxStyle.Exclamation, "   Missing Value")
            cboPayroll.Focus()
            Exit Sub
        End If
        Cursor = System.Windows.Forms.Cursors.WaitCursor
        Call ProcessGetCounts()
        Cursor = System.Windows.Forms.Cursors.Default
        Exit Sub

L0:
        Cursor = System.Windows.Forms.Cursors.Default
        DispErr2()
    End Sub

    'use this to populate the appropriate payroll combobox
    'there may be 2 different ways to get this info because this form could be used
    'for more than 1 app/project where data comes from different places
    'as such, there also needs to be different methods on how to populate the combobox because
    'we can not KNOW in this form
    'the PRData app just uses a generic data connection class
    'so that when this form is called from that, the procedure that is called from the top explains HOW
    'to populate that combobox
    Public _DataCon As DataConnection

    'this is the advanced settings object that will be passed in by ref either from
    'main menu or from PRData app
    'at some point i will consider calling it from the Login data
    Public AdvSettings As VELROLIXAdvancedSettings.AdvSettings

    'handle used to populate the payroll combobox when there is no data connection
    Public PopPRCbo As dlg_PopPayrollCbo
    Public Delegate Sub dlg_PopPayrollCbo(ByVal cbo As System.Windows.Forms.ComboBox)

    ''' <summary>
    ''' When _DataCon is Nothing, PopPRCbo must be set before the form is shown, since it is invoked
    ''' here with no check.
    ''' </summary>
    Private Sub frmDPS_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        If _DataCon Is Nothing Then
            PopPRCbo(Me.cboPayroll)
        Else
            _DataCon.PopulatePRCB(cboPayroll, True)
        End If

        ' -1 leaves the payroll choice to the user; any value of 0 or more selects the item with
        ' that item data and locks the combo.
        If AutosetPR > -1 Then
            SetComboOnID(cboPayroll, AutosetPR)
            cboPayroll.Enabled = False
        Else
            cboPayroll.Enabled = True
        End If

        'lvCats is a multiline listview 
        'since it is multiline then the columns are different
        lvCats.Items.Insert(0, "RTI", "RTI Notices", "")
        lvCats.Items.Insert(1, "P9", "Tax Code Notices(P9)", "")
        lvCats.Items.Insert(2, "P6", "Tax Code Notices(P6/P6B)", "")
        lvCats.Items.Insert(3, "SL1", "Student Loan Start Notices(SL1)", "")
        lvCats.Items.Insert(4, "SL2", "Student Loan End Notices(SL2)", "")
        lvCats.Items.Insert(5, "PGL1", "Postgraduate Loan Start Notices(PGL1)", "")
        lvCats.Items.Insert(6, "PGL2", "Postgraduate Loan End Notices(PGL2)", "")

    End Sub

    'want to process a classic radio box setup as if it was a radio group
    Private Sub lvCats_ItemCheck(ByVal eventSender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvCats.ItemCheck

        ' Check boxes are made to act as a single choice: checking one item unchecks all the
        ' others.
        Dim tLI As ListViewItem
        tLI = lvCats.Items(e.Index)
        ' Setting Checked on the other items raises ItemCheck again; ItemProc stops those nested
        ' calls from running this logic again.
        If Not ItemProc Then
            ItemProc = True
            tLI.Selected = True
            ' e.NewValue is used because the item's Checked value is not updated until this
            ' handler returns.
            If e.NewValue = CheckState.Checked Then
                Dim I As Integer
                For I = 0 To lvCats.Items.Count - 1
                    If lvCats.Items(I).Name <> tLI.Name Then
                        lvCats.Items(I).Checked = False
                    End If
                Next
            End If
            ItemProc = False
        End If

    End Sub
    ''' <summary>
    ''' Selecting a row toggles its check box, so a click on the text behaves like a click on the
    ''' box. ItemProc also keeps the ItemCheck handler out of the way while this runs.
    ''' </summary>
    Private Sub lvCats_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lvCats.ItemSelectionChanged
        If Not ItemProc And e.IsSelected Then
            ItemProc = True
            e.Item.Checked = Not e.Item.Checked
            If e.Item.Checked Then
                Dim I As Integer
                For I = 0 To lvCats.Items.Count - 1
                    If lvCats.Items(I).Name <> e.Item.Name Then
                        lvCats.Items(I).Checked = False
                    End If
                Next
            End If
            ItemProc = False
        End If
    End Sub

    Private Sub lvCats_ItemClick(ByVal Item As ListViewItem)

        If Not ItemProc Then
            ItemProc = True
            Item.Checked = Not Item.Checked
            If Item.Checked Then
                Dim I As Integer
                For I = 0 To lvCats.Items.Count - 1
                    If lvCats.Items(I).Name <> Item.Name Then
                        lvCats.Items(I).Checked = False
                    End If
                Next
            End If
            ItemProc = False
        End If

    End Sub

    'This is the delegate that needs to be setup
    'on how to handle the getting and
    'populating the high water mark
    'because each project could do this
    'differently in it own way, each need to have
    'their own handle.  It is uknown how many
    'this actually pertains to but this gives
    'some flexibility on the end of each project
    Public GetHighWaterMark As dlg_GetHighWaterMark
    Public Delegate Function dlg_GetHighWaterMark(ByVal prId As String, ByVal typ As String) As Long

    'function handle for setting the HWM
    'this uses a different call than the GetHighWaterMark function
    'trust me i tried to consolidate for more code savings but just didn't
    'have the time
    Public SetHWM As dlg_SetHWM
    Public Delegate Sub dlg_SetHWM(ByVal prID As Long, ByVal HWM As Long, ByVal typ As String)

    Private Sub OkBtn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OkBtn.Click
        On Error GoTo L0

        Dim UpdFileName As String
        UpdFileName = ""

        Dim noticeType As String
        noticeType = ""

        ' IsChecked is False for zero items and for two or more, so exactly one category must be
        ' ticked before anything else is validated.
        If Not IsChecked Then
            MsgBox("Please select a single category for which to return the messages for.", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        If Not ValidateFolder(FolderType, Me.Text) Then Exit Sub

        If cboPayroll.SelectedIndex < 0 Then
            MsgBox("Please select a payroll", MsgBoxStyle.Exclamation, "   Missing Value")
            cboPayroll.Focus()
            Exit Sub
        End If

        Cursor = System.Windows.Forms.Cursors.WaitCursor
        OkBtn.Enabled = False

        'determine what is selected
        noticeType = NotType

        ' Process returns "" on failure, when there are no messages, and when there is no token,
        ' so the tax-code update below runs only after a file name was really produced.
        UpdFileName = Process()

        Cursor = System.Windows.Forms.Cursors.Default
        OkBtn.Enabled = True

        'here we will set an option to display tax code notes to be updated
        If TaxCodeUpd IsNot Nothing And UpdFileName <> "" Then
            ' The payroll's item data is passed as the payroll id.
            Call TaxCodeUpd(noticeType, UpdFileName, GetItemData(cboPayroll, cboPayroll.SelectedIndex))
        End If

        Exit Sub

L0:
        Cursor = System.Windows.Forms.Cursors.Default
        DispErr2()
        Exit Sub

    End Sub

    'NOTE this will have the option to return 2 things
    '1st, well of courses it returns the file name
    '2nd, it returns a file name of all tax codes received that are to be processed by the tax code update utility
    'such a file name is only returned if given notice type is selected and calling form is anything but "NOTNOT"
    'i.e. not other(Notice notices)
    Private Function Process() As String
        On Error GoTo L0

        Dim UNAME As String = ""
        Dim PSW As String = ""

        Dim MORE As Boolean ' indicates if there are more records to be retrieved

        Dim HWMK As Integer ' the HWK variable to be returned

        'this is the variable that will become the name of the file
        'created and placed in the subfolder for TC files that follows
        'the actual TC file name
        Dim FName As String
        FName = ""

        Dim RetFName As String
        RetFName = ""

        FName = ""

        Dim NoteType As String
        NoteType = ""

        Dim MaxNoRecs As Integer = 0
        Dim Cnt As String = ""

        Dim doc As XmlDocument = Nothing

        Dim TR As String = ""

        'the messages returned by each retrieve call
        Dim DPSData As String = ""

        'identify the type of notice
        NoteType = NotType

        'determine max records to retrieve
        MaxNoRecs = NumOfRec

        Dim PRID As Integer = GetItemData(cboPayroll, cboPayroll.SelectedIndex)
        ' UNAME, PSW, TR and HWMK start empty or zero; the values sent to the service are whatever
        ' this call leaves in them.
        LoadPRDataForDPS.Invoke(PRID, UNAME, PSW, TR, HWMK, NoteType)

        Dim DPS As RTIDPS
        DPS = New RTIDPS(SettingsFile)
        With DPS
            .IsTest = SToB(SERVSTAT)
            .Username = UNAME
            .Password = PSW
            ' The employer reference is normalised by ProcTR before it is used.
            .EmpRef = ProcTR(TR)
            .VendorID = VENDORID
            .PrevHWMK = HWMK
            .Init_RequestToken(False)
        End With

        'NOTE to get the number of records to be retrieved we need to know
        'what is being returned
        'MaxNoRecs is the number of records that we really want to get
        'Cat is the type of notice that is being retrieved
        If DPS.SecToken <> "" Then

            'get the count 1st so the progress bar can be set
            Cnt = DPS.Query(NoteType)

            'set the max records to pull each time i.e. per file
            MaxRexPerFile = GetMaxRecPerDPSFile(m_AppSettingsFile)

            ' CInt throws if Query returns text that is not a number; On Error then sends control
            ' to L0, and the function returns "".
            If CInt(Cnt) > 0 Then
                'setup the initial progress bar
                Call SpecialInitPB(CInt(Cnt), MaxNoRecs)

                FName = ""

                'typically the FName will not change between calls
                'it will change when the date changes and that has not occured
                'therefore it is possible to get the name once only
                Dim PR As String = ""
                FName = DPSNextFileName.Invoke(NoteType & "NOT", GetItemString(cboPayroll, cboPayroll.SelectedIndex), PR)
                Dim TIM As Date
                TIM = Now

                'this is the count within each file
                Dim rcount As Long
                rcount = 0

                'this is the count that i need to be able to process
                'in a single DPS file
                Dim tcount As Long
                tcount = 0

                ' Each pass retrieves at most MaxNoRecs messages. The loop ends when ProcessDPS
                ' reports no more messages or when tcount reaches MaxRexPerFile. For example, with
                ' a per-file limit of 1000 and two full batches of 500, it stops after the second
                ' pass even if MORE is still True.
                Do



                    'typically the retrieve section
                    'will end the retrieved info with a new line char or for that matter ANY character
                    'since i know that i will be done with the stream i can go ahead and
                    'append to it the second part that i want to add i.e. the Generated node
                    DPSData = DPS.Retrieve(NoteType, CStr(MaxNoRecs))


                    PR = GetItemString(cboPayroll, cboPayroll.SelectedIndex)
                    'process the additional nodes that are needed based on the requirements in Section 8 and 9 of the manual
                    Call ProcessDPS(DPSData, MORE, HWMK, PR, NoteType, rcount)

                    ' Every batch is appended to the same doc and the same FName, so one run
                    ' writes a single file.
                    Call AppendToXMLObj(doc, DPSData, FName)


                    '************
                    'here i do not need to worry about all of the
                    'parts that were needed for SPS
                    'DPS the high water mark only gets retrieved in 1 place
                    'this is the part that i dont want to update
                    'NOT yet because all i have done is initiated retrieve.
                    'this will and should only occur once
                    DPS.PrevHWMK = HWMK

                    ' The mark is stored after every batch, before SaveXMLFile writes the file, so
                    ' an error later in the run leaves the mark at the last batch already fetched.
                    If _DataCon Is Nothing Then SetHWM(PRID, HWMK, NoteType) Else _DataCon.HighWaterMark(NoteType, PRID) = HWMK

                    IncPB()

                    tcount = tcount + rcount

                    'this code is not needing to turn off the screen updating and the const INTLAPPISRUNNING
                    'because VB 6 does not have a special stop issue that Accpac had
                    Application.DoEvents()

                Loop While MORE And tcount < MaxRexPerFile

                'there were records returned save them if possible
                'NOTE that at this time the DPS directory might above and beywond
                'AccPAC's definition of a directory
                'one of the reasons for this is that system administrator may want
                'to move this folder to other locations as they seem to do when they want to mass
                'class data
                'end result is that i want to now allow for any type of directory
                'but the directory MUST exist (duh)
                RetFName = SaveXMLFile(doc, NoteType, GetItemString(cboPayroll, cboPayroll.SelectedIndex), TaxCodeUpd Is Nothing, FName)

                ' MORE still being True here means the loop stopped at the per-file limit and not
                ' because the messages ran out.
                If MORE Then
                    MsgBox("The number of messages available for download exceeds the maximum limit.  " & tcount & " messages have been downloaded in this file; please retrieve the additional messages separately.", MsgBoxStyle.Information, "   Notifications")
                End If

            Else
                MsgBox("No Records To Be Returned")
            End If

        End If

        ' This Return keeps the normal path out of L0; L0 is reached only through On Error.
        Return RetFName
L0:
        DispErr()
        Return ""
    End Function

    Private Sub ProcessGetCounts()

        Dim x As Object

        On Error GoTo L0

        Dim UNAME As String = ""
        Dim PSW As String = ""

        'the HWK variable to be returned
        Dim HWMK As Integer

        Dim TR As String = ""

        'NOTE to get the number of records to be retrieved we need to know
        'what is being returned
        'MaxNoRecs is the number of records that we really want to get
        'Cat is the type of notice that is being retrieved
        'identify the type of notice
        Dim NoteType As String
        ' The category type is not chosen from the list here; the loop below queries every row.
        NoteType = NumOfRec()

        Dim PRID As Integer = GetItemData(cboPayroll, cboPayroll.SelectedIndex)
        LoadPRDataForDPS.Invoke(PRID, UNAME, PSW, TR, 0, "")
        Dim DPS As RTIDPS
        DPS = New RTIDPS(SettingsFile)
        With DPS
            .IsTest = SToB(SERVSTAT)
            .Username = UNAME
            .Password = PSW
            .EmpRef = ProcTR(TR)
            .VendorID = VENDORID
            .PrevHWMK = HWMK
            .Init_RequestToken(False)
        End With

        ' Without a token, the counts already on screen are left unchanged and no message is
        ' shown.
        If DPS.SecToken = "" Then
            Exit Sub
        End If

        For x = 0 To lvCats.Items.Count - 1
            ' the auto dps data collection will check and make sure it is registered before running

            If _DataCon Is Nothing Then
                ' PrevHWMK is set for each category before that category's Query, using the mark
                ' stored for that category and payroll.
                DPS.PrevHWMK = GetHighWaterMark(PRID, lvCats.Items(x).Name)
            Else
                DPS.PrevHWMK = _DataCon.HighWaterMark(lvCats.Items(x).Name, PRID)
            End If

            ' The count column's subitem does not exist until the first check or payroll change,
            ' so it is created on first use.
            If lvCats.Items(x).SubItems.Count > 1 Then
                lvCats.Items(x).SubItems(1).Text = DPS.Query(lvCats.Items(x).Name)
            Else
                lvCats.Items(x).SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, DPS.Query(lvCats.Items(x).Name)))
            End If

        Next

        Exit Sub

L0:
        DispErr2()

    End Sub

    ''' <summary>
    ''' A "/" is inserted after the third character unless one is already there, e.g. "123AB456"
    ''' becomes "123/AB456" and "123/AB456" is left unchanged.
    ''' </summary>
    Private Function ProcTR(ByRef tr As String) As String
        Dim RetVal As String

        If Mid(tr, 4, 1) <> "/" Then
            RetVal = Mid(tr, 1, 3) & "/" & Mid(tr, 4)
        Else
            RetVal = tr
        End If

        Return RetVal

    End Function

    Public ValidateFolder As ValidateFolder

    Public TaxCodeUpd As TaxCodesUpd

    Public LoadPRDataForDPS As LoadPRDataForDPS

    ''' <summary>
    ''' Sets the bar maximum to the number of retrieve calls, rounded up. For example, 1200 records
    ''' at 500 per call gives 1200 \ 500 = 2, plus 1 for the remainder of 200, so 3. RPC must not be
    ''' zero.
    ''' </summary>
    Private Sub SpecialInitPB(ByRef NoRec As Integer, ByRef RPC As Integer)
        'Here Is The Routine To Populated The Progress Bar
        '*****************
        'NoRec = number of records
        'RPC = number of records retrieved per call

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

    Private Sub IncPB()

        ' ProgressBar.Value throws if it is set above Maximum; extra batches beyond the estimate
        ' leave the bar full instead of raising an error.
        If Prog.Value < Prog.Maximum Then
            Prog.Value += 1
        End If

    End Sub

    Private Sub ViewOldRTIBtn_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles ViewOldRTIBtn.Click

        If Not IsChecked Then
            MsgBox("Please Select Type Of Old Message To Be Viewed", MsgBoxStyle.Exclamation, "   No Type Selected")
            Exit Sub
        End If

        If cboPayroll.SelectedIndex < 0 Then
            MsgBox("Please select a payroll", MsgBoxStyle.Exclamation, "   Missing Value")
            cboPayroll.Focus()
            Exit Sub
        End If

        ' IsChecked has already ensured exactly one checked item, so CheckedItems(0) is that item.
        Call ShowFolder(lvCats.CheckedItems(0).Name)

    End Sub

    Private ReadOnly Property optRTI() As Boolean
        Get
            optRTI = lvCats.Items("RTI").Checked
        End Get
    End Property

    Private ReadOnly Property optP9() As Boolean
        Get
            optP9 = lvCats.Items("P9").Checked
        End Get
    End Property

    Private ReadOnly Property optP6() As Boolean
        Get
            optP6 = lvCats.Items("P6").Checked
        End Get
    End Property

    Private ReadOnly Property optSL1() As Boolean
        Get
            optSL1 = lvCats.Items("SL1").Checked
        End Get
    End Property

    Private ReadOnly Property optSL2() As Boolean
        Get
            optSL2 = lvCats.Items("SL2").Checked
        End Get
    End Property

    Private ReadOnly Property optPGL1() As Boolean
        Get
            optPGL1 = lvCats.Items("PGL1").Checked
        End Get
    End Property

    Private ReadOnly Property optPGL2() As Boolean
        Get
            optPGL2 = lvCats.Items("PGL2").Checked
        End Get
    End Property

    ''' <summary>
    ''' Items("AR") returns Nothing because no AR row is added in Load, so reading Checked fails;
    ''' the Catch makes the property False in that case.
    ''' </summary>
    Private ReadOnly Property optAR() As Boolean
        Get
            Try
                optAR = lvCats.Items("AR").Checked
            Catch ex As Exception
                optAR = False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Same as optAR: no NOT row exists, and the Catch turns the failed lookup into False.
    ''' </summary>
    Private ReadOnly Property optNOT() As Boolean
        Get
            Try
                optNOT = lvCats.Items("NOT").Checked
            Catch ex As Exception
                optNOT = False
            End Try
        End Get
    End Property

    Private ReadOnly Property IsChecked() As Boolean
        Get
            'returns true if only ONE item is checked
            'does 1st since it is most likely the top choice
            'only want to allow 1 response

            Dim Chk As Integer

            Dim I As Integer

            ' Chk starts at 0 on each read, so the result reflects the current check boxes only.
            For I = 0 To lvCats.Items.Count - 1
                If lvCats.Items(I).Checked Then
                    Chk += 1
                End If
            Next

            IsChecked = (Chk = 1)

        End Get
    End Property

    Private ReadOnly Property NotType() As String
        Get

            ' The first checked option in this order wins. The order is RTI, P9, P6, SL1, SL2,
            ' PGL1, PGL2, AR, NOT. IsChecked ensures only one is checked when this matters.
            If optRTI Then
                NotType = "RTI"
            ElseIf optP9 Then
                NotType = "P9"
            ElseIf optP6 Then
                NotType = "P6"
            ElseIf optSL1 Then
                NotType = "SL1"
            ElseIf optSL2 Then
                NotType = "SL2"
            ElseIf optPGL1 Then
                NotType = "PGL1"
            ElseIf optPGL2 Then
                NotType = "PGL2"
            ElseIf optAR Then
                NotType = "AR"
            ElseIf optNOT Then
                NotType = "NOT"
            Else
                NotType = ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns the folder field for the checked category, or "" when none is checked.
    ''' </summary>
    Private ReadOnly Property FolderPath() As String
        Get

            If optRTI Then
                FolderPath = RTINOTFolder
            ElseIf optP9 Then
                FolderPath = P9NOTFolder
            ElseIf optP6 Then
                FolderPath = P6NOTFolder
            ElseIf optSL1 Then
                FolderPath = SL1NOTFolder
            ElseIf optSL2 Then
                FolderPath = SL2NOTFolder
            ElseIf optPGL1 Then
                FolderPath = PGL1NOTFolder
            ElseIf optPGL2 Then
                FolderPath = PGL2NOTFolder
            ElseIf optAR Then
                FolderPath = ARNOTFolder
            ElseIf optNOT Then
                FolderPath = NOTNOTFolder
            Else
                FolderPath = ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' These names are the category code plus "NOT", the same form Process builds for
    ''' DPSNextFileName, e.g. "P9" gives "P9NOT".
    ''' </summary>
    Private ReadOnly Property FolderType() As String
        Get

            If optRTI Then
                FolderType = "RTINOT"
            ElseIf optP9 Then
                FolderType = "P9NOT"
            ElseIf optP6 Then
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
            Else
                FolderType = ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Messages requested per retrieve call for each category. With nothing checked, the result
    ''' stays at the Integer default of 0.
    ''' </summary>
    Private ReadOnly Property NumOfRec() As Integer
        Get


            If optRTI Then
                NumOfRec = 500
            ElseIf optP9 Then
                NumOfRec = 1500
            ElseIf optP6 Then
                NumOfRec = 1500
            ElseIf optSL1 Then
                NumOfRec = 2000
            ElseIf optSL2 Then
                NumOfRec = 2000
            ElseIf optPGL1 Then
                NumOfRec = 2000
            ElseIf optPGL2 Then
                NumOfRec = 2000
            ElseIf optAR Then
                NumOfRec = 600
            ElseIf optNOT Then
                NumOfRec = 500
            End If

        End Get
    End Property

    ''' <summary>
    ''' Counts shown belong to the previous payroll, so they are blanked when the payroll changes,
    ''' and the count column is created where it is missing.
    ''' </summary>
    Private Sub cboPayroll_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPayroll.SelectedIndexChanged

        Dim i As Integer
        For i = 0 To lvCats.Items.Count - 1
            If lvCats.Items(i).SubItems.Count > 1 Then
                lvCats.Items(i).SubItems(1).Text = ""
            Else
                lvCats.Items(i).SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, ""))
            End If
        Next

    End Sub

    ''' <summary>
    ''' The viewer gets every folder path plus the chosen category key, so it can open the right
    ''' folder without a reference back to this form.
    ''' </summary>
    Private Sub ShowFolder(ByRef T As String)

        Dim FolderForm As FolderViewer
        FolderForm = New FolderViewer
        FolderForm.PRID = GetItemData(cboPayroll, cboPayroll.SelectedIndex)
        FolderForm.RTINOTFolder = RTINOTFolder
        FolderForm.P9NOTFolder = P9NOTFolder
        FolderForm.P6NOTFolder = P6NOTFolder
        FolderForm.SL1NOTFolder = SL1NOTFolder
        FolderForm.SL2NOTFolder = SL2NOTFolder
        FolderForm.ARNOTFolder = ARNOTFolder
        FolderForm.NOTNOTFolder = NOTNOTFolder

        FolderForm.PGL1NOTFolder = PGL1NOTFolder
        FolderForm.PGL2NOTFolder = PGL2NOTFolder
        FolderForm.CatType = T
        ' The same tax-code update handler is passed on, so updates can also be started from old
        ' messages.
        FolderForm.TaxCodeUpd = TaxCodeUpd
        FolderForm.ShowDialog()

    End Sub

End Class
