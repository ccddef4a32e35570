<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PP_Win
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PP_Win))
        Me.Password_GB = New System.Windows.Forms.GroupBox()
        Me.ChooseKeyFile_Btn = New System.Windows.Forms.Button()
        Me.KeyFileLoc_TB = New System.Windows.Forms.TextBox()
        Me.UseKeyFile_CB = New System.Windows.Forms.CheckBox()
        Me.Unlock_Btn = New System.Windows.Forms.Button()
        Me.Password_TB = New System.Windows.Forms.TextBox()
        Me.StoredPasses_GB = New System.Windows.Forms.GroupBox()
        Me.Del_Btn = New System.Windows.Forms.Button()
        Me.Edit_Btn = New System.Windows.Forms.Button()
        Me.Add_Btn = New System.Windows.Forms.Button()
        Me.Pass_Lb = New System.Windows.Forms.Label()
        Me.CopyClipboard_Btn = New System.Windows.Forms.Button()
        Me.ShowPass_Btn = New System.Windows.Forms.Button()
        Me.Passwords_LV = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.LockTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Main_NI = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.NotifyIcon_CMS = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.HideShowToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.VersionToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Options_Btn = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Options_CMS = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ChangePasswordToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecoverPasswordToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ResetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendFeedbackToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ErrorLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendErrorLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenInEmailClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenErrorLogWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearErrorLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.HideShowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.VersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Password_GB.SuspendLayout()
        Me.StoredPasses_GB.SuspendLayout()
        Me.NotifyIcon_CMS.SuspendLayout()
        Me.Options_CMS.SuspendLayout()
        Me.SuspendLayout()
        '
        'Password_GB
        '
        Me.Password_GB.Controls.Add(Me.ChooseKeyFile_Btn)
        Me.Password_GB.Controls.Add(Me.KeyFileLoc_TB)
        Me.Password_GB.Controls.Add(Me.UseKeyFile_CB)
        Me.Password_GB.Controls.Add(Me.Unlock_Btn)
        Me.Password_GB.Controls.Add(Me.Password_TB)
        Me.Password_GB.Location = New System.Drawing.Point(12, 12)
        Me.Password_GB.Name = "Password_GB"
        Me.Password_GB.Size = New System.Drawing.Size(460, 78)
        Me.Password_GB.TabIndex = 0
        Me.Password_GB.TabStop = False
        Me.Password_GB.Text = "Password"
        '
        'ChooseKeyFile_Btn
        '
        Me.ChooseKeyFile_Btn.Enabled = False
        Me.ChooseKeyFile_Btn.Location = New System.Drawing.Point(344, 43)
        Me.ChooseKeyFile_Btn.Name = "ChooseKeyFile_Btn"
        Me.ChooseKeyFile_Btn.Size = New System.Drawing.Size(110, 23)
        Me.ChooseKeyFile_Btn.TabIndex = 4
        Me.ChooseKeyFile_Btn.Text = "Select Key File"
        Me.ToolTip1.SetToolTip(Me.ChooseKeyFile_Btn, "You can also drag-and-drop the key file in the text box")
        Me.ChooseKeyFile_Btn.UseVisualStyleBackColor = True
        '
        'KeyFileLoc_TB
        '
        Me.KeyFileLoc_TB.AllowDrop = True
        Me.KeyFileLoc_TB.BackColor = System.Drawing.SystemColors.Window
        Me.KeyFileLoc_TB.Enabled = False
        Me.KeyFileLoc_TB.Location = New System.Drawing.Point(93, 45)
        Me.KeyFileLoc_TB.Name = "KeyFileLoc_TB"
        Me.KeyFileLoc_TB.ReadOnly = True
        Me.KeyFileLoc_TB.Size = New System.Drawing.Size(245, 20)
        Me.KeyFileLoc_TB.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.KeyFileLoc_TB, "You can also drag-and-drop the key file here")
        '
        'UseKeyFile_CB
        '
        Me.UseKeyFile_CB.AutoSize = True
        Me.UseKeyFile_CB.Location = New System.Drawing.Point(6, 47)
        Me.UseKeyFile_CB.Name = "UseKeyFile_CB"
        Me.UseKeyFile_CB.Size = New System.Drawing.Size(81, 17)
        Me.UseKeyFile_CB.TabIndex = 2
        Me.UseKeyFile_CB.Text = "Use key file"
        Me.ToolTip1.SetToolTip(Me.UseKeyFile_CB, "Key files can be used to increase security. See 'Help' for more information")
        Me.UseKeyFile_CB.UseVisualStyleBackColor = True
        '
        'Unlock_Btn
        '
        Me.Unlock_Btn.Enabled = False
        Me.Unlock_Btn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Unlock_Btn.Location = New System.Drawing.Point(344, 17)
        Me.Unlock_Btn.Name = "Unlock_Btn"
        Me.Unlock_Btn.Size = New System.Drawing.Size(110, 23)
        Me.Unlock_Btn.TabIndex = 1
        Me.Unlock_Btn.Text = "Unlock"
        Me.Unlock_Btn.UseVisualStyleBackColor = True
        '
        'Password_TB
        '
        Me.Password_TB.Location = New System.Drawing.Point(6, 19)
        Me.Password_TB.Name = "Password_TB"
        Me.Password_TB.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.Password_TB.Size = New System.Drawing.Size(332, 20)
        Me.Password_TB.TabIndex = 0
        Me.Password_TB.UseSystemPasswordChar = True
        '
        'StoredPasses_GB
        '
        Me.StoredPasses_GB.Controls.Add(Me.Del_Btn)
        Me.StoredPasses_GB.Controls.Add(Me.Edit_Btn)
        Me.StoredPasses_GB.Controls.Add(Me.Add_Btn)
        Me.StoredPasses_GB.Controls.Add(Me.Pass_Lb)
        Me.StoredPasses_GB.Controls.Add(Me.CopyClipboard_Btn)
        Me.StoredPasses_GB.Controls.Add(Me.ShowPass_Btn)
        Me.StoredPasses_GB.Controls.Add(Me.Passwords_LV)
        Me.StoredPasses_GB.Enabled = False
        Me.StoredPasses_GB.Location = New System.Drawing.Point(12, 96)
        Me.StoredPasses_GB.Name = "StoredPasses_GB"
        Me.StoredPasses_GB.Size = New System.Drawing.Size(460, 510)
        Me.StoredPasses_GB.TabIndex = 1
        Me.StoredPasses_GB.TabStop = False
        Me.StoredPasses_GB.Text = "Stored Passwords"
        '
        'Del_Btn
        '
        Me.Del_Btn.Enabled = False
        Me.Del_Btn.Image = My.Resources.Resources.Delete
        Me.Del_Btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Del_Btn.Location = New System.Drawing.Point(334, 471)
        Me.Del_Btn.Name = "Del_Btn"
        Me.Del_Btn.Size = New System.Drawing.Size(120, 30)
        Me.Del_Btn.TabIndex = 6
        Me.Del_Btn.Text = "Delete"
        Me.ToolTip1.SetToolTip(Me.Del_Btn, "Delete the selected Passwords")
        Me.Del_Btn.UseVisualStyleBackColor = True
        '
        'Edit_Btn
        '
        Me.Edit_Btn.Enabled = False
        Me.Edit_Btn.Image = My.Resources.Resources.View
        Me.Edit_Btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Edit_Btn.Location = New System.Drawing.Point(334, 435)
        Me.Edit_Btn.Name = "Edit_Btn"
        Me.Edit_Btn.Size = New System.Drawing.Size(120, 30)
        Me.Edit_Btn.TabIndex = 5
        Me.Edit_Btn.Text = "Edit"
        Me.ToolTip1.SetToolTip(Me.Edit_Btn, "Edit the selected Password")
        Me.Edit_Btn.UseVisualStyleBackColor = True
        '
        'Add_Btn
        '
        Me.Add_Btn.Image = My.Resources.Resources.Add
        Me.Add_Btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Add_Btn.Location = New System.Drawing.Point(334, 399)
        Me.Add_Btn.Name = "Add_Btn"
        Me.Add_Btn.Size = New System.Drawing.Size(120, 30)
        Me.Add_Btn.TabIndex = 4
        Me.Add_Btn.Text = "Add"
        Me.ToolTip1.SetToolTip(Me.Add_Btn, "Add a new Password")
        Me.Add_Btn.UseVisualStyleBackColor = True
        '
        'Pass_Lb
        '
        Me.Pass_Lb.AutoSize = True
        Me.Pass_Lb.Location = New System.Drawing.Point(159, 404)
        Me.Pass_Lb.Name = "Pass_Lb"
        Me.Pass_Lb.Size = New System.Drawing.Size(16, 13)
        Me.Pass_Lb.TabIndex = 3
        Me.Pass_Lb.Text = "..."
        '
        'CopyClipboard_Btn
        '
        Me.CopyClipboard_Btn.Enabled = False
        Me.CopyClipboard_Btn.Location = New System.Drawing.Point(6, 428)
        Me.CopyClipboard_Btn.Name = "CopyClipboard_Btn"
        Me.CopyClipboard_Btn.Size = New System.Drawing.Size(147, 23)
        Me.CopyClipboard_Btn.TabIndex = 2
        Me.CopyClipboard_Btn.Text = "Copy Password to Clipboard"
        Me.ToolTip1.SetToolTip(Me.CopyClipboard_Btn, "Copies the password to the clipboard, so that it can be pasted into the login form" & _
        "")
        Me.CopyClipboard_Btn.UseVisualStyleBackColor = True
        '
        'ShowPass_Btn
        '
        Me.ShowPass_Btn.Enabled = False
        Me.ShowPass_Btn.Location = New System.Drawing.Point(6, 399)
        Me.ShowPass_Btn.Name = "ShowPass_Btn"
        Me.ShowPass_Btn.Size = New System.Drawing.Size(147, 23)
        Me.ShowPass_Btn.TabIndex = 1
        Me.ShowPass_Btn.Text = "Show Selected Password"
        Me.ToolTip1.SetToolTip(Me.ShowPass_Btn, "Shows the password of the selected item. Click again to hide.")
        Me.ShowPass_Btn.UseVisualStyleBackColor = True
        '
        'Passwords_LV
        '
        Me.Passwords_LV.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.Passwords_LV.FullRowSelect = True
        Me.Passwords_LV.GridLines = True
        Me.Passwords_LV.Location = New System.Drawing.Point(6, 19)
        Me.Passwords_LV.Name = "Passwords_LV"
        Me.Passwords_LV.Size = New System.Drawing.Size(448, 374)
        Me.Passwords_LV.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.Passwords_LV.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.Passwords_LV, "Double-Click an item to copy the Password to the Clipboard")
        Me.Passwords_LV.UseCompatibleStateImageBehavior = False
        Me.Passwords_LV.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Password Name"
        Me.ColumnHeader1.Width = 208
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Username"
        Me.ColumnHeader2.Width = 208
        '
        'LockTimer
        '
        Me.LockTimer.Enabled = True
        Me.LockTimer.Interval = 300000
        '
        'Main_NI
        '
        Me.Main_NI.ContextMenuStrip = Me.NotifyIcon_CMS
        Me.Main_NI.Text = "Password Protector - Locked"
        Me.Main_NI.Visible = True
        '
        'NotifyIcon_CMS
        '
        Me.NotifyIcon_CMS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HideShowToolStripMenuItem1, Me.ToolStripSeparator3, Me.VersionToolStripMenuItem1, Me.ExitToolStripMenuItem1})
        Me.NotifyIcon_CMS.Name = "NotifyIcon_CMS"
        Me.NotifyIcon_CMS.Size = New System.Drawing.Size(114, 76)
        '
        'HideShowToolStripMenuItem1
        '
        Me.HideShowToolStripMenuItem1.Name = "HideShowToolStripMenuItem1"
        Me.HideShowToolStripMenuItem1.Size = New System.Drawing.Size(113, 22)
        Me.HideShowToolStripMenuItem1.Text = "Hide"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(110, 6)
        '
        'VersionToolStripMenuItem1
        '
        Me.VersionToolStripMenuItem1.Name = "VersionToolStripMenuItem1"
        Me.VersionToolStripMenuItem1.Size = New System.Drawing.Size(113, 22)
        Me.VersionToolStripMenuItem1.Text = "Version"
        '
        'ExitToolStripMenuItem1
        '
        Me.ExitToolStripMenuItem1.Name = "ExitToolStripMenuItem1"
        Me.ExitToolStripMenuItem1.Size = New System.Drawing.Size(113, 22)
        Me.ExitToolStripMenuItem1.Text = "Exit"
        '
        'Options_Btn
        '
        Me.Options_Btn.Image = CType(resources.GetObject("Options_Btn.Image"), System.Drawing.Image)
        Me.Options_Btn.Location = New System.Drawing.Point(448, 609)
        Me.Options_Btn.Margin = New System.Windows.Forms.Padding(0)
        Me.Options_Btn.Name = "Options_Btn"
        Me.Options_Btn.Size = New System.Drawing.Size(24, 24)
        Me.Options_Btn.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.Options_Btn, "Options...")
        Me.Options_Btn.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 10000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.ReshowDelay = 100
        '
        'Options_CMS
        '
        Me.Options_CMS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ChangePasswordToolStripMenuItem, Me.RecoverPasswordToolStripMenuItem, Me.ResetToolStripMenuItem, Me.ToolStripSeparator4, Me.HelpToolStripMenuItem, Me.SendFeedbackToolStripMenuItem, Me.ErrorLogToolStripMenuItem, Me.ToolStripSeparator2, Me.SettingsToolStripMenuItem, Me.HideShowToolStripMenuItem, Me.ToolStripSeparator1, Me.VersionToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.Options_CMS.Name = "Options_CMS"
        Me.Options_CMS.Size = New System.Drawing.Size(173, 264)
        '
        'ChangePasswordToolStripMenuItem
        '
        Me.ChangePasswordToolStripMenuItem.Enabled = False
        Me.ChangePasswordToolStripMenuItem.Name = "ChangePasswordToolStripMenuItem"
        Me.ChangePasswordToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.ChangePasswordToolStripMenuItem.Text = "Change Password"
        Me.ChangePasswordToolStripMenuItem.ToolTipText = "Allows you to change the password"
        '
        'RecoverPasswordToolStripMenuItem
        '
        Me.RecoverPasswordToolStripMenuItem.Name = "RecoverPasswordToolStripMenuItem"
        Me.RecoverPasswordToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.RecoverPasswordToolStripMenuItem.Text = "Recover Password"
        '
        'ResetToolStripMenuItem
        '
        Me.ResetToolStripMenuItem.Name = "ResetToolStripMenuItem"
        Me.ResetToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.ResetToolStripMenuItem.Text = "Reset"
        Me.ResetToolStripMenuItem.ToolTipText = "Resets the database and password, allowing a new password to be set." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WARNING: This cannot be r" & _
            "eversed!"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(169, 6)
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.Enabled = False
        Me.HelpToolStripMenuItem.Image = My.Resources.Resources.Help
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F1
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'SendFeedbackToolStripMenuItem
        '
        Me.SendFeedbackToolStripMenuItem.Image = My.Resources.Resources.Speech_Bubble
        Me.SendFeedbackToolStripMenuItem.Name = "SendFeedbackToolStripMenuItem"
        Me.SendFeedbackToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.F2
        Me.SendFeedbackToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.SendFeedbackToolStripMenuItem.Text = "Send Feedback"
        '
        'ErrorLogToolStripMenuItem
        '
        Me.ErrorLogToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SendErrorLogToolStripMenuItem, Me.ClearErrorLogToolStripMenuItem})
        Me.ErrorLogToolStripMenuItem.Name = "ErrorLogToolStripMenuItem"
        Me.ErrorLogToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.ErrorLogToolStripMenuItem.Text = "Error Log"
        '
        'SendErrorLogToolStripMenuItem
        '
        Me.SendErrorLogToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenInEmailClientToolStripMenuItem, Me.OpenErrorLogWindowToolStripMenuItem})
        Me.SendErrorLogToolStripMenuItem.Name = "SendErrorLogToolStripMenuItem"
        Me.SendErrorLogToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.SendErrorLogToolStripMenuItem.Text = "Send Error Log"
        '
        'OpenInEmailClientToolStripMenuItem
        '
        Me.OpenInEmailClientToolStripMenuItem.Name = "OpenInEmailClientToolStripMenuItem"
        Me.OpenInEmailClientToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.OpenInEmailClientToolStripMenuItem.Text = "Open in Email client"
        '
        'OpenErrorLogWindowToolStripMenuItem
        '
        Me.OpenErrorLogWindowToolStripMenuItem.Name = "OpenErrorLogWindowToolStripMenuItem"
        Me.OpenErrorLogWindowToolStripMenuItem.Size = New System.Drawing.Size(208, 22)
        Me.OpenErrorLogWindowToolStripMenuItem.Text = "Open Error Log window..."
        '
        'ClearErrorLogToolStripMenuItem
        '
        Me.ClearErrorLogToolStripMenuItem.Name = "ClearErrorLogToolStripMenuItem"
        Me.ClearErrorLogToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ClearErrorLogToolStripMenuItem.Text = "Clear Error Log"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(169, 6)
        '
        'HideShowToolStripMenuItem
        '
        Me.HideShowToolStripMenuItem.Name = "HideShowToolStripMenuItem"
        Me.HideShowToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.H), System.Windows.Forms.Keys)
        Me.HideShowToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.HideShowToolStripMenuItem.Text = "Hide"
        Me.HideShowToolStripMenuItem.ToolTipText = "Hides the program. You can open it again by right-clicking the icon in the task tr" & _
            "ay and selecting 'Show'." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "NOTE: This locks the program."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(169, 6)
        '
        'VersionToolStripMenuItem
        '
        Me.VersionToolStripMenuItem.Name = "VersionToolStripMenuItem"
        Me.VersionToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.VersionToolStripMenuItem.Text = "Version"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "Key files (*.keyfile)|*.keyfile"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Key files (*.keyfile)|*.keyfile"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Enabled = False
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(172, 22)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'PP_Win
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 642)
        Me.Controls.Add(Me.Password_GB)
        Me.Controls.Add(Me.StoredPasses_GB)
        Me.Controls.Add(Me.Options_Btn)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(500, 680)
        Me.MinimumSize = New System.Drawing.Size(500, 680)
        Me.Name = "PP_Win"
        Me.Text = "Password Protector"
        Me.Password_GB.ResumeLayout(False)
        Me.Password_GB.PerformLayout()
        Me.StoredPasses_GB.ResumeLayout(False)
        Me.StoredPasses_GB.PerformLayout()
        Me.NotifyIcon_CMS.ResumeLayout(False)
        Me.Options_CMS.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Password_GB As System.Windows.Forms.GroupBox
    Friend WithEvents StoredPasses_GB As System.Windows.Forms.GroupBox
    Friend WithEvents CopyClipboard_Btn As System.Windows.Forms.Button
    Friend WithEvents ShowPass_Btn As System.Windows.Forms.Button
    Friend WithEvents Passwords_LV As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Pass_Lb As System.Windows.Forms.Label
    Friend WithEvents Del_Btn As System.Windows.Forms.Button
    Friend WithEvents Edit_Btn As System.Windows.Forms.Button
    Friend WithEvents Add_Btn As System.Windows.Forms.Button
    Friend WithEvents Unlock_Btn As System.Windows.Forms.Button
    Friend WithEvents Password_TB As System.Windows.Forms.TextBox
    Friend WithEvents UseKeyFile_CB As System.Windows.Forms.CheckBox
    Friend WithEvents ChooseKeyFile_Btn As System.Windows.Forms.Button
    Friend WithEvents KeyFileLoc_TB As System.Windows.Forms.TextBox
    Friend WithEvents LockTimer As System.Windows.Forms.Timer
    Friend WithEvents Main_NI As System.Windows.Forms.NotifyIcon
    Friend WithEvents Options_Btn As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Options_CMS As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents NotifyIcon_CMS As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ChangePasswordToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ResetToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HideShowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents VersionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HideShowToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents VersionToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SendFeedbackToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ErrorLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendErrorLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearErrorLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RecoverPasswordToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenInEmailClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenErrorLogWindowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
