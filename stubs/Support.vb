' Stand-in for the Support module of the VB6 compatibility library, which is not to be had here.
' It keeps a number with each combo or list item, as VB6's ItemData did.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Private Class DataItem
            Public Text As String
            Public Data As Integer

            Public Overrides Function ToString() As String
                Return Text
            End Function
        End Class

        Private Function Items(ByVal Lst As ListControl) As IList
            If TypeOf Lst Is ComboBox Then Return DirectCast(Lst, ComboBox).Items
            Return DirectCast(Lst, ListBox).Items
        End Function

        Public Function GetItemData(ByVal Lst As ListControl, ByVal Index As Integer) As Integer
            Dim Item As Object = Items(Lst)(Index)
            If TypeOf Item Is DataItem Then Return DirectCast(Item, DataItem).Data
            Return 0
        End Function

        Public Sub SetItemData(ByVal Lst As ListControl, ByVal Index As Integer, ByVal Data As Integer)
            Items(Lst)(Index) = New DataItem With {.Text = GetItemString(Lst, Index), .Data = Data}
        End Sub

        Public Function GetItemString(ByVal Lst As ListControl, ByVal Index As Integer) As String
            Return Lst.GetItemText(Items(Lst)(Index))
        End Function

    End Module

End Namespace
