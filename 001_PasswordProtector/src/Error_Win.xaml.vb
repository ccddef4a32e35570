' Shows an error log in an editable rich-text body and, when the launch button is clicked, raises
' LaunchURL with a mailto link whose body carries that log. SetText should run first, since the
' click handler encodes the log it stores.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class Error_Win
    ''' <summary>
    ''' Occurs when Launch Button is clicked.
    ''' </summary>
    ''' <param name="URL">Formatted mailto url.</param>
    Public Event LaunchURL(ByVal URL As String)
    Public Event DelErrLog()
    ''' <summary>
    ''' Log text stored by SetText; the click handler builds the mail body from this, so edits made
    ''' in Body_RTB are not included.
    ''' </summary>
    Private ErrLog As String

    Private Sub Error_Win_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Needs an owner window set before showing, since the icon is read from it.
        Icon = Owner.Icon
    End Sub

    Public Sub SetText(ByVal Version As String, ByVal ErrorLog As String)
        ErrLog = ErrorLog
        Subject_TB.Text = "Password Protector " & Version & " Error Log"
        Dim FDoc As FlowDocument = New FlowDocument
        Dim P As Paragraph = New Paragraph
        P.Inlines.Add(ErrorLog)
        P.Inlines.Add(vbCrLf & vbCrLf & "(PLEASE DO NOT TOUCH THE ABOVE CODE!)")
        P.Inlines.Add(vbCrLf & vbCrLf & "Please Describe what happened when the error occurred:" & vbCrLf & vbCrLf)
        FDoc.Blocks.Add(P)
        Body_RTB.Document = FDoc
    End Sub

    Private Sub Launch_Btn_Click(sender As Object, e As RoutedEventArgs) Handles Launch_Btn.Click
        ' Percent-encodes the log (a space as %20), so "&", "%", "#", "+" and line breaks reach the
        ' mail body as they are.
        Dim FormatedLog As String = Net.WebUtility.UrlEncode(ErrLog).Replace("+", "%20")
        FormatedLog &= "%0A%0A(PLEASE DO NOT TOUCH THE ABOVE CODE!)%0A%0APlease Describe what happened when the error occurred:%0A%0A"
        RaiseEvent LaunchURL("mailto:support@mail.example?subject=" & Subject_TB.Text & "&body=" & FormatedLog)
    End Sub
End Class
