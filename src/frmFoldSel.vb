''' <summary>
''' Folder chooser: the folder's path, its sub-folders (double-click one, or "..", to move) and
''' OK or Cancel. IsOK tells whether OK closed it; Path is the folder chosen.
''' </summary>
Public Class frmFoldSel
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set only by OkBtn_Click. Enter reaches that handler too, through AcceptButton, while Cancel,
    ''' Escape and the close box leave it False, so read it after the dialog closes.
    ''' </summary>
    Public IsOK As Boolean
    Friend WithEvents PathBox As New TextBox With {.Location = New Point(12, 12), .Size = New Size(360, 20)}
    Friend WithEvents lstFolders As New ListBox With {.Location = New Point(12, 40), .Size = New Size(360, 212)}
    Friend WithEvents OkBtn As New Button With {.Text = "OK", .Location = New Point(216, 260), .Size = New Size(75, 25)}
    Friend WithEvents CancelBtn As New Button With {.Text = "Cancel", .Location = New Point(297, 260), .Size = New Size(75, 25)}

    Public Sub New()
        ClientSize = New Size(384, 297)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        AcceptButton = OkBtn
        CancelButton = CancelBtn
        Controls.AddRange(New Control() {PathBox, lstFolders, OkBtn, CancelBtn})
    End Sub

    ''' <summary>
    ''' Whatever PathBox holds when read, including text typed by hand, which neither refreshes
    ''' lstFolders nor is checked to exist.
    ''' </summary>
    Public ReadOnly Property Path() As String
        Get
            Return PathBox.Text
        End Get
    End Property

    Public Sub SetPath(ByVal P As String)
        PathBox.Text = P
        lstFolders.Items.Clear()
        ' A missing folder leaves the text shown but the list empty, without even the ".." entry.
        If Not System.IO.Directory.Exists(P) Then Exit Sub
        lstFolders.Items.Add("..")
        For Each D As String In System.IO.Directory.GetDirectories(P)
            lstFolders.Items.Add(System.IO.Path.GetFileName(D))
        Next
    End Sub

    Private Sub lstFolders_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFolders.DoubleClick
        If lstFolders.SelectedItem Is Nothing Then Exit Sub
        ' Combining the shown path with the chosen name and passing it through GetFullPath turns
        ' ".." into the parent: C:\Data with ".." gives C:\, and C:\Data with "Pay" gives
        ' C:\Data\Pay.
        SetPath(System.IO.Path.GetFullPath(System.IO.Path.Combine(PathBox.Text, CStr(lstFolders.SelectedItem))))
    End Sub

    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkBtn.Click
        IsOK = True
        Close()
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        Close()
    End Sub

End Class
