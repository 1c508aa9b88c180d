Imports VB = Microsoft.VisualBasic
''' --------------------------------------------------------------------------------
''' Class:	    ListViewColumnSorter
''' 
''' <summary>
''' This class is an implementation of the 'IComparer' interface.
''' </summary>
''' --------------------------------------------------------------------------------
Public Class ListViewColumnSorter
    Implements System.Collections.IComparer

    Private ColumnToSort As Integer
    Private OrderOfSort As SortOrder
    Private ObjectCompare As System.Collections.CaseInsensitiveComparer
    ''' <summary>
    ''' -1 matches no column, since column indexes start at 0, so date-range ordering stays off
    ''' until a column is assigned.
    ''' </summary>
    Public DataRangeCol As Integer = -1

    Public Sub New()
        ColumnToSort = 0
        OrderOfSort = SortOrder.None
        ObjectCompare = New System.Collections.CaseInsensitiveComparer()
    End Sub

    ''' <summary>
    ''' This method is inherited from the IComparer interface.  It compares the two objects passed Using a case insensitive comparison.
    ''' </summary>
    ''' <param name="x">First object to be compared</param>
    ''' <param name="y">Second object to be compared</param>
    ''' <returns>The result of the comparison. "0" if equal, negative if 'x' is less than 'y' and positive if 'x' is greater than 'y'</returns>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim compareResult As Integer
        Dim listviewX, listviewY As ListViewItem
        ' Cast the objects to be compared To ListViewItem objects
        listviewX = DirectCast(x, ListViewItem)
        listviewY = DirectCast(y, ListViewItem)
        ' Compare the two items
        If IsDate(listviewX.SubItems(ColumnToSort).Text) And IsDate(listviewY.SubItems(ColumnToSort).Text) Then
            Dim X_Date As Date = listviewX.SubItems(ColumnToSort).Text
            Dim Y_Date As Date = listviewY.SubItems(ColumnToSort).Text
            compareResult = ObjectCompare.Compare(X_Date, Y_Date)
        ElseIf IsNumeric(listviewX.SubItems(ColumnToSort).Text) And IsNumeric(listviewY.SubItems(ColumnToSort).Text) Then
            Dim X_Dec As Decimal = listviewX.SubItems(ColumnToSort).Text
            Dim Y_Dec As Decimal = listviewY.SubItems(ColumnToSort).Text
            compareResult = ObjectCompare.Compare(X_Dec, Y_Dec)
        Else
            ' Date-range ordering applies only when DataRangeCol is the column being sorted and
            ' both cells split into two valid dates. Any other pair is compared as
            ' case-insensitive text.
            If (ColumnToSort = DataRangeCol) AndAlso
                IsDateRange(listviewX.SubItems(ColumnToSort).Text) AndAlso
                IsDateRange(listviewY.SubItems(ColumnToSort).Text) Then
                ' When sorting a date-range column, first sort by Start Date, then by End Date
                Dim X_DR As String, X_Start, X_End As Date
                Dim Y_DR As String, Y_Start, Y_End As Date
                Dim DateComp As Integer
                X_DR = listviewX.SubItems(ColumnToSort).Text
                X_Start = GetStart(X_DR)
                X_End = GetEnd(X_DR)

                Y_DR = listviewY.SubItems(ColumnToSort).Text
                Y_Start = GetStart(Y_DR)
                Y_End = GetEnd(Y_DR)

                DateComp = ObjectCompare.Compare(X_Start, Y_Start)
                If DateComp = 0 Then
                    DateComp = ObjectCompare.Compare(X_End, Y_End)
                End If
                compareResult = DateComp
            Else
                compareResult = ObjectCompare.Compare(listviewX.SubItems(ColumnToSort).Text, listviewY.SubItems(ColumnToSort).Text)
            End If
        End If
        ' Calculate correct return value based on object comparison
        If OrderOfSort = SortOrder.Ascending Then
            Return compareResult
        ElseIf OrderOfSort = SortOrder.Descending Then
            Return (-compareResult)
        Else
            ' Return '0' To indicate they are equal
            Return 0
        End If
    End Function


    Private Function IsDateRange(ByVal S As String) As Boolean
        If S = "" Then
            IsDateRange = False
        Else
            Dim J() As String
            ' The limit of 2 keeps any later " - " inside the second part. For example, "1/1/2020
            ' - 1/31/2020" gives two parts, while text without the separator gives one part and
            ' UBound 0.
            J = Split(S, " - ", 2)
            If UBound(J) = 0 Then
                IsDateRange = False
            ElseIf IsDate(J(0)) AndAlso IsDate(J(1)) Then
                IsDateRange = True
            Else
                IsDateRange = False
            End If
        End If
    End Function

    Private Function GetStart(ByVal S As String) As Date
        Dim J() As String
        J = Split(S, " - ", 2)
        ' This relies on implicit String-to-Date conversion, so call it only after IsDateRange has
        ' accepted S.
        Return J(0)
    End Function

    Private Function GetEnd(ByVal S As String) As Date
        Dim J() As String
        J = Split(S, " - ", 2)
        Return J(1)
    End Function


    ''' <summary>
    ''' Gets or sets the number of the column To which to apply the sorting operation (Defaults to '0').
    ''' </summary>
    Public Property SortColumn() As Integer
        Set
            ColumnToSort = Value
        End Set
        Get
            Return ColumnToSort
        End Get
    End Property

    ''' <summary>
    ''' Gets Or sets the order of sorting to apply (for example, 'Ascending' Or 'Descending').
    ''' </summary>
    Public Property Order() As SortOrder
        Set
            OrderOfSort = Value
        End Set
        Get
            Return OrderOfSort
        End Get
    End Property

End Class
