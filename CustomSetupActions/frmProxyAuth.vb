''' <summary>
''' Asks for the proxy server's credentials. PassedText brings in the proxy address and takes back
''' "user,password" after OK, or "CANCEL" when the dialog is left any other way.
''' </summary>
Public Class frmProxyAuth
    Inherits Form

    ''' <summary>
    ''' Read only at Load, so the caller must set it before showing the form. FormClosed then
    ''' overwrites it, so after closing it no longer holds the proxy address.
    ''' </summary>
    Public Property PassedText As String

    Private ReadOnly lblProxy As New Label With {.Name = "lblProxy", .AutoSize = True, .Location = New Point(12, 12)}
    Private ReadOnly txtUser As New TextBox With {.Name = "txtUser", .Location = New Point(100, 40), .Width = 200}
    Private ReadOnly txtPassword As New TextBox With {.Name = "txtPassword", .Location = New Point(100, 70), .Width = 200, .UseSystemPasswordChar = True}
    ''' <summary>
    ''' Because each button has a DialogResult, a click closes the modal dialog with that result,
    ''' which FormClosed reads. AcceptButton and CancelButton in the constructor bind Enter and Esc
    ''' to these two buttons.
    ''' </summary>
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(144, 105)}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(225, 105)}

    Public Sub New()
        Text = "xCELLhash: Proxy Authentication"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(315, 140)
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange({lblProxy, New Label With {.Text = "User name:", .Location = New Point(12, 43), .AutoSize = True}, txtUser,
                           New Label With {.Text = "Password:", .Location = New Point(12, 73), .AutoSize = True}, txtPassword, btnOK, btnCancel})
    End Sub

    Private Sub frmProxyAuth_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblProxy.Text = "Proxy server: " & PassedText
    End Sub

    Private Sub frmProxyAuth_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Closing by Esc or the title bar leaves DialogResult as Cancel, so every exit other than
        ' OK yields "CANCEL". For example, user "admin" with password "x1" gives "admin,x1".
        PassedText = If(DialogResult = DialogResult.OK, txtUser.Text & "," & txtPassword.Text, "CANCEL")
    End Sub
End Class
