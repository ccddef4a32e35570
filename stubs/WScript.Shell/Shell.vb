' Stand-in for the Windows Script Host's WScript.Shell COM object (there is no COM here):
' CreateObject("WScript.Shell") finds this class by its ProgId. A shortcut is saved as a text
' file of its values, one "Name=Value" line each, not in the Windows .lnk format.
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("WScript.Shell")>
Public Class Shell

    Public Function CreateShortcut(ByVal Path As String) As Shortcut
        Return New Shortcut(Path)
    End Function

End Class

<ComVisible(True)>
Public Class Shortcut
    Private ReadOnly FullName As String

    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property WindowStyle As Integer = 1
    Public Property IconLocation As String = ""

    Public Sub New(ByVal Path As String)
        FullName = Path
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(FullName, {"TargetPath=" & TargetPath,
                                         "WorkingDirectory=" & WorkingDirectory,
                                         "WindowStyle=" & WindowStyle,
                                         "IconLocation=" & IconLocation})
    End Sub

End Class
