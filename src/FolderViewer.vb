' Lists the XML files in one category folder in a sortable list view and opens the one the user
' picks. Setting CatType picks that category's folder from the public folder fields, sets the
' caption and refills the list, so those fields must be assigned before CatType. Double-click
' opens the item under the last mouse-down point, and the Open button opens the focused item. P6
' and P9 files go to TaxCodeUpd with the category and PRID when it is set; other files go to the
' XML viewer.
Option Strict Off
Option Explicit On
Imports System.IO
Imports VB = Microsoft.VisualBasic
Friend Class FolderViewer
	Inherits System.Windows.Forms.Form
	Private m_Type As String
	Private Path As String
	''' <summary>
	''' Last mouse-down position in lvFiles, read by the double-click handler to find the clicked
	''' item.
	''' </summary>
	Dim curX As Single
	Dim curY As Single
	Dim lvwColumnSorter As ListViewColumnSorter
	Public RTINOTFolder As String
	Public P9NOTFolder As String
	Public P6NOTFolder As String
	Public SL1NOTFolder As String
	Public SL2NOTFolder As String
	Public PGL1NOTFolder As String
	Public PGL2NOTFolder As String
	Public ARNOTFolder As String
	Public NOTNOTFolder As String
	Public TaxCodeUpd As TaxCodesUpd
	Public PRID As Long
	Private Sub lvFiles_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvFiles.ColumnClick
		
		' Determine whether the column is the same as the last column clicked.
		If e.Column = lvwColumnSorter.SortColumn Then
			' Reverse the current sort direction for this column.
			If lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending Then
				lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Descending
			Else
				lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
			End If
		Else
			' Set the column number that is to be sorted; default to ascending.
			lvwColumnSorter.SortColumn = e.Column
			lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
		End If
		
		' Perform the sort with these new sort options.
		lvFiles.Sort()
		
	End Sub
	
	''' <summary>
	''' Caption prefix for the category, matched without regard to case and ending in a space, so
	''' "p6" gives "P6/P6B Folder Viewer" and an unknown type gives just "Folder Viewer".
	''' </summary>
	Private ReadOnly Property CatDesc() As String
		Get
			Select Case UCase(m_Type)
				Case "RTI"
					CatDesc = "RTI "
				Case "P9"
					CatDesc = "P9 "
				Case "P6"
					CatDesc = "P6/P6B "
				Case "SL1"
					CatDesc = "SL1 "
				Case "SL2"
					CatDesc = "SL2 "
				Case "PGL1"
					CatDesc = "PGL1 "
				Case "PGL2"
					CatDesc = "PGL2 "
				Case "AR"
					CatDesc = "Annual Reminders "
				Case "NOT"
					CatDesc = "Notifications "
				Case Else
					CatDesc = ""
			End Select 
		End Get
	End Property
	Public Property CatType() As String
		Get
			CatType = m_Type
		End Get
		Set(ByVal Value As String)
			m_Type = Value
			Text = CatDesc & "Folder Viewer"
			SetPath()
		End Set
	End Property
	
	Private Sub SetPath()
		
		' An unknown type empties Path, so PopList leaves the list empty.
		Select Case UCase(m_Type)
			Case "RTI"
				Path = RTINOTFolder
			Case "P9"
				Path = P9NOTFolder
			Case "P6"
				Path = P6NOTFolder
			Case "SL1"
				Path = SL1NOTFolder
			Case "SL2"
				Path = SL2NOTFolder
			Case "PGL1"
				Path = PGL1NOTFolder
			Case "PGL2"
				Path = PGL2NOTFolder
			Case "AR"
				Path = ARNOTFolder
			Case "NOT"
				Path = NOTNOTFolder
			Case Else
				Path = ""
		End Select 
		
		PopList()
		
	End Sub
	
	Private Sub CloseBtn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CloseBtn.Click
		
		Close()
		
	End Sub
	
	Private Sub PopList()
		Dim DirEntry As String
		Dim DateString As Date
		
		lvFiles.Items.Clear()
		
		' The pattern is joined straight onto Path, so the folder needs a trailing separator:
		' "C:\Out\" searches "C:\Out\*.xml".
		If Path <> "" And Path <> "\" Then
			DirEntry = Dir(Path & "*.xml")
			
			Do While DirEntry <> ""
				With lvFiles.Items.Add(DirEntry)
					' Tag keeps the full path that OpenItem later reads.
					.Tag = Path & DirEntry
					' Second column shows DateString after GetFileDates as day/month/year.
					GetFileDates(.Tag, DateString)
					If .SubItems.Count > 1 Then
						.SubItems(1).Text = Format(DateString, "dd/MM/yyyy")
					Else
						.SubItems.Add(Format(DateString, "dd/MM/yyyy"))
					End If
				End With
				' Dir with no argument returns the next match of the same search, and "" once none
				' remain.
				DirEntry = Dir
			Loop 
		End If
	End Sub
	
	Private Sub lvFiles_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lvFiles.DoubleClick
		Dim itm As System.Windows.Forms.ListViewItem = lvFiles.GetItemAt(curX, curY)
		If Not itm Is Nothing Then OpenItem(itm)
	End Sub
	
	Private Sub lvFiles_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lvFiles.MouseDown
		curX = eventArgs.X
		curY = eventArgs.Y
	End Sub
	
	Private Sub OpenFileBtn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OpenFileBtn.Click
		If Not lvFiles.FocusedItem Is Nothing Then OpenItem(lvFiles.FocusedItem)
	End Sub
	
    Private Sub OpenItem(ByRef itm As System.Windows.Forms.ListViewItem)
        Dim strPath As String = itm.Tag
        If strPath <> "" Then
            ' Unlike SetPath, this test is case-sensitive, so a CatType of "p6" goes to the XML
            ' viewer.
            If TaxCodeUpd Is Nothing Or (CatType <> "P6" And CatType <> "P9") Then
                With VELROLIXXmlViewer.HSDXMLViewer
                    .ShowXML(strPath, False)
                End With
            Else
                TaxCodeUpd.Invoke(CatType, strPath, PRID)
            End If
        End If
    End Sub
	
	Private Sub FolderViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		
		' Create an instance of a ListView column sorter and assign it
		' to the ListView control.
		lvwColumnSorter = New ListViewColumnSorter
		
		' ColumnClick uses lvwColumnSorter, which exists only once Load has run.
		lvFiles.ListViewItemSorter = lvwColumnSorter
		
	End Sub
End Class
