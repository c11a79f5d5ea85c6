<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSendMail
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents txtFrom As System.Windows.Forms.TextBox
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents txtTo As System.Windows.Forms.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents lblAttachments As System.Windows.Forms.Label
    Friend WithEvents txtAttachments As System.Windows.Forms.TextBox
    Friend WithEvents lblFormat As System.Windows.Forms.Label
    Friend WithEvents cmbType As System.Windows.Forms.ComboBox
    Friend WithEvents lblBody As System.Windows.Forms.Label
    Friend WithEvents rtxtBody As System.Windows.Forms.RichTextBox
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFrom = New System.Windows.Forms.Label()
        Me.txtFrom = New System.Windows.Forms.TextBox()
        Me.lblTo = New System.Windows.Forms.Label()
        Me.txtTo = New System.Windows.Forms.TextBox()
        Me.lblSubject = New System.Windows.Forms.Label()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.lblAttachments = New System.Windows.Forms.Label()
        Me.txtAttachments = New System.Windows.Forms.TextBox()
        Me.lblFormat = New System.Windows.Forms.Label()
        Me.cmbType = New System.Windows.Forms.ComboBox()
        Me.lblBody = New System.Windows.Forms.Label()
        Me.rtxtBody = New System.Windows.Forms.RichTextBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblFrom
        '
        Me.lblFrom.Location = New System.Drawing.Point(12, 15)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(80, 20)
        Me.lblFrom.Text = "From"
        '
        'txtFrom
        '
        Me.txtFrom.Location = New System.Drawing.Point(96, 12)
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Size = New System.Drawing.Size(376, 22)
        Me.txtFrom.TabIndex = 0
        '
        'lblTo
        '
        Me.lblTo.Location = New System.Drawing.Point(12, 43)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(80, 20)
        Me.lblTo.Text = "To"
        '
        'txtTo
        '
        Me.txtTo.Location = New System.Drawing.Point(96, 40)
        Me.txtTo.Name = "txtTo"
        Me.txtTo.Size = New System.Drawing.Size(376, 22)
        Me.txtTo.TabIndex = 1
        '
        'lblSubject
        '
        Me.lblSubject.Location = New System.Drawing.Point(12, 71)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Size = New System.Drawing.Size(80, 20)
        Me.lblSubject.Text = "Subject"
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(96, 68)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(376, 22)
        Me.txtSubject.TabIndex = 2
        '
        'lblAttachments
        '
        Me.lblAttachments.Location = New System.Drawing.Point(12, 99)
        Me.lblAttachments.Name = "lblAttachments"
        Me.lblAttachments.Size = New System.Drawing.Size(80, 20)
        Me.lblAttachments.Text = "Attachments"
        '
        'txtAttachments
        '
        Me.txtAttachments.Location = New System.Drawing.Point(96, 96)
        Me.txtAttachments.Name = "txtAttachments"
        Me.txtAttachments.Size = New System.Drawing.Size(376, 22)
        Me.txtAttachments.TabIndex = 3
        '
        'lblFormat
        '
        Me.lblFormat.Location = New System.Drawing.Point(12, 127)
        Me.lblFormat.Name = "lblFormat"
        Me.lblFormat.Size = New System.Drawing.Size(80, 20)
        Me.lblFormat.Text = "Format"
        '
        'cmbType
        '
        Me.cmbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbType.Location = New System.Drawing.Point(96, 124)
        Me.cmbType.Name = "cmbType"
        Me.cmbType.Size = New System.Drawing.Size(376, 22)
        Me.cmbType.TabIndex = 4
        '
        'lblBody
        '
        Me.lblBody.Location = New System.Drawing.Point(12, 155)
        Me.lblBody.Name = "lblBody"
        Me.lblBody.Size = New System.Drawing.Size(80, 20)
        Me.lblBody.Text = "Body"
        '
        'rtxtBody
        '
        Me.rtxtBody.Location = New System.Drawing.Point(96, 152)
        Me.rtxtBody.Name = "rtxtBody"
        Me.rtxtBody.Size = New System.Drawing.Size(376, 150)
        Me.rtxtBody.TabIndex = 5
        '
        'btnSend
        '
        Me.btnSend.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnSend.Location = New System.Drawing.Point(316, 312)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(75, 26)
        Me.btnSend.TabIndex = 6
        Me.btnSend.Text = "Send"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(397, 312)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 26)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        '
        'frmSendMail
        '
        Me.AcceptButton = Me.btnSend
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(484, 350)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblFrom, Me.txtFrom, Me.lblTo, Me.txtTo, Me.lblSubject, Me.txtSubject, Me.lblAttachments, Me.txtAttachments, Me.lblFormat, Me.cmbType, Me.lblBody, Me.rtxtBody, Me.btnSend, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmSendMail"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Send Mail"
        Me.ResumeLayout(False)

    End Sub
End Class
