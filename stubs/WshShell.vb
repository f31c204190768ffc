' Stand-in for the Windows Script Host's WScript.Shell object, which this machine lacks (there is no
' COM here): CreateObject("Wscript.Shell") finds this class by its ProgId. Only RegRead and RegWrite,
' the two members that Module1 calls, are here; they keep the values in
' Microsoft.Win32.Registry.LocalMachine, which Mono stores in files under MONO_REGISTRY_PATH.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ProgId("WScript.Shell")>
Public Class WshShell

    ''' <summary>
    ''' Returns the value stored under a "HKLM\key\...\value" name, and throws when there is none.
    ''' </summary>
    Public Function RegRead(ByVal Name As String) As Object
        Dim Value As Object = Nothing
        Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyPath(Name))
            If Key IsNot Nothing Then
                Value = Key.GetValue(ValueName(Name))
            End If
        End Using
        If Value Is Nothing Then
            Throw New ArgumentException("Unable to open registry key """ & Name & """ for reading.")
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Stores the value under a "HKLM\key\...\value" name. Every value Module1 writes is REG_SZ text.
    ''' </summary>
    Public Sub RegWrite(ByVal Name As String, ByVal Value As Object, ByVal Type As String)
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyPath(Name))
            Key.SetValue(ValueName(Name), Value)
        End Using
    End Sub

    ' The key below the root: "HKLM\SOFTWARE\A\B" gives "SOFTWARE\A".
    Private Function KeyPath(ByVal Name As String) As String
        Dim First As Integer = Name.IndexOf("\"c) + 1
        Return Name.Substring(First, Name.LastIndexOf("\"c) - First)
    End Function

    Private Function ValueName(ByVal Name As String) As String
        Return Name.Substring(Name.LastIndexOf("\"c) + 1)
    End Function

End Class
