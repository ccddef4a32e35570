' Stores raw bytes inside a SecureString as two uppercase hex characters per byte. AppendByte and
' SetBytes encode bytes on the way in, and GetBytes decodes them through a BSTR that is zeroed and
' freed straight after it is read. Length halves the character count. Once the string is
' read-only, AppendByte quietly does nothing, while SetBytes and Clear swap in a new writable
' SecureString.
Imports System.Runtime.InteropServices
Imports System.Security

Public Class Secure_Bytes
    Private Str As New SecureString

    Private Function HexConverter(ByVal Data As Byte()) As String
        Dim Ret As String = ""
        Dim RetBuff As String = ""
        For Each b As Byte In Data
            ' Hex omits the leading zero, so 10 becomes "A" and is padded to "0A"; 255 gives "FF".
            RetBuff = Hex(b)
            If RetBuff.Length = 1 Then RetBuff = "0" & RetBuff
            Ret = Ret & RetBuff
        Next
        Return Ret
    End Function

    Private Function HexConverter(ByVal Data As String) As Byte()
        Try
            Dim Buff As New List(Of Byte)
            ' Reads the text two characters at a time, so "0AFF" gives {10, 255}; any parse
            ' failure, including an odd length, returns an empty array rather than a partial one.
            For i = 0 To Data.Length - 1 Step 2
                Buff.Add(Byte.Parse(Data(i) & Data(i + 1), Globalization.NumberStyles.HexNumber))
            Next
            Return Buff.ToArray
        Catch
            Return {}
        End Try
    End Function

    Public ReadOnly Property IsReadOnly As String
        Get
            Return Str.IsReadOnly
        End Get
    End Property

    Public ReadOnly Property Length As Integer
        Get
            ' Each byte takes two characters, so six characters report a length of 3.
            Return Str.Length / 2
        End Get
    End Property

    Public Sub AppendByte(ByVal Value As Byte)
        If Str.IsReadOnly Then Exit Sub
        Dim Buff As String = HexConverter({Value})
        Str.AppendChar(Buff(0))
        Str.AppendChar(Buff(1))
    End Sub 'Appends byte to SecureString

    Public Sub SetBytes(ByVal Data As Byte())
        ' A new instance is needed because a read-only SecureString would throw on Clear and
        ' AppendChar.
        If Str.IsReadOnly Then Str = New SecureString 'Safety code to prevent error
        Str.Clear()
        Dim buff As String = HexConverter(Data)
        For Each c As Char In buff : Str.AppendChar(c) : Next
    End Sub 'Set SecureString to a given byte array

    Public Function GetBytes() As Byte()
        Dim BSTR As IntPtr
        Dim Ret As String
        BSTR = Marshal.SecureStringToBSTR(Str)
        Ret = Marshal.PtrToStringBSTR(BSTR)
        Marshal.ZeroFreeBSTR(BSTR)
        Return HexConverter(Ret)

    End Function 'Returns Byte Array as it is held in SecureString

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
