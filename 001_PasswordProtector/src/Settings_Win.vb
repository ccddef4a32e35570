' Shows the saved StartAtStartup flag in a checkbox and, on save, stores the flag and makes a
' Password Protector shortcut in the user's Startup folder match it. The shortcut is built through
' the WScript.Shell COM object only when it is missing, and deleted only when it is present.
Imports System.IO

Public Class Settings_Win
    Private Sub Settings_Win_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(System.Windows.Forms.Application.ExecutablePath)
        If My.Settings.StartAtStartup Then
            StartAtStartup_CB.Checked = True
        Else
            StartAtStartup_CB.Checked = False
        End If
    End Sub

    Private Sub Save_Btn_Click(sender As Object, e As EventArgs) Handles Save_Btn.Click
        My.Settings.StartAtStartup = StartAtStartup_CB.Checked
        My.Settings.Save()
        Dim StartupPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\"
        If StartAtStartup_CB.Checked Then
            If Not File.Exists(StartupPath & "Password Protector.lnk") Then
                ' Window style 1 opens a normal window, and icon index 0 takes the first icon
                ' embedded in the executable.
                Create_ShortCut(System.Windows.Forms.Application.ExecutablePath, StartupPath, "Password Protector", My.Computer.FileSystem.GetParentPath(System.Windows.Forms.Application.ExecutablePath), 1, 0)
            End If
        Else
            If File.Exists(StartupPath & "Password Protector.lnk") Then
                My.Computer.FileSystem.DeleteFile(StartupPath & "Password Protector.lnk")
            End If
        End If
        MsgBox("Settings Saved!", MsgBoxStyle.Information)
        Me.Close()
    End Sub

    Public Sub Create_ShortCut(ByVal TargetPath As String, ByVal ShortCutPath As String, ByVal ShortCutname As String, ByVal WorkPath As String, ByVal Window_Style As Integer, ByVal IconNum As Integer)
        Dim shell As Object
        Dim Shortcut As Object
        shell = CreateObject("WScript.Shell")
        ' CreateShortcut only builds the shortcut object in memory; nothing is written to disk
        ' until Save is called.
        Shortcut = shell.CreateShortcut(ShortCutPath & "\" & ShortCutname & ".lnk")
        Shortcut.TargetPath = TargetPath
        Shortcut.WorkingDirectory = WorkPath
        Shortcut.WindowStyle = Window_Style
        ' IconLocation expects "path,index", for example "C:\App\app.exe,0".
        Shortcut.IconLocation = TargetPath & "," & IconNum
        Shortcut.Save()
    End Sub
End Class
