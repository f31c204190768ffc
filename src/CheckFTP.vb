Imports System.Xml
Imports System.Threading
Imports System.Drawing

''' <summary>
''' The class that the host creates. It hands Module1 the host's namespace and verbose flag,
''' creates the check's timer and passes the host's calls on to Module1.
''' </summary>
Public Class CheckFTP

    Public Sub New(ByVal CallerNamespace As String, ByVal VerboseLogging As Boolean)
        Module1.CallerNamespace = CallerNamespace
        Module1._VerboseLogging = VerboseLogging
        ' Stopped until TimerStart.
        Module1.CheckTimer = New Timer(AddressOf Module1.TimerFire, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

    Public Function CheckIcon() As Image
        Return Module1.CheckIcon()
    End Function

    Public Function GetLastStatus() As Integer
        Return Module1.GetLastStatus()
    End Function

    Public Function GetLastStatusDetails() As String
        Return Module1.GetLastStatusDetails()
    End Function

    Public Function GetLastCheckTime() As DateTime
        Return Module1.GetLastCheckTime()
    End Function

    Public Sub TimerStart()
        Module1.TimerStart()
    End Sub

    Public Sub TimerStop()
        Module1.TimerStop()
    End Sub

    Public Sub RunCheck(Optional ByVal interactive As Boolean = False)
        Module1.RunCheck(interactive)
    End Sub

    Public Sub WriteValues()
        Module1.WriteValues()
    End Sub

    Public Function Import(ByVal FileName As String, Optional ByVal Simulate As Boolean = False) As Boolean
        Return Module1.Import(FileName, Simulate)
    End Function

    Public Function Export() As XmlElement
        Return Module1.Export()
    End Function

    Public Function GetFieldsList() As String(,)
        Return Module1.GetFieldsList()
    End Function

End Class
