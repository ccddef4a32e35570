' Holds one stored entry's fields; ID starts at -1, and the password lives in a StringBuilder next
' to an IsPasswordSet flag.
Imports System.Text

Public Class PasswordItem

    Public Property ID As Integer = -1

    Public Property Name As String
    Public Property Username As String

    Public Property Password As New StringBuilder

    Public Property IsPasswordSet As Boolean = False
    Public Property URL As String
    Public Property Notes As String
End Class
