Partial Class frmContractPicker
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents lblPrompt As System.Windows.Forms.Label
	Public WithEvents fraList As System.Windows.Forms.Panel
	Public WithEvents cmdRemove As System.Windows.Forms.Button
	Public WithEvents cmdAdd As System.Windows.Forms.Button
	Public WithEvents lstSelected As System.Windows.Forms.ListBox
	Friend WithEvents tvwContracts As System.Windows.Forms.TreeView
	Friend WithEvents rbContracts As System.Windows.Forms.RadioButton
	Friend WithEvents rbSynthetics As System.Windows.Forms.RadioButton
	Friend WithEvents rbMarkets As System.Windows.Forms.RadioButton
	Friend WithEvents pnlTabs As System.Windows.Forms.Panel
	Friend WithEvents pnlMarkets As System.Windows.Forms.Panel
	Friend WithEvents lblSearch As System.Windows.Forms.Label
	Friend WithEvents txtSearch As System.Windows.Forms.TextBox
	Friend WithEvents tmrSearch As System.Windows.Forms.Timer
    Friend WithEvents pnlSynthetics As System.Windows.Forms.Panel
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmContractPicker))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.fraList = New System.Windows.Forms.Panel()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.lstSelected = New System.Windows.Forms.ListBox()
        Me.tvwContracts = New System.Windows.Forms.TreeView()
        Me.rbContracts = New System.Windows.Forms.RadioButton()
        Me.rbSynthetics = New System.Windows.Forms.RadioButton()
        Me.rbMarkets = New System.Windows.Forms.RadioButton()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.pnlSynthetics = New System.Windows.Forms.Panel()
        Me.pnlMarkets = New System.Windows.Forms.Panel()
        Me.tmrSearch = New System.Windows.Forms.Timer(Me.components)
        Me.fraList.SuspendLayout()
        Me.pnlTabs.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(547, 383)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(459, 383)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        '
        'lblPrompt
        '
        Me.lblPrompt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPrompt.Location = New System.Drawing.Point(5, 8)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(620, 24)
        Me.lblPrompt.TabIndex = 3
        Me.lblPrompt.Text = "Label1"
        '
        'fraList
        '
        Me.fraList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraList.BackColor = System.Drawing.SystemColors.Control
        Me.fraList.Controls.Add(Me.cmdRemove)
        Me.fraList.Controls.Add(Me.cmdAdd)
        Me.fraList.Controls.Add(Me.lstSelected)
        Me.fraList.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraList.Location = New System.Drawing.Point(368, 64)
        Me.fraList.Name = "fraList"
        Me.fraList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraList.Size = New System.Drawing.Size(256, 311)
        Me.fraList.TabIndex = 8
        Me.fraList.Text = "Frame1"
        '
        'cmdRemove
        '
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Location = New System.Drawing.Point(8, 32)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.Size = New System.Drawing.Size(25, 25)
        Me.cmdRemove.TabIndex = 4
        Me.cmdRemove.Text = "<"
        Me.cmdRemove.UseVisualStyleBackColor = False
        '
        'cmdAdd
        '
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(8, 0)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(25, 25)
        Me.cmdAdd.TabIndex = 3
        Me.cmdAdd.Text = ">"
        Me.cmdAdd.UseVisualStyleBackColor = False
        '
        'lstSelected
        '
        Me.lstSelected.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstSelected.BackColor = System.Drawing.SystemColors.Window
        Me.lstSelected.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstSelected.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstSelected.Location = New System.Drawing.Point(40, 0)
        Me.lstSelected.Name = "lstSelected"
        Me.lstSelected.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstSelected.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstSelected.Size = New System.Drawing.Size(216, 303)
        Me.lstSelected.TabIndex = 5
        '
        'tvwContracts
        '
        Me.tvwContracts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvwContracts.Location = New System.Drawing.Point(8, 64)
        Me.tvwContracts.Name = "tvwContracts"
        Me.tvwContracts.Size = New System.Drawing.Size(360, 311)
        Me.tvwContracts.TabIndex = 2
        '
        'rbContracts
        '
        Me.rbContracts.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbContracts.Checked = True
        Me.rbContracts.Dock = System.Windows.Forms.DockStyle.Left
        Me.rbContracts.Location = New System.Drawing.Point(0, 0)
        Me.rbContracts.Name = "rbContracts"
        Me.rbContracts.Size = New System.Drawing.Size(72, 24)
        Me.rbContracts.TabIndex = 8
        Me.rbContracts.TabStop = True
        Me.rbContracts.Text = "Contracts"
        Me.rbContracts.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'rbSynthetics
        '
        Me.rbSynthetics.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbSynthetics.Dock = System.Windows.Forms.DockStyle.Left
        Me.rbSynthetics.Location = New System.Drawing.Point(160, 0)
        Me.rbSynthetics.Name = "rbSynthetics"
        Me.rbSynthetics.Size = New System.Drawing.Size(72, 24)
        Me.rbSynthetics.TabIndex = 10
        Me.rbSynthetics.Text = "Synthetics"
        Me.rbSynthetics.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'rbMarkets
        '
        Me.rbMarkets.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbMarkets.Dock = System.Windows.Forms.DockStyle.Left
        Me.rbMarkets.Location = New System.Drawing.Point(80, 0)
        Me.rbMarkets.Name = "rbMarkets"
        Me.rbMarkets.Size = New System.Drawing.Size(72, 24)
        Me.rbMarkets.TabIndex = 9
        Me.rbMarkets.Text = "Markets"
        Me.rbMarkets.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlTabs
        '
        Me.pnlTabs.Controls.Add(Me.txtSearch)
        Me.pnlTabs.Controls.Add(Me.lblSearch)
        Me.pnlTabs.Controls.Add(Me.rbSynthetics)
        Me.pnlTabs.Controls.Add(Me.pnlSynthetics)
        Me.pnlTabs.Controls.Add(Me.rbMarkets)
        Me.pnlTabs.Controls.Add(Me.pnlMarkets)
        Me.pnlTabs.Controls.Add(Me.rbContracts)
        Me.pnlTabs.Location = New System.Drawing.Point(8, 32)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Size = New System.Drawing.Size(614, 24)
        Me.pnlTabs.TabIndex = 0
        '
        'txtSearch
        '
        Me.txtSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.txtSearch.Location = New System.Drawing.Point(276, 0)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(148, 20)
        Me.txtSearch.TabIndex = 0
        '
        'lblSearch
        '
        Me.lblSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearch.Location = New System.Drawing.Point(232, 0)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(44, 24)
        Me.lblSearch.TabIndex = 5
        Me.lblSearch.Text = "Search:"
        Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlSynthetics
        '
        Me.pnlSynthetics.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSynthetics.Location = New System.Drawing.Point(152, 0)
        Me.pnlSynthetics.Name = "pnlSynthetics"
        Me.pnlSynthetics.Size = New System.Drawing.Size(8, 24)
        Me.pnlSynthetics.TabIndex = 4
        '
        'pnlMarkets
        '
        Me.pnlMarkets.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlMarkets.Location = New System.Drawing.Point(72, 0)
        Me.pnlMarkets.Name = "pnlMarkets"
        Me.pnlMarkets.Size = New System.Drawing.Size(8, 24)
        Me.pnlMarkets.TabIndex = 3
        '
        'tmrSearch
        '
        Me.tmrSearch.Enabled = True
        '
        'frmContractPicker
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(632, 412)
        Me.Controls.Add(Me.fraList)
        Me.Controls.Add(Me.tvwContracts)
        Me.Controls.Add(Me.pnlTabs)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblPrompt)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmContractPicker"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Contract Picker"
        Me.fraList.ResumeLayout(False)
        Me.pnlTabs.ResumeLayout(False)
        Me.pnlTabs.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
