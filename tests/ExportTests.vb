Imports NPOI.HSSF.UserModel

''' <summary>The Export Notifications dialog, as the example program opens it with "export".</summary>
Public Class ExportTests

    ''' <summary>
    ''' Shows the dialog so its load handling runs before a category is ticked. An empty Category
    ''' leaves the list as loaded, which the validation and settings tests need.
    ''' </summary>
    Private Shared Function Opened(ByVal Category As String) As frmDPSExp
        Dim F As frmDPSExp = Example.Program.NewExport()
        F.Show()
        If Category <> "" Then F.lvCats.Items(Category).Checked = True
        Return F
    End Function

    ''' <summary>
    ''' Sorting by last write time puts the files in the order the export wrote them, so the
    ''' index-based checks in the tests line up with payroll order.
    ''' </summary>
    Private Shared Function Exports(ByVal W As Work) As String()
        Return Directory.GetFiles(Path.Combine(W.Folder, "Exports")).OrderBy(Function(F) File.GetLastWriteTime(F)).ToArray()
    End Function

    ''' <summary>
    ''' Writes three P9 notices: sequences 10 and 20 for the Weekly reference and 30 for the Monthly
    ''' one. The Refused payroll gets none.
    ''' </summary>
    Private Shared Sub ThreePayrollsOfP9(ByVal W As Work)
        W.Notices("P9", Work.Notice("P9", 10, Work.Weekly), Work.Notice("P9", 20, Work.Weekly), Work.Notice("P9", 30, Work.Monthly))
    End Sub

    ''' <summary>
    ''' The error text the tests expect for the third payroll, whether it lands in XML, CSV or a
    ''' spreadsheet.
    ''' </summary>
    Private Const Refusal As String = "Unauthorised for EmpRef " & Work.Refused

    ''' <summary>
    ''' Three payrolls are asked, but the third is refused. That leaves 3 notices over Weekly and
    ''' Monthly, hence "3 messages retrieved for 2 payrolls.", and one file for each payroll.
    ''' </summary>
    <Fact>
    Public Sub XmlOneFilePerPayrollWithAnErrorRecordForTheRefusedOne()
        Using W As New Work(Payrolls:=3)
            ThreePayrollsOfP9(W)
            Dim F As frmDPSExp = Opened("P9")
            Assert.Equal({"3 messages retrieved for 2 payrolls."}, Modal(Sub() F.ExportBtn.PerformClick()))
            Dim Files() As String = Exports(W)
            ' Each name is cut just past the underscore before its first "_2". This keeps the
            ' category and the slash-free employer reference and drops the rest of the name.
            Assert.Equal({"P9_123AB456_", "P9_475ZT12345_", "P9_999ZZ999_"}, Files.Select(Function(N) Path.GetFileName(N).Substring(0, Path.GetFileName(N).IndexOf("_2") + 1)))
            Dim Docs As XmlDocument() = Files.Select(Function(N)
                                                          Dim D As New XmlDocument
                                                          D.Load(N)
                                                          Return D
                                                      End Function).ToArray()
            ' The Weekly file holds both its notices and the Monthly file its single one, each as
            ' a direct child of the root.
            Assert.Equal(2, Docs(0).SelectNodes("/*/*[local-name()='CodingNoticeP9']").Count)
            Assert.Equal(1, Docs(1).SelectNodes("/*/*[local-name()='CodingNoticeP9']").Count)
            ' The refused payroll still gets a file, carrying only the error flag and message.
            Assert.Equal("1", Docs(2).SelectSingleNode("//*[local-name()='Error']").InnerText)
            Assert.Equal(Refusal, Docs(2).SelectSingleNode("//*[local-name()='ErrorMessage']").InnerText)
            ' Each mark moves to the highest sequence exported for that payroll: 20 for Weekly
            ' (10, 20) and 30 for Monthly. These values are read back from Payrolls.xml.
            Assert.Equal(20L, W.HWM("P9", 1))
            Assert.Equal(30L, W.HWM("P9", 2))
        End Using
    End Sub

    <Fact>
    Public Sub XmlCombinedIsOneBatchOfEachPayrollsData()
        ' A stored MultiPayrollPerFile of "1" shows as an unticked one-file-per-payroll box, and
        ' the export writes a single combined file.
        Using W As New Work(Payrolls:=3, MultiPayrollPerFile:="1")
            ThreePayrollsOfP9(W)
            Dim F As frmDPSExp = Opened("P9")
            Assert.False(F.chkOFPP.Checked)
            Modal(Sub() F.ExportBtn.PerformClick())
            Dim D As New XmlDocument
            D.Load(Assert.Single(Exports(W)))
            Assert.Equal("DPSbatch", D.DocumentElement.Name)
            Dim Data As XmlNodeList = D.SelectNodes("DPSbatch/*[local-name()='DPSdata']")
            ' The batch holds one DPSdata per payroll in payroll order, with 2, 1 and 0 notices.
            ' The last one carries only the refusal under its header.
            Assert.Equal({2, 1, 0}, Data.Cast(Of XmlNode)().Select(Function(N) N.SelectNodes("*[local-name()='CodingNoticeP9']").Count))
            Assert.Equal(Refusal, Data(2).SelectSingleNode("*/*[local-name()='ErrorMessage']").InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub CsvRowsPerPayrollAndAppendedWhenCombined()
        ' Fourteen quoted columns. SequenceNumber is index 2, EmployerRef index 4 and ErrorMessage
        ' the last.
        Const Header As String = """FormType"",""IssueDate"",""SequenceNumber"",""TaxYearEnd"",""EmployerRef"",""Title"",""Forename"",""Surname"",""NINO"",""WorksNumber"",""EffectiveDate"",""TaxCode"",""Week1Month1Indicator"",""ErrorMessage"""
        ' DPSMax is 1, yet three files come out, one per payroll, and the first holds the header
        ' plus both Weekly rows.
        Using W As New Work(DPSMax:=1, Payrolls:=3, Format:="CSV")
            ThreePayrollsOfP9(W)
            Dim F As frmDPSExp = Opened("P9")
            Modal(Sub() F.ExportBtn.PerformClick())
            Dim Files() As String = Exports(W)
            Assert.Equal(3, Files.Length)
            Assert.Equal(Header, File.ReadAllLines(Files(0))(0))
            Assert.Equal(3, File.ReadAllLines(Files(0)).Length)

            ' Deleting the files and zeroing both marks lets the second export retrieve the same
            ' three notices. With the marks left at 20 and 30, nothing above them would come back.
            For Each N As String In Files
                File.Delete(N)
            Next
            F.DataCon.HighWaterMark("P9", 1) = 0
            F.DataCon.HighWaterMark("P9", 2) = 0
            ' Unticking the box switches to a combined file: all payrolls' rows are appended under
            ' one header.
            F.chkOFPP.Checked = False
            Modal(Sub() F.ExportBtn.PerformClick())
            Dim Lines() As String = File.ReadAllLines(Assert.Single(Exports(W)))
            ' Five lines: the header, the notices in sequence order 10, 20 and 30, then one error
            ' row for the refused payroll.
            Assert.Equal(5, Lines.Length)
            Assert.Equal({"10", "20", "30"}, Lines.Skip(1).Take(3).Select(Function(L) L.Split(","c)(2).Trim(""""c)))
            ' The error row is empty except for EmployerRef and ErrorMessage. That is 4 empty
            ' cells, the reference, 8 more empty cells, then the message: 14 cells, matching the
            ' header.
            Assert.Equal("""""," & """""," & """""," & """""," & """" & Work.Refused & """," & String.Join(",", Enumerable.Repeat("""""", 8)) & ",""" & Refusal & """", Lines(4))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelRowsAreAppendedBelowEarlierPayrolls()
        Using W As New Work(Payrolls:=3, Format:="XLS", MultiPayrollPerFile:="1")
            ThreePayrollsOfP9(W)
            Dim F As frmDPSExp = Opened("P9")
            Assert.Equal({"3 messages retrieved for 2 payrolls."}, Modal(Sub() F.ExportBtn.PerformClick()))
            Dim Sheet As NPOI.SS.UserModel.ISheet
            Using S As New FileStream(Assert.Single(Exports(W)), FileMode.Open)
                Sheet = New HSSFWorkbook(S).GetSheetAt(0)
            End Using
            ' LastRowNum is zero-based, so 4 means five rows: the header, three notices and the
            ' error row.
            Assert.Equal(4, Sheet.LastRowNum)
            Assert.Equal({"SequenceNumber", "10", "20", "30", ""}, Enumerable.Range(0, 5).Select(Function(R) Sheet.GetRow(R).GetCell(2).StringCellValue))
            ' The spreadsheet keeps the CSV layout: the reference sits in cell 4 and the message
            ' in cell 13 of the error row.
            Assert.Equal(Work.Refused, Sheet.GetRow(4).GetCell(4).StringCellValue)
            Assert.Equal(Refusal, Sheet.GetRow(4).GetCell(13).StringCellValue)
        End Using
    End Sub

    <Fact>
    Public Sub ChecksAskForCategoryFormatAndFolder()
        Using W As New Work
            ThreePayrollsOfP9(W)
            Dim F As frmDPSExp = Opened("")
            ' The checks run in order: category, then format, then folder. Each step fixes only
            ' the previous complaint to reach the next one.
            Assert.Equal({"Please select a notification category."}, Modal(Sub() F.ExportBtn.PerformClick()))
            F.lvCats.Items("P9").Checked = True
            ' Unticking XML without ticking another option leaves no format chosen.
            F.optXML.Checked = False
            Assert.Equal({"Please select the format of the export file."}, Modal(Sub() F.ExportBtn.PerformClick()))
            F.optCSV.Checked = True
            F.DefPath = ""
            Assert.Equal({"Please select a location to save the export file to."}, Modal(Sub() F.ExportBtn.PerformClick()))
            ' For a folder that does not exist, one message is shown (its text isn't pinned).
            ' Nothing is exported and the Weekly mark stays at 0.
            F.DefPath = Path.Combine(W.Folder, "Gone")
            Assert.Single(Modal(Sub() F.ExportBtn.PerformClick()))
            Assert.Empty(Exports(W))
            Assert.Equal(0L, W.HWM("P9", 1))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingRemembersFormatAndFileMode()
        ' A lower-case "csv" still selects the CSV option.
        Using W As New Work(Format:="csv", MultiPayrollPerFile:="1")
            Dim F As frmDPSExp = Opened("")
            Assert.True(F.optCSV.Checked)
            Assert.False(F.chkOFPP.Checked)
            F.optExcel.Checked = True
            F.chkOFPP.Checked = True
            ' Cancel disposes the form and saves the settings. Excel is stored as "XLS", and a
            ' ticked box as "0", the inverse of the box.
            F.CancelBtn.PerformClick()
            Assert.True(F.IsDisposed)
            Dim D As New XmlDocument
            D.Load(W.UserSettings)
            Assert.Equal("XLS", D.SelectSingleNode("HSDRTI/DPS/Format").InnerText)
            Assert.Equal("0", D.SelectSingleNode("HSDRTI/DPS/MultiPayrollPerFile").InnerText)
            ' A second dialog reads the saved choices back.
            Dim G As frmDPSExp = Opened("")
            Assert.True(G.optExcel.Checked)
            Assert.True(G.chkOFPP.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsTakesTheChosenFolderOnlyOnOK()
        Using W As New Work
            Dim F As frmDPSExp = Opened("")
            Dim Start As String = F.Folder.Text
            Dim Chosen As String = Directory.CreateDirectory(Path.Combine(W.Folder, "Chosen")).FullName
            Dim Shown As String = ""
            ' The first answer picks a folder in the selector but cancels, so the dialog's folder
            ' must not change.
            Modal(Sub() F.SaveAsBtn.PerformClick(), Sub(D)
                                                         Dim FS As frmFoldSel = CType(D, frmFoldSel)
                                                         Shown = FS.Text & "|" & FS.Path
                                                         FS.SetPath(Chosen)
                                                         FS.CancelBtn.PerformClick()
                                                     End Sub)
            ' The selector's title has three leading spaces, and it opens at the dialog's current
            ' folder.
            Assert.Equal("   Save As|" & Start, Shown)
            Assert.Equal(Start, F.Folder.Text)
            Modal(Sub() F.SaveAsBtn.PerformClick(), Sub(D)
                                                         CType(D, frmFoldSel).SetPath(Chosen)
                                                         CType(D, frmFoldSel).OkBtn.PerformClick()
                                                     End Sub)
            Assert.Equal(Chosen, F.Folder.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DefPathDropsOneTrailingBackslashButNotADrivesRoot()
        Using W As New Work
            Dim F As frmDPSExp = Opened("")
            ' Of two trailing backslashes only one is dropped, and a drive root keeps its
            ' backslash.
            F.DefPath = "D:\Exports\\"
            Assert.Equal("D:\Exports\", F.DefPath)
            F.DefPath = "C:\"
            Assert.Equal("C:\", F.DefPath)
        End Using
    End Sub

    ''' <summary>
    ''' Each case gives a category, its expected rows joined by "|", and the index of EmployerRef in
    ''' its error row. SL1, SL2 and the PGL rows have no FormType cell, so their reference is at
    ''' index 3. RTI adds a GEN row from the generic notification. Dates come out day-first, P9's
    ''' indicator 'X' becomes "yes" with the regime prefixed to the code, and P6 amounts get two
    ''' decimals.
    ''' </summary>
    <Theory>
    <InlineData("P9", "P9|01/05/2026|10|2027|123/AB456|Ms|Ann Marie|Lee|AB123456C|W10|06/04/2026|S1257L|yes|", 4)>
    <InlineData("P6", "P6|01/05/2026|10|2027|123/AB456|Ms|Ann Marie|Lee|AB123456C|W10|06/04/2026|1100L||1234.50|200.00|", 4)>
    <InlineData("SL1", "01/05/2026|10|2027|123/AB456|Ms|Ann Marie|Lee|AB123456C|W10|06/04/2026|02|", 3)>
    <InlineData("SL2", "01/05/2026|10|2027|123/AB456|Ms|Ann Marie|Lee|AB123456C|W10|06/04/2026|", 3)>
    <InlineData("PGL1", "01/05/2026|10|2027|123/AB456|Ms|Ann Marie|Lee|AB123456C|W10|06/04/2026|", 3)>
    <InlineData("PGL2", "01/05/2026|10|2027|123/AB456|Ms|Ann Marie|Lee|AB123456C|W10|06/04/2026|", 3)>
    <InlineData("RTI", "RTI|01/05/2026|10|123/AB456|Ms|Ann|A|Lee||AB123456C|W10|AB123456D|70||||||" & vbLf &
                       "GEN|01/05/2026|11|123/AB456||Ann Marie||Lee|14/03/1980|AB123456C||||41|Late filing|Filed ""late""|05/04/2026|Acme|", 3)>
    Public Sub SpreadsheetColumnsOfEachCategoryAndItsErrorRow(ByVal Typ As String, ByVal Rows As String, ByVal RefColumn As Integer)
        Using W As New Work
            Example.Program.NewExport()
            ' Head carries the refused reference and the error flag. Doc appends the notices after
            ' it, while Err keeps the header alone so its error row can be checked.
            Dim Head As String = "<DPSdata xmlns='http://www.govtalk.gov.uk/taxation/DPSwrapper/1'><DPSheader><Entity>" & Work.Refused & "</Entity><Error>1</Error><ErrorMessage>" & Refusal & "</ErrorMessage></DPSheader>"
            Dim Notices As String = Work.Notice(Typ, 10, Work.Weekly) & If(Typ = "RTI", Work.Generic(11, Work.Weekly), "")
            Dim Doc As New XmlDocument, Err As New XmlDocument
            Doc.LoadXml(Head & Notices & "</DPSdata>")
            Err.LoadXml(Head & "</DPSdata>")
            Dim NoL As Long
            ' SaveCSVFileA writes under W.Folder and returns the file path. NoL receives the data
            ' row count, which must equal the line count less the header.
            Dim Lines() As String = File.ReadAllLines(SaveCSVFileA(Doc, Typ, "", W.Folder, NoL, False))
            ' Strips a line's outer quotes, turns each "," separator into "|" and undoes doubled
            ' quotes. For example, "a","b ""c""" becomes a|b "c".
            Dim Cells = Function(L As String) L.Substring(1, L.Length - 2).Replace(""",""", "|").Replace("""""", """")
            Assert.Equal(Rows, String.Join(vbLf, Lines.Skip(1).Select(Cells)))
            Assert.Equal(Lines.Length - 1, NoL)

            ' The header-only document's file has a single data line, the error row, at index 1.
            Dim ErrRow() As String = Cells(File.ReadAllLines(SaveCSVFileA(Err, Typ, "", W.Folder, NoL, True))(1)).Split("|"c)
            Assert.Equal(Work.Refused, ErrRow(RefColumn))
            Assert.Equal(Refusal, ErrRow.Last())
            ' Every cell except the reference and the message is empty.
            Assert.Equal(ErrRow.Length - 2, ErrRow.Count(Function(C) C = ""))
        End Using
    End Sub

End Class
