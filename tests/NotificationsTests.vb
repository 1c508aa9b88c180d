Imports Microsoft.VisualBasic.Compatibility.VB6

''' <summary>The Notifications dialog and its folder viewer, as the example program opens them.</summary>
Public Class NotificationsTests

    ''' <summary>
    ''' An index of -1 leaves no payroll selected, which the "Please select a payroll" checks rely
    ''' on.
    ''' </summary>
    Private Shared Function Opened(Optional ByVal PayrollIndex As Integer = -1, Optional ByVal Category As String = "") As frmDPS
        Dim F As frmDPS = Example.Program.NewNotifications()
        F.Show()
        F.cboPayroll.SelectedIndex = PayrollIndex
        If Category <> "" Then F.lvCats.Items(Category).Checked = True
        Return F
    End Function

    Private Shared Function Checked(ByVal F As frmDPS) As String()
        Return F.lvCats.CheckedItems.Cast(Of ListViewItem)().Select(Function(I) I.Name).ToArray()
    End Function

    ''' <summary>
    ''' Saved notices sit under Notices\&lt;category&gt;NOT in the work folder.
    ''' </summary>
    Private Shared Function Files(ByVal W As Work, ByVal FolderType As String) As String()
        Return Directory.GetFiles(Path.Combine(W.Folder, "Notices", FolderType))
    End Function

    <Fact>
    Public Sub OpensWithThePayrollsAndTheSevenCategories()
        Using W As New Work(Payrolls:=3)
            Dim F As frmDPS = Example.Program.NewNotifications()
            ' Set before Show: payroll Id 2 is selected and the combo is locked.
            F.AutosetPR = 2
            F.Show()
            Assert.Equal({"Weekly", "Monthly", "Refused"}, F.cboPayroll.Items.Cast(Of Object)().Select(Function(I) F.cboPayroll.GetItemText(I)))
            Assert.Equal("Monthly", F.cboPayroll.Text)
            Assert.False(F.cboPayroll.Enabled)
            Assert.Equal({"RTI", "P9", "P6", "SL1", "SL2", "PGL1", "PGL2"}, F.lvCats.Items.Cast(Of ListViewItem)().Select(Function(I) I.Name))

            ' With PopPRCbo set, the combo gets only what it adds, and without AutosetPR it stays
            ' enabled.
            Dim G As New frmDPS With {.PopPRCbo = Sub(C) C.Items.Add("Own payroll")}
            G.Show()
            Assert.Equal("Own payroll", G.cboPayroll.GetItemText(G.cboPayroll.Items(0)))
            Assert.True(G.cboPayroll.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OneCategoryAtATimeAndARowClickTicksIt()
        Using W As New Work
            Dim F As frmDPS = Opened()
            ' Ticking a second category unticks the first, and selecting a row ticks that row
            ' alone.
            F.lvCats.Items("P9").Checked = True
            F.lvCats.Items("P6").Checked = True
            Assert.Equal({"P6"}, Checked(F))
            F.lvCats.Items("SL1").Selected = True
            Assert.Equal({"SL1"}, Checked(F))
        End Using
    End Sub

    <Fact>
    Public Sub CheckForMessagesCountsAboveEachStoredMark()
        Using W As New Work
            W.Notices("P9", Work.Notice("P9", 10, Work.Weekly), Work.Notice("P9", 20, Work.Weekly), Work.Notice("P9", 30, Work.Weekly))
            W.Notices("SL1", Work.Notice("SL1", 5, Work.Weekly), Work.Notice("SL1", 6, Work.Monthly))
            Dim F As frmDPS = Opened()
            Assert.Equal({"Please select a payroll"}, Modal(Sub() F.CMsgBtn.PerformClick()))

            ' With Weekly's P9 mark at 10, notices 20 and 30 count as 2. SL1 counts 1, since
            ' notice 6 belongs to Monthly. Counts appear in category order RTI, P9, P6, SL1, SL2,
            ' PGL1, PGL2.
            F._DataCon.HighWaterMark("P9", 1) = 10
            F.cboPayroll.SelectedIndex = 0
            Assert.Empty(Modal(Sub() F.CMsgBtn.PerformClick()))
            Assert.Equal({"0", "2", "0", "1", "0", "0", "0"}, F.lvCats.Items.Cast(Of ListViewItem)().Select(Function(I) I.SubItems(1).Text))

            F.cboPayroll.SelectedIndex = 1
            ' Changing payroll blanks the counts until they are checked again.
            Assert.All(F.lvCats.Items.Cast(Of ListViewItem)(), Sub(I) Assert.Equal("", I.SubItems(1).Text))
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveWritesOneFileAdvancesTheMarkAndThenFindsNothing()
        Using W As New Work
            ' Notice 15 belongs to Monthly, so Weekly's file holds only 10 and 20.
            W.Notices("P9", Work.Notice("P9", 10, Work.Weekly), Work.Notice("P9", 15, Work.Monthly), Work.Notice("P9", 20, Work.Weekly))
            Dim F As frmDPS = Opened(0, "P9")
            Assert.Empty(Modal(Sub() F.OkBtn.PerformClick()))
            Dim Saved As String = Assert.Single(Files(W, "P9NOT"))
            Dim Doc As New XmlDocument
            Doc.Load(Saved)
            Assert.Equal("type=""text/xsl"" href=""P9_dps_2007.xsl""", Doc.SelectSingleNode("processing-instruction('xml-stylesheet')").Value)
            Assert.Equal({"10", "20"}, Doc.SelectNodes("//*[local-name()='CodingNoticeP9']/@SequenceNumber").Cast(Of XmlNode)().Select(Function(N) N.Value))
            Assert.Equal(20L, W.HWM("P9", 1))
            Assert.Equal(1, Viewers(Saved))

            ' With the mark now at 20, a second retrieval finds nothing and writes no second file.
            Assert.Equal({"No Records To Be Returned"}, Modal(Sub() F.OkBtn.PerformClick()))
            Assert.Single(Files(W, "P9NOT"))
        End Using
    End Sub

    <Fact>
    Public Sub TaxCodeNoticesGoToTheCallersUpdateInsteadOfTheViewer()
        Using W As New Work
            W.Notices("P6", Work.Notice("P6", 10, Work.Monthly))
            Dim F As frmDPS = Opened(1, "P6")
            Dim Handed As String = ""
            ' When set, TaxCodeUpd receives the category, the saved path and payroll Id 2 (index
            ' 1), and no viewer opens.
            F.TaxCodeUpd = Sub(Typ, FileName, PRID) Handed = Typ & "|" & FileName & "|" & PRID
            Assert.Empty(Modal(Sub() F.OkBtn.PerformClick()))
            Dim Saved As String = Assert.Single(Files(W, "P6NOT"))
            Assert.Equal("P6|" & Saved & "|2", Handed)
            Assert.Equal(0, Viewers(Saved))
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveStopsAtThePerFileMaximumAndStoresTheMarkThroughSetHWM()
        Using W As New Work(DPSMax:=500)
            ' 600 RTI notices against a per-file maximum of 500.
            W.Notices("RTI", Enumerable.Range(1, 600).Select(Function(I) Work.Notice("RTI", I, Work.Weekly)).ToArray())
            ' A bare dialog borrows the program-built one's folders, settings files and callbacks.
            ' It fills its combo with one Weekly item of Id 1 and records marks through SetHWM.
            Dim F As New frmDPS
            Dim Own As frmDPS = Example.Program.NewNotifications()
            F.RTINOTFolder = Own.RTINOTFolder
            F.SettingsFile = Own.SettingsFile
            F.AppSettingsFile = Own.AppSettingsFile
            F.ValidateFolder = Own.ValidateFolder
            F.LoadPRDataForDPS = Own.LoadPRDataForDPS
            F.PopPRCbo = Sub(C) SetItemData(C, C.Items.Add("Weekly"), 1)
            Dim Stored As New List(Of String)
            F.SetHWM = Sub(PRID, HWM, Typ) Stored.Add(PRID & "|" & HWM & "|" & Typ)
            F.Show()
            F.cboPayroll.SelectedIndex = 0
            F.lvCats.Items("RTI").Checked = True

            Dim Said As List(Of String) = Modal(Sub() F.OkBtn.PerformClick())
            ' Retrieval stops at 500. There is one message, one SetHWM call with mark 500, and a
            ' file of 500 notices.
            Assert.Contains("500 messages have been downloaded", Assert.Single(Said))
            Assert.Equal({"1|500|RTI"}, Stored)
            Dim Doc As New XmlDocument
            Doc.Load(Assert.Single(Files(W, "RTINOT")))
            Assert.Equal(500, Doc.SelectNodes("//*[local-name()='RTINot']").Count)
        End Using
    End Sub

    <Fact>
    Public Sub MistakesAreAnsweredAndNothingIsWritten()
        Using W As New Work(Payrolls:=3)
            W.Notices("P9", Work.Notice("P9", 10, Work.Weekly))
            Dim F As frmDPS = Opened()
            ' A category is demanded before a payroll, and viewing old messages also needs a
            ' category.
            Assert.Equal({"Please select a single category for which to return the messages for."}, Modal(Sub() F.OkBtn.PerformClick()))
            Assert.Equal({"Please Select Type Of Old Message To Be Viewed"}, Modal(Sub() F.ViewOldRTIBtn.PerformClick()))
            F.lvCats.Items("P9").Checked = True
            Assert.Equal({"Please select a payroll"}, Modal(Sub() F.OkBtn.PerformClick()))

            ' Index 2 is Refused. Its refusal comes back inside a message labelled "Description :"
            ' and no file is written, while checking for messages shows the bare text.
            F.cboPayroll.SelectedIndex = 2
            Dim Said As String = Assert.Single(Modal(Sub() F.OkBtn.PerformClick()))
            Assert.Contains("Description : Unauthorised for EmpRef " & Work.Refused, Said)
            Assert.Empty(Files(W, "P9NOT"))
            Assert.Equal({"Unauthorised for EmpRef " & Work.Refused}, Modal(Sub() F.CMsgBtn.PerformClick()))
        End Using
    End Sub

    <Fact>
    Public Sub FolderViewerListsSortsAndOpensTheSavedNotices()
        Using W As New Work
            Dim F As frmDPS = Opened(1, "P9")
            ' Names chosen so that name order and date order differ: b.xml is the older. c.txt
            ' must not be listed.
            Dim Older As String = Path.Combine(F.P9NOTFolder, "b.xml")
            Dim Newer As String = Path.Combine(F.P9NOTFolder, "a.xml")
            File.WriteAllText(Older, "<x/>")
            File.WriteAllText(Newer, "<x/>")
            File.WriteAllText(Path.Combine(F.P9NOTFolder, "c.txt"), "")
            File.SetLastWriteTime(Older, #12/10/2025#)
            File.SetLastWriteTime(Newer, #1/2/2026#)
            Dim Names = Function(V As FolderViewer) V.lvFiles.Items.Cast(Of ListViewItem)().Select(Function(I) I.Text & " " & I.SubItems(1).Text).ToArray()
            Dim Seen As New List(Of String())
            Dim Handed As String = ""
            Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' en-GB makes the date column day-first; the culture is restored in Finally.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            Try
                Modal(Sub() F.ViewOldRTIBtn.PerformClick(),
                      Sub(Form)
                          Dim V As FolderViewer = CType(Form, FolderViewer)
                          ' Calls ListView's protected On… method by reflection, so the event
                          ' fires without a real mouse.
                          Dim Raise = Sub(Name As String, E As EventArgs) GetType(ListView).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {E.GetType()}, Nothing).Invoke(V.lvFiles, {E})
                          Dim Click = Sub(Col As Integer) Raise("OnColumnClick", New ColumnClickEventArgs(Col))
                          Seen.Add({V.Text})
                          ' The first click on the date column sorts ascending (oldest first), and
                          ' the second reverses it.
                          Click(1)
                          Seen.Add(Names(V))
                          Click(1)
                          Seen.Add(Names(V))
                          ' After the reversal the top item is a.xml, so Open shows Newer's
                          ' viewer.
                          V.lvFiles.FocusedItem = V.lvFiles.Items(0)
                          V.OpenFileBtn.PerformClick()
                          ' A mouse down on row 1 followed by a double-click opens Older. A mouse
                          ' down below the rows followed by a double-click opens nothing more,
                          ' since each viewer count stays 1.
                          Dim At As Rectangle = V.lvFiles.Items(1).Bounds
                          Raise("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, At.X + 2, At.Y + 2, 0))
                          Raise("OnDoubleClick", EventArgs.Empty)
                          Raise("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, At.X + 2, At.Bottom + 40, 0))
                          Raise("OnDoubleClick", EventArgs.Empty)
                          ' With TaxCodeUpd set, Open hands the focused file and payroll Id 2 to
                          ' it instead of opening a viewer.
                          V.TaxCodeUpd = Sub(Typ, FileName, PRID) Handed = Typ & "|" & FileName & "|" & PRID
                          V.OpenFileBtn.PerformClick()
                          V.CloseBtn.PerformClick()
                      End Sub)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = Culture
            End Try
            Assert.Equal({"P9 Folder Viewer"}, Seen(0))
            Assert.Equal({"b.xml 10/12/2025", "a.xml 02/01/2026"}, Seen(1))
            Assert.Equal({"a.xml 02/01/2026", "b.xml 10/12/2025"}, Seen(2))
            Assert.Equal(1, Viewers(Newer))
            Assert.Equal(1, Viewers(Older))
            Assert.Equal("P9|" & Newer & "|2", Handed)
            Assert.False(Application.OpenForms.Cast(Of Form)().Any(Function(V) TypeOf V Is FolderViewer))
        End Using
    End Sub

    <Fact>
    Public Sub CancelClosesTheDialog()
        Using W As New Work
            Dim F As frmDPS = Opened()
            F.CancelBtn.PerformClick()
            Assert.True(F.IsDisposed)
        End Using
    End Sub

End Class
