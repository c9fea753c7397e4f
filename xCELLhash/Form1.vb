''' <summary>
''' Shows the licence: its type and, for a trial, the uses so far against the allowed number. It
''' changes nothing.
''' </summary>
Public Class Form1
    Inherits Form

    Private ReadOnly lblLicense As New Label With {.Name = "lblLicense", .AutoSize = True, .Location = New Point(12, 12)}
    Private ReadOnly btnClose As New Button With {.Name = "btnClose", .Text = "Close", .DialogResult = DialogResult.Cancel, .Location = New Point(197, 75)}

    Public Sub New()
        Text = "xCELLhash: License"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(285, 110)
        CancelButton = btnClose
        Controls.AddRange({lblLicense, btnClose})
    End Sub

    ''' <summary>
    ''' TryGetValue leaves a string empty when its key is missing, so the type line always appears.
    ''' The usage line is added only when both LicRestrict and TryCnt exist.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sLicType As String = String.Empty, sTryCnt As String = String.Empty, sLicRestrict As String = String.Empty
        g_Settings.TryGetValue("LicType", sLicType)
        lblLicense.Text = "License type: " & sLicType
        ' CInt drops the count's leading zero: TryCnt "01" with LicRestrict "1" shows "Trial uses:
        ' 1 of 1".
        If g_Settings.TryGetValue("LicRestrict", sLicRestrict) AndAlso g_Settings.TryGetValue("TryCnt", sTryCnt) Then
            lblLicense.Text &= vbNewLine & vbNewLine & "Trial uses: " & CInt(sTryCnt) & " of " & sLicRestrict
        End If
    End Sub
End Class
