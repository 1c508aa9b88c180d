' Stand-in for the maker's XML viewer: a window that shows the file's text.
Namespace VELROLIXXmlViewer

    Public Module XmlViewerModule
        Public ReadOnly HSDXMLViewer As New XmlViewer
    End Module

    Public Class XmlViewer

        Public Sub ShowXML(ByVal FileName As String, ByVal Modal As Boolean)
            Dim F As New Form With {.Text = FileName, .Width = 700, .Height = 500}
            F.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .WordWrap = False,
                .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = IO.File.ReadAllText(FileName)})
            If Modal Then F.ShowDialog() Else F.Show()
        End Sub

    End Class

End Namespace
