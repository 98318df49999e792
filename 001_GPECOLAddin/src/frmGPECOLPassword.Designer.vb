<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGPECOLPassword
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lbl_password As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents cmb_mail As ComboBox
    Friend WithEvents lbl_mail As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblInstructions As Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbl_password = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.cmb_mail = New System.Windows.Forms.ComboBox
        Me.lbl_mail = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblInstructions = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lbl_password
        '
        Me.lbl_password.AutoSize = True
        Me.lbl_password.Location = New System.Drawing.Point(21, 110)
        Me.lbl_password.Name = "lbl_password"
        Me.lbl_password.Size = New System.Drawing.Size(54, 16)
        Me.lbl_password.TabIndex = 0
        Me.lbl_password.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(21, 130)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(124, 20)
        Me.txtPassword.TabIndex = 1
        Me.txtPassword.Text = ""
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(218, 168)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "Invia"
        '
        'cmb_mail
        '
        Me.cmb_mail.Location = New System.Drawing.Point(21, 80)
        Me.cmb_mail.Name = "cmb_mail"
        Me.cmb_mail.Size = New System.Drawing.Size(272, 21)
        Me.cmb_mail.TabIndex = 3
        '
        'lbl_mail
        '
        Me.lbl_mail.AutoSize = True
        Me.lbl_mail.Location = New System.Drawing.Point(21, 60)
        Me.lbl_mail.Name = "lbl_mail"
        Me.lbl_mail.Size = New System.Drawing.Size(73, 16)
        Me.lbl_mail.TabIndex = 4
        Me.lbl_mail.Text = "Indirizzo PEC"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(21, 168)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Annulla"
        '
        'lblInstructions
        '
        Me.lblInstructions.Location = New System.Drawing.Point(21, 16)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(272, 32)
        Me.lblInstructions.TabIndex = 7
        Me.lblInstructions.Text = "Selezionare l'indirizzo PEC da utilizzare per l'invio e specificare, dove richiest" & _
            "o, la propria password."
        '
        'frmGPECOLPassword
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(314, 216)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblInstructions)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lbl_mail)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lbl_password)
        Me.Controls.Add(Me.cmb_mail)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGPECOLPassword"
        Me.Text = "Gateway PEC per MDaemon"
        Me.ResumeLayout(False)

    End Sub

End Class
