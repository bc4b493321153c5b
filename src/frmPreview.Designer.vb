Namespace RMSEdit
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPreview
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPreview))
        Me.grpMap = New System.Windows.Forms.GroupBox()
        Me.imgMap = New System.Windows.Forms.PictureBox()
        Me.grpStats = New System.Windows.Forms.GroupBox()
        Me.txtStats = New System.Windows.Forms.TextBox()
        Me.grpProgress = New System.Windows.Forms.GroupBox()
        Me.prgProgress = New System.Windows.Forms.ProgressBar()
        Me.lblError = New System.Windows.Forms.Label()
        Me.btnGenerate = New System.Windows.Forms.Button()
        Me.btnSaveMap = New System.Windows.Forms.Button()
        Me.txtSeed = New System.Windows.Forms.TextBox()
        Me.grpSeed = New System.Windows.Forms.GroupBox()
        Me.chkSeed = New System.Windows.Forms.CheckBox()
        Me.chkStats = New System.Windows.Forms.CheckBox()
        Me.grpOptions = New System.Windows.Forms.GroupBox()
        Me.cmbPlayers = New System.Windows.Forms.ComboBox()
        Me.grpMap.SuspendLayout()
        CType(Me.imgMap, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpStats.SuspendLayout()
        Me.grpProgress.SuspendLayout()
        Me.grpSeed.SuspendLayout()
        Me.grpOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpMap
        '
        Me.grpMap.Controls.Add(Me.imgMap)
        Me.grpMap.Location = New System.Drawing.Point(12, 12)
        Me.grpMap.Name = "grpMap"
        Me.grpMap.Size = New System.Drawing.Size(397, 410)
        Me.grpMap.TabIndex = 0
        Me.grpMap.TabStop = False
        Me.grpMap.Text = "Generated Map (Seed : 0)"
        '
        'imgMap
        '
        Me.imgMap.Location = New System.Drawing.Point(6, 19)
        Me.imgMap.Name = "imgMap"
        Me.imgMap.Size = New System.Drawing.Size(384, 384)
        Me.imgMap.TabIndex = 0
        Me.imgMap.TabStop = False
        '
        'grpStats
        '
        Me.grpStats.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpStats.Controls.Add(Me.txtStats)
        Me.grpStats.Location = New System.Drawing.Point(415, 12)
        Me.grpStats.Name = "grpStats"
        Me.grpStats.Size = New System.Drawing.Size(202, 410)
        Me.grpStats.TabIndex = 1
        Me.grpStats.TabStop = False
        Me.grpStats.Text = "Statistics"
        '
        'txtStats
        '
        Me.txtStats.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtStats.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtStats.Location = New System.Drawing.Point(6, 19)
        Me.txtStats.Multiline = True
        Me.txtStats.Name = "txtStats"
        Me.txtStats.ReadOnly = True
        Me.txtStats.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtStats.Size = New System.Drawing.Size(190, 384)
        Me.txtStats.TabIndex = 0
        Me.txtStats.WordWrap = False
        '
        'grpProgress
        '
        Me.grpProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpProgress.Controls.Add(Me.prgProgress)
        Me.grpProgress.Controls.Add(Me.lblError)
        Me.grpProgress.Location = New System.Drawing.Point(12, 428)
        Me.grpProgress.Name = "grpProgress"
        Me.grpProgress.Size = New System.Drawing.Size(605, 48)
        Me.grpProgress.TabIndex = 2
        Me.grpProgress.TabStop = False
        Me.grpProgress.Text = "Progress"
        '
        'prgProgress
        '
        Me.prgProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgProgress.Location = New System.Drawing.Point(6, 19)
        Me.prgProgress.Name = "prgProgress"
        Me.prgProgress.Size = New System.Drawing.Size(593, 20)
        Me.prgProgress.TabIndex = 0
        Me.prgProgress.Visible = False
        '
        'lblError
        '
        Me.lblError.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblError.Location = New System.Drawing.Point(6, 19)
        Me.lblError.Name = "lblError"
        Me.lblError.Size = New System.Drawing.Size(593, 20)
        Me.lblError.TabIndex = 5
        '
        'btnGenerate
        '
        Me.btnGenerate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGenerate.Location = New System.Drawing.Point(507, 501)
        Me.btnGenerate.Name = "btnGenerate"
        Me.btnGenerate.Size = New System.Drawing.Size(110, 29)
        Me.btnGenerate.TabIndex = 3
        Me.btnGenerate.Text = "Generate Map"
        Me.btnGenerate.UseVisualStyleBackColor = True
        '
        'btnSaveMap
        '
        Me.btnSaveMap.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveMap.Location = New System.Drawing.Point(391, 501)
        Me.btnSaveMap.Name = "btnSaveMap"
        Me.btnSaveMap.Size = New System.Drawing.Size(110, 29)
        Me.btnSaveMap.TabIndex = 4
        Me.btnSaveMap.Text = "Save Map"
        Me.btnSaveMap.UseVisualStyleBackColor = True
        '
        'txtSeed
        '
        Me.txtSeed.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSeed.Location = New System.Drawing.Point(6, 20)
        Me.txtSeed.MaxLength = 10
        Me.txtSeed.Name = "txtSeed"
        Me.txtSeed.Size = New System.Drawing.Size(119, 20)
        Me.txtSeed.TabIndex = 5
        Me.txtSeed.Text = "0"
        '
        'grpSeed
        '
        Me.grpSeed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grpSeed.Controls.Add(Me.txtSeed)
        Me.grpSeed.Enabled = False
        Me.grpSeed.Location = New System.Drawing.Point(12, 482)
        Me.grpSeed.Name = "grpSeed"
        Me.grpSeed.Size = New System.Drawing.Size(131, 48)
        Me.grpSeed.TabIndex = 6
        Me.grpSeed.TabStop = False
        Me.grpSeed.Text = "      Seed"
        '
        'chkSeed
        '
        Me.chkSeed.AutoSize = True
        Me.chkSeed.Location = New System.Drawing.Point(22, 483)
        Me.chkSeed.Name = "chkSeed"
        Me.chkSeed.Size = New System.Drawing.Size(15, 14)
        Me.chkSeed.TabIndex = 7
        Me.chkSeed.UseVisualStyleBackColor = True
        '
        'chkStats
        '
        Me.chkStats.AutoSize = True
        Me.chkStats.Checked = True
        Me.chkStats.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkStats.Location = New System.Drawing.Point(6, 22)
        Me.chkStats.Name = "chkStats"
        Me.chkStats.Size = New System.Drawing.Size(115, 17)
        Me.chkStats.TabIndex = 8
        Me.chkStats.Text = "Calculate Statistics"
        Me.chkStats.UseVisualStyleBackColor = True
        '
        'grpOptions
        '
        Me.grpOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grpOptions.Controls.Add(Me.cmbPlayers)
        Me.grpOptions.Controls.Add(Me.chkStats)
        Me.grpOptions.Location = New System.Drawing.Point(149, 482)
        Me.grpOptions.Name = "grpOptions"
        Me.grpOptions.Size = New System.Drawing.Size(236, 48)
        Me.grpOptions.TabIndex = 9
        Me.grpOptions.TabStop = False
        Me.grpOptions.Text = "Options"
        '
        'cmbPlayers
        '
        Me.cmbPlayers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPlayers.FormattingEnabled = True
        Me.cmbPlayers.Items.AddRange(New Object() {"0 Players", "1 Player", "2 Players", "3 Players", "4 Players"})
        Me.cmbPlayers.SelectedIndex = 4
        Me.cmbPlayers.Location = New System.Drawing.Point(127, 18)
        Me.cmbPlayers.Name = "cmbPlayers"
        Me.cmbPlayers.Size = New System.Drawing.Size(103, 21)
        Me.cmbPlayers.TabIndex = 9
        '
        'frmPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(634, 542)
        Me.Controls.Add(Me.grpOptions)
        Me.Controls.Add(Me.btnSaveMap)
        Me.Controls.Add(Me.btnGenerate)
        Me.Controls.Add(Me.grpProgress)
        Me.Controls.Add(Me.grpStats)
        Me.Controls.Add(Me.grpMap)
        Me.Controls.Add(Me.chkSeed)
        Me.Controls.Add(Me.grpSeed)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmPreview"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Map Generator"
        Me.grpMap.ResumeLayout(False)
        CType(Me.imgMap, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpStats.ResumeLayout(False)
        Me.grpStats.PerformLayout()
        Me.grpProgress.ResumeLayout(False)
        Me.grpSeed.ResumeLayout(False)
        Me.grpSeed.PerformLayout()
        Me.grpOptions.ResumeLayout(False)
        Me.grpOptions.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpMap As System.Windows.Forms.GroupBox
    Friend WithEvents imgMap As System.Windows.Forms.PictureBox
    Friend WithEvents grpStats As System.Windows.Forms.GroupBox
    Friend WithEvents grpProgress As System.Windows.Forms.GroupBox
    Friend WithEvents txtStats As System.Windows.Forms.TextBox
    Friend WithEvents btnGenerate As System.Windows.Forms.Button
    Friend WithEvents btnSaveMap As System.Windows.Forms.Button
    Friend WithEvents prgProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblError As System.Windows.Forms.Label
    Friend WithEvents txtSeed As System.Windows.Forms.TextBox
    Friend WithEvents grpSeed As System.Windows.Forms.GroupBox
    Friend WithEvents chkSeed As System.Windows.Forms.CheckBox
    Friend WithEvents chkStats As System.Windows.Forms.CheckBox
    Friend WithEvents grpOptions As System.Windows.Forms.GroupBox
    Friend WithEvents cmbPlayers As System.Windows.Forms.ComboBox
End Class
End Namespace
