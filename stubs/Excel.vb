' Stand-in for Excel's automation objects (Microsoft.Office.Interop.Excel), with just the members
' DPSFunctions.SaveToXLS calls. Excel is a host program and is not rebuilt: the file work is
' handed to NPOI, so a real 97-2003 .xls workbook is written and reopened.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        ''' <summary>
        ''' Setting it shows no window in this stub, unlike Excel, where True makes the application
        ''' visible.
        ''' </summary>
        Public Property Visible As Boolean
        ''' <summary>
        ''' Fixed in this stub, whereas Excel reports the version actually installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property Workbooks As Workbooks

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike Excel, where Quit closes the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly m_App As Application

        Friend Sub New(ByVal App As Application)
            m_App = App
        End Sub

        Public Function Add() As Workbook
            Dim WB As New HSSFWorkbook
            WB.CreateSheet("Sheet1")
            Return New Workbook(m_App, WB, "")
        End Function

        Public Function Open(ByVal FileName As String) As Workbook
            Using FS As New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Return New Workbook(m_App, New HSSFWorkbook(FS), FileName)
            End Using
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_Book As HSSFWorkbook
        Private m_File As String
        Public ReadOnly Property Application As Application

        Friend Sub New(ByVal App As Application, ByVal Book As HSSFWorkbook, ByVal FileName As String)
            Application = App
            m_Book = Book
            m_File = FileName
        End Sub

        Public ReadOnly Property Worksheets(ByVal Index As Integer) As Worksheet
            Get
                Return New Worksheet(m_Book.GetSheetAt(Index - 1))
            End Get
        End Property

        ''' <summary>Only the 97-2003 format (56) is written, whatever FileFormat asks.</summary>
        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As Object = Nothing)
            m_File = FileName
            Save()
        End Sub

        Public Sub Save()
            Using FS As New System.IO.FileStream(m_File, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                m_Book.Write(FS)
            End Using
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly m_Sheet As ISheet

        Friend Sub New(ByVal Sheet As ISheet)
            m_Sheet = Sheet
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(m_Sheet, 1, 1, 1)
            End Get
        End Property

        ''' <summary>Address is a column span such as "A:S".</summary>
        Public ReadOnly Property Columns(ByVal Address As String) As Range
            Get
                Dim Parts() As String = Address.Split(":"c)
                Return New Range(m_Sheet, 1, ColumnNumber(Parts(0)), ColumnNumber(Parts(Parts.Length - 1)))
            End Get
        End Property

        Private Shared Function ColumnNumber(ByVal Letters As String) As Integer
            Dim RetVal As Integer = 0
            For Each C As Char In Letters.ToUpperInvariant()
                RetVal = RetVal * 26 + (AscW(C) - AscW("A"c) + 1)
            Next
            Return RetVal
        End Function
    End Class

    ''' <summary>A cell, or the columns FirstCol to LastCol; rows and columns count from 1.</summary>
    Public Class Range
        Private ReadOnly m_Sheet As ISheet
        Private ReadOnly m_Row, m_FirstCol, m_LastCol As Integer

        Friend Sub New(ByVal Sheet As ISheet, ByVal Row As Integer, ByVal FirstCol As Integer, ByVal LastCol As Integer)
            m_Sheet = Sheet
            m_Row = Row
            m_FirstCol = FirstCol
            m_LastCol = LastCol
        End Sub

        ''' <summary>Reading gives the cell's range; writing puts the value into the cell.</summary>
        Default Public Property Item(ByVal Row As Integer, ByVal Col As Integer) As Object
            Get
                Return New Range(m_Sheet, Row, Col, Col)
            End Get
            Set(ByVal Value As Object)
                Dim R As IRow = If(m_Sheet.GetRow(Row - 1), m_Sheet.CreateRow(Row - 1))
                Dim C As ICell = R.CreateCell(Col - 1)
                ' Every value is stored as text through CStr, whereas Excel keeps numbers and
                ' dates as such.
                If Value IsNot Nothing Then C.SetCellValue(CStr(Value))
            End Set
        End Property

        Public ReadOnly Property Address As String
            Get
                ' Only the first cell's address, so a column span such as A:S gives "$A$1" where
                ' Excel would give "$A:$S".
                Return "$" & ColumnLetters(m_FirstCol) & "$" & m_Row
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Widens each column to its longest text.</summary>
        Public Sub AutoFit()
            For Col As Integer = m_FirstCol - 1 To m_LastCol - 1
                Dim Longest As Integer = 0
                For Each R As IRow In m_Sheet
                    Dim C As ICell = R.GetCell(Col)
                    ' Widths come from character counts, not from the rendered text as in Excel's
                    ' AutoFit.
                    If C IsNot Nothing Then Longest = Math.Max(Longest, C.ToString().Length)
                Next
                m_Sheet.SetColumnWidth(Col, Math.Min(255, Longest + 2) * 256)
            Next
        End Sub

        Private Shared Function ColumnLetters(ByVal Col As Integer) As String
            Dim RetVal As String = ""
            Do While Col > 0
                RetVal = ChrW(AscW("A"c) + (Col - 1) Mod 26) & RetVal
                Col = (Col - 1) \ 26
            Loop
            Return RetVal
        End Function
    End Class

End Namespace
