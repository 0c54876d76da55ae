Imports T4.API
Namespace Global.T4.API
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChangePassword
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        moUser = Nothing
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents fraPrompt As System.Windows.Forms.GroupBox
    Friend WithEvents pnlChangePass As System.Windows.Forms.Panel
    Friend WithEvents txtNewPass As System.Windows.Forms.TextBox
    Friend WithEvents txtCurrentPass As System.Windows.Forms.TextBox
    Friend WithEvents txtNewPass2 As System.Windows.Forms.TextBox
    Friend WithEvents lblNewPass As System.Windows.Forms.Label
    Friend WithEvents lblNewPass2 As System.Windows.Forms.Label
    Friend WithEvents llComplexity As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCurrentPass As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChangePassword))
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.fraPrompt = New System.Windows.Forms.GroupBox()
        Me.pnlChangePass = New System.Windows.Forms.Panel()
        Me.llComplexity = New System.Windows.Forms.LinkLabel()
        Me.txtNewPass = New System.Windows.Forms.TextBox()
        Me.txtCurrentPass = New System.Windows.Forms.TextBox()
        Me.txtNewPass2 = New System.Windows.Forms.TextBox()
        Me.lblNewPass = New System.Windows.Forms.Label()
        Me.lblNewPass2 = New System.Windows.Forms.Label()
        Me.lblCurrentPass = New System.Windows.Forms.Label()
        Me.fraPrompt.SuspendLayout()
        Me.pnlChangePass.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(176, 208)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(256, 208)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Cancel"
        '
        'fraPrompt
        '
        Me.fraPrompt.Controls.Add(Me.pnlChangePass)
        Me.fraPrompt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraPrompt.Location = New System.Drawing.Point(8, 8)
        Me.fraPrompt.Name = "fraPrompt"
        Me.fraPrompt.Size = New System.Drawing.Size(320, 192)
        Me.fraPrompt.TabIndex = 0
        Me.fraPrompt.TabStop = False
        Me.fraPrompt.Text = "Prompt"
        '
        'pnlChangePass
        '
        Me.pnlChangePass.Controls.Add(Me.llComplexity)
        Me.pnlChangePass.Controls.Add(Me.txtNewPass)
        Me.pnlChangePass.Controls.Add(Me.txtCurrentPass)
        Me.pnlChangePass.Controls.Add(Me.txtNewPass2)
        Me.pnlChangePass.Controls.Add(Me.lblNewPass)
        Me.pnlChangePass.Controls.Add(Me.lblNewPass2)
        Me.pnlChangePass.Controls.Add(Me.lblCurrentPass)
        Me.pnlChangePass.Location = New System.Drawing.Point(32, 40)
        Me.pnlChangePass.Name = "pnlChangePass"
        Me.pnlChangePass.Size = New System.Drawing.Size(256, 122)
        Me.pnlChangePass.TabIndex = 11
        '
        'llComplexity
        '
        Me.llComplexity.AutoSize = True
        Me.llComplexity.Location = New System.Drawing.Point(21, 106)
        Me.llComplexity.Name = "llComplexity"
        Me.llComplexity.Size = New System.Drawing.Size(215, 16)
        Me.llComplexity.TabIndex = 10
        Me.llComplexity.TabStop = True
        Me.llComplexity.Text = "password complexity requirements"
        '
        'txtNewPass
        '
        Me.txtNewPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPass.Location = New System.Drawing.Point(126, 40)
        Me.txtNewPass.Name = "txtNewPass"
        Me.txtNewPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtNewPass.Size = New System.Drawing.Size(122, 22)
        Me.txtNewPass.TabIndex = 1
        '
        'txtCurrentPass
        '
        Me.txtCurrentPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCurrentPass.Location = New System.Drawing.Point(126, 8)
        Me.txtCurrentPass.Name = "txtCurrentPass"
        Me.txtCurrentPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtCurrentPass.Size = New System.Drawing.Size(122, 22)
        Me.txtCurrentPass.TabIndex = 0
        '
        'txtNewPass2
        '
        Me.txtNewPass2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPass2.Location = New System.Drawing.Point(126, 72)
        Me.txtNewPass2.Name = "txtNewPass2"
        Me.txtNewPass2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtNewPass2.Size = New System.Drawing.Size(122, 22)
        Me.txtNewPass2.TabIndex = 2
        '
        'lblNewPass
        '
        Me.lblNewPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewPass.Location = New System.Drawing.Point(8, 40)
        Me.lblNewPass.Name = "lblNewPass"
        Me.lblNewPass.Size = New System.Drawing.Size(120, 24)
        Me.lblNewPass.TabIndex = 4
        Me.lblNewPass.Text = "New Password:"
        '
        'lblNewPass2
        '
        Me.lblNewPass2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewPass2.Location = New System.Drawing.Point(8, 72)
        Me.lblNewPass2.Name = "lblNewPass2"
        Me.lblNewPass2.Size = New System.Drawing.Size(120, 23)
        Me.lblNewPass2.TabIndex = 6
        Me.lblNewPass2.Text = "Confirm Password:"
        '
        'lblCurrentPass
        '
        Me.lblCurrentPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentPass.Location = New System.Drawing.Point(8, 8)
        Me.lblCurrentPass.Name = "lblCurrentPass"
        Me.lblCurrentPass.Size = New System.Drawing.Size(120, 24)
        Me.lblCurrentPass.TabIndex = 8
        Me.lblCurrentPass.Text = "Current Password:"
        '
        'frmChangePassword
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 18)
        Me.ClientSize = New System.Drawing.Size(338, 239)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.fraPrompt)
        Me.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmChangePassword"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Login"
        Me.TopMost = True
        Me.fraPrompt.ResumeLayout(False)
        Me.pnlChangePass.ResumeLayout(False)
        Me.pnlChangePass.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
