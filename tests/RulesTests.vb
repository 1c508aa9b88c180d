Imports Microsoft.VisualBasic.Compatibility.VB6

''' <summary>The rules the dialogs rest on.</summary>
Public Class RulesTests

    <Fact>
    Public Sub EachDialogShowsWithItsIcon()
        Using W As New Work
            Dim Forms() As Form = {Example.Program.NewNotifications(), Example.Program.NewExport(), New FolderViewer}
            For Each F As Form In Forms
                F.Show()
                Assert.NotNull(F.Icon)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Puts X and Y in column 1 of two items, and Sign reduces the result to -1, 0 or 1.
    ''' </summary>
    Private Shared Function Compare(ByVal S As ListViewColumnSorter, ByVal X As String, ByVal Y As String) As Integer
        Return Math.Sign(S.Compare(New ListViewItem({"", X}), New ListViewItem({"", Y})))
    End Function

    <Fact>
    Public Sub ColumnSorterOrdersDatesNumbersRangesAndText()
        Dim S As New ListViewColumnSorter With {.SortColumn = 1, .Order = SortOrder.Ascending}
        ' Dates compare as dates, numbers as numbers and text without regard to case. Without
        ' DataRangeCol, ranges compare as text, so "…31" sorts before "…5".
        Assert.Equal(1, Compare(S, "2026-1-10", "2026-1-9"))
        Assert.Equal(-1, Compare(S, "9", "10"))
        Assert.Equal(1, Compare(S, "b", "A"))
        Assert.Equal(-1, Compare(S, "2026-1-1 - 2026-1-31", "2026-1-1 - 2026-1-5"))
        ' As ranges they compare by start, then by end. Descending flips every result, and None
        ' makes all equal.
        S.DataRangeCol = 1
        Assert.Equal(1, Compare(S, "2026-1-1 - 2026-1-31", "2026-1-1 - 2026-1-5"))
        Assert.Equal(-1, Compare(S, "2026-1-9 - 2026-1-31", "2026-1-10 - 2026-1-11"))
        S.Order = SortOrder.Descending
        Assert.Equal(-1, Compare(S, "b", "A"))
        Assert.Equal(-1, Compare(S, "2026-1-1 - 2026-1-31", "2026-1-1 - 2026-1-5"))
        S.Order = SortOrder.None
        Assert.Equal(0, Compare(S, "b", "A"))
        Assert.Equal(0, Compare(S, "2026-1-1 - 2026-1-31", "2026-1-1 - 2026-1-5"))
    End Sub

    <Fact>
    Public Sub MaxRecordsPerFileFallsBackTo100000()
        Using W As New Work
            Dim SF As String = Path.Combine(W.Folder, "Settings.xml")
            Dim Max = Function(Node As String)
                          File.WriteAllText(SF, "<HSDRTI>" & Node & "</HSDRTI>")
                          Return GetMaxRecPerDPSFile(SF)
                      End Function
            ' The value is trimmed, and a missing, zero or non-numeric value falls back to 100000.
            Assert.Equal(250L, Max("<DPSMax> 250 </DPSMax>"))
            Assert.Equal(100000L, Max(""))
            Assert.Equal(100000L, Max("<DPSMax>0</DPSMax>"))
            Assert.Equal(100000L, Max("<DPSMax>many</DPSMax>"))

            File.WriteAllText(SF, "<HSDRTI><DPSMax>7</DPSMax></HSDRTI>")
            Dim Here As String = Environment.CurrentDirectory
            ' The AdvSettings overload finds Settings.xml through the current directory, so the
            ' test moves there and restores it.
            Environment.CurrentDirectory = W.Folder
            Try
                Assert.Equal(7L, GetMaxRecPerDPSFile(New VELROLIXAdvancedSettings.AdvSettings With {.UserSettingsFile = "User.xml"}))
            Finally
                Environment.CurrentDirectory = Here
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SToBTakesOnlyTheTrueWords()
        ' These count as true whatever their case; a leading space, "0", "no" and empty count as
        ' false.
        For Each S As String In {"1", "TRUE", "yes", "t", "Y", "x"}
            Assert.True(SToB(S), S)
        Next
        For Each S As String In {" yes", "0", "no", ""}
            Assert.False(SToB(S), S)
        Next
    End Sub

    <Fact>
    Public Sub SetComboOnIDSelectsTheFirstMatchOrLeavesTheChoice()
        Dim C As New ComboBox
        ' Ids 5, 7 and 7: the first 7 is chosen (index 1), and an Id with no match keeps the
        ' current choice.
        For Each Id As Integer In {5, 7, 7}
            SetItemData(C, C.Items.Add("Payroll " & C.Items.Count), Id)
        Next
        SetComboOnID(C, 7)
        Assert.Equal(1, C.SelectedIndex)
        SetComboOnID(C, 9)
        Assert.Equal(1, C.SelectedIndex)
    End Sub

End Class
