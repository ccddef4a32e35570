<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Settings_Win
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
        Me.ShowUsername_CB = New System.Windows.Forms.CheckBox()
        Me.StartAtStartup_CB = New System.Windows.Forms.CheckBox()
        Me.Save_Btn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ShowUsername_CB
        '
        Me.ShowUsername_CB.AutoSize = True
        Me.ShowUsername_CB.Location = New System.Drawing.Point(43, 65)
        Me.ShowUsername_CB.Name = "ShowUsername_CB"
        Me.ShowUsername_CB.Size = New System.Drawing.Size(107, 17)
        Me.ShowUsername_CB.TabIndex = 0
        Me.ShowUsername_CB.Text = "Show usernames"
        Me.ShowUsername_CB.UseVisualStyleBackColor = True
        '
        'StartAtStartup_CB
        '
        Me.StartAtStartup_CB.AutoSize = True
        Me.StartAtStartup_CB.Location = New System.Drawing.Point(12, 12)
        Me.StartAtStartup_CB.Name = "StartAtStartup_CB"
        Me.StartAtStartup_CB.Size = New System.Drawing.Size(95, 17)
        Me.StartAtStartup_CB.TabIndex = 1
        Me.StartAtStartup_CB.Text = "Start at startup"
        Me.StartAtStartup_CB.UseVisualStyleBackColor = True
        '
        'Save_Btn
        '
        Me.Save_Btn.Location = New System.Drawing.Point(206, 8)
        Me.Save_Btn.Name = "Save_Btn"
        Me.Save_Btn.Size = New System.Drawing.Size(75, 23)
        Me.Save_Btn.TabIndex = 2
        Me.Save_Btn.Text = "Save"
        Me.Save_Btn.UseVisualStyleBackColor = True
        '
        'Settings_Win
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(293, 39)
        Me.Controls.Add(Me.Save_Btn)
        Me.Controls.Add(Me.StartAtStartup_CB)
        Me.Controls.Add(Me.ShowUsername_CB)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(309, 77)
        Me.MinimumSize = New System.Drawing.Size(309, 77)
        Me.Name = "Settings_Win"
        Me.Text = "Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ShowUsername_CB As System.Windows.Forms.CheckBox
    Friend WithEvents StartAtStartup_CB As System.Windows.Forms.CheckBox
    Friend WithEvents Save_Btn As System.Windows.Forms.Button
End Class
