Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text

Public Class Secure_String
    Private Str As New SecureString

    Public ReadOnly Property IsReadOnly As String
        Get
            Return Str.IsReadOnly
        End Get
    End Property

    Public ReadOnly Property Length As Integer
        Get
            Return Str.Length
        End Get
    End Property

    Public Sub AppendChar(ByVal Value As Char)
        ' Once read-only, appends are silently ignored, unlike SetString and Clear, which replace
        ' the store.
        If Str.IsReadOnly Then Exit Sub
        Str.AppendChar(Value)
    End Sub 'Appends char to SecureString

    Public Sub SetString(ByVal Value As String)
        ' A read-only SecureString throws on Clear and AppendChar, so it is swapped for a fresh
        ' writable one.
        If Str.IsReadOnly Then Str = New SecureString 'Safety code to prevent error
        Str.Clear()
        For Each c As Char In Value : Str.AppendChar(c) : Next
    End Sub 'Set SecureString to a given string

    Public Function GetString() As StringBuilder
        Dim BSTR As IntPtr
        Dim Ret As New StringBuilder
        ' The BSTR copy is zeroed and freed right after reading, but the returned StringBuilder
        ' holds the plain text in ordinary memory.
        BSTR = Marshal.SecureStringToBSTR(Str)
        Ret.Append(Marshal.PtrToStringBSTR(BSTR))
        Marshal.ZeroFreeBSTR(BSTR)
        Return Ret
    End Function 'Returns string as it is held in SecureString

    Public Sub Clear()
        If Str.IsReadOnly Then
            Str = New SecureString
        End If
        Str.Clear()
    End Sub 'Clears Control

    Public Sub MakeReadOnly()
        Str.MakeReadOnly()
    End Sub

End Class
