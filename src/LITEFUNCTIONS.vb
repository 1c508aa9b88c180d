' Module of small UI and settings helpers: reading a record limit from a settings XML file,
' selecting a combo or list item by its item data, reading a file's last write time, and turning
' flag strings into booleans. The settings-object overload of GetMaxRecPerDPSFile only builds a
' path and passes it to the string overload.
Option Strict On
Imports Microsoft.VisualBasic
Imports System
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Xml
Imports System.Data.SqlClient

Public Module LiteFunctions

    Private Declare Ansi Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Public Function GetMaxRecPerDPSFile(ByVal Adv As VELROLIXAdvancedSettings.AdvSettings) As Long
        Dim ThisFile As String = Adv.UserSettingsFile
        ' Keeps the user settings file's folder, trailing backslash included, so "C:\App\User.xml"
        ' becomes "C:\App\Settings.xml"; with no backslash, InStrRev gives 0 and the path is just
        ' "Settings.xml".
        ThisFile = Mid(ThisFile, 1, InStrRev(ThisFile, "\")) & "Settings.xml"
        Return GetMaxRecPerDPSFile(ThisFile)
    End Function

    Public Function GetMaxRecPerDPSFile(ByVal SF As String) As Long
        GetMaxRecPerDPSFile = 0
        Dim XDom As XmlDocument
        XDom = New XmlDocument
        XDom.Load(SF)
        Dim LN As XmlNode
        LN = XDom.SelectSingleNode("HSDRTI/DPSMax")
        If (Not (LN Is Nothing)) Then
            Dim N As String
            N = Trim(LN.InnerText)
            If IsNumeric(N) Then GetMaxRecPerDPSFile = CLng(N)
        End If
        ' A missing node, non-numeric text, or a zero or negative value all give the default of
        ' 100000.
        If GetMaxRecPerDPSFile <= 0 Then GetMaxRecPerDPSFile = 100000
    End Function

    Public Sub SetComboOnID(ByVal cbo As ComboBox, ByVal id As Long)
        For I As Integer = 0 To cbo.Items.Count - 1
            ' Stops at the first item whose item data matches; if none match, the current
            ' selection is left as it was.
            If Support.GetItemData(cbo, I) = id Then
                cbo.SelectedIndex = I
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>Sets D to the date the file was last written.</summary>
    Public Sub GetFileDates(ByVal FN As String, ByRef D As Date)
        D = System.IO.File.GetLastWriteTime(FN)
    End Sub

    Public Sub SetLstOnID(ByVal cbo As ListBox, ByVal id As Long)
        For I As Integer = 0 To cbo.Items.Count - 1
            If Support.GetItemData(cbo, I) = id Then
                cbo.SelectedIndex = I
                Exit Sub
            End If
        Next
    End Sub


    ' Usage: SToB(S), where S = string
    ' Returns True if S="1, TRUE, YES, T, Y, X"
    ' Returns False otherwise

    Public Function SToB(ByRef S As String) As Boolean
        SToB = False
        ' UCase makes the match case-insensitive, so "yes" and "Yes" also return True.
        Select Case UCase(S)
            Case "1", "TRUE", "YES", "T", "Y", "X"
                SToB = True
        End Select
    End Function

End Module
