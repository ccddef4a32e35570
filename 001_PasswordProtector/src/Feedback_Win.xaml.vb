' Lets the user send feedback: SetVersion fills the subject line, and clicking launch raises
' LaunchURL with a mailto link holding that subject.
Imports System.Windows
Imports System.Windows.Controls

Public Class Feedback_Win
    ''' <summary>
    ''' Occurs when Launch Button is clicked.
    ''' </summary>
    ''' <param name="URL">Formatted mailto url.</param>
    Public Event LaunchURL(ByVal URL As String)

    Private Sub Feedback_Win_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Icon = Owner.Icon
    End Sub

    Public Sub SetVersion(ByVal Version As String)
        Subject_TB.Text = "Password Protector " & Version & " Feedback"
    End Sub

    Private Sub Launch_Btn_Click(sender As Object, e As RoutedEventArgs) Handles Launch_Btn.Click
        ' Subject is read at click time, so the user's edits to it are kept.
        RaiseEvent LaunchURL("mailto:support@mail.example?subject=" & Subject_TB.Text)
    End Sub
End Class
