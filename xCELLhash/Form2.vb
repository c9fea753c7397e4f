''' <summary>
''' Picks the file to hash and the algorithm. OK sets g_FileToHash and g_SelectedHash; Cancel leaves
''' them empty.
''' </summary>
Public Class Form2
    Inherits Form

    Private ReadOnly txtFile As New TextBox With {.Name = "txtFile", .Location = New Point(80, 12), .Width = 250}
    Private WithEvents btnBrowse As New Button With {.Name = "btnBrowse", .Text = "Browse...", .Location = New Point(340, 10)}
    ''' <summary>
    ''' DropDownList limits the choice to the five listed algorithms, and index 2 preselects SHA256.
    ''' </summary>
    Private ReadOnly cboHash As New ComboBox With {.Name = "cboHash", .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(80, 45), .Width = 120}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(259, 85)}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(340, 85)}

    ''' <summary>
    ''' The globals are cleared each time the form is built. Any close other than OK therefore
    ''' leaves both empty, which callers can test for.
    ''' </summary>
    Public Sub New()
        Text = "xCELLhash: Hash a file"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(427, 120)
        AcceptButton = btnOK
        CancelButton = btnCancel
        cboHash.Items.AddRange({"MD5", "SHA1", "SHA256", "SHA384", "SHA512"})
        cboHash.SelectedIndex = 2
        Controls.AddRange({New Label With {.Text = "File:", .Location = New Point(12, 15), .AutoSize = True}, txtFile, btnBrowse,
                           New Label With {.Text = "Algorithm:", .Location = New Point(12, 48), .AutoSize = True}, cboHash, btnOK, btnCancel})
        g_FileToHash = String.Empty
        g_SelectedHash = String.Empty
    End Sub

    ''' <summary>
    ''' Browse only fills the text box; nothing reaches the globals until the form closes with OK.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using dlgOpen As New OpenFileDialog With {.Title = "Select the file to hash"}
            If dlgOpen.ShowDialog(Me) = DialogResult.OK Then txtFile.Text = dlgOpen.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Values are copied only when the form closes with DialogResult OK, which btnOK sets and Enter
    ''' triggers as the AcceptButton. The path is taken as typed, with no check here that the file
    ''' exists.
    ''' </summary>
    Private Sub Form2_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If DialogResult = DialogResult.OK Then
            g_FileToHash = txtFile.Text
            g_SelectedHash = cboHash.Text
        End If
    End Sub
End Class
