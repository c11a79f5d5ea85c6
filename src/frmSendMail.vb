''' <summary>
''' The mail dialog of SendMailSmtp: sender, recipients, subject, body, extra attachments and the
''' format the report is exported in. Send closes it with DialogResult.OK.
''' </summary>
Public Class frmSendMail
    Private Sub frmSendMail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmbType.Items.AddRange(New Object() {New ListItem("PDF", "pdf"), New ListItem("Crystal Reports", "rpt"), New ListItem("Rich Text", "rtf"), New ListItem("Word", "doc"), New ListItem("Excel", "xls"), New ListItem("HTML", "htm")})
        cmbType.SelectedIndex = 0
    End Sub
End Class
