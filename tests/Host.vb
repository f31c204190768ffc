' The host's side for the tests: the entry point, and the two modules that the plug-in calls in the
' entry assembly, recording what they receive.
Module Program

    Sub Main(ByVal args() As String)
        ' Runs the xUnit runner in-process with the command-line arguments, waits for it and exits
        ' with its result code.
        Environment.Exit(Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult())
    End Sub

End Module

Public Module Logging

    ''' <summary>
    ''' Shared by every test and written from timer callbacks on pool threads, so each add takes a
    ''' SyncLock on the list.
    ''' </summary>
    Public Lines As New List(Of String)
    Public Rows As New List(Of Object())

    Public Sub TextFileLogging(ByVal MessageString As String)
        SyncLock Lines
            Lines.Add(MessageString)
        End SyncLock
    End Sub

    Public Sub Log2DB(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal MessageString As String, ByVal XTraField(,) As String)
        SyncLock Rows
            ' The tests read rows by position: 2 is the result, 3 the message and 4 the
            ' extra-field array.
            Rows.Add(New Object() {Hostname, CheckName, Result, MessageString, XTraField})
        End SyncLock
    End Sub

End Module

Public Module ProcessNotification

    Public Notifications As New List(Of Object())

    Public Sub ProcessNotificationEngine(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal LastResult As Integer, ByVal LastTime As DateTime, ByVal MessageString As String, ByVal Simulate As Boolean)
        SyncLock Notifications
            ' The row keeps the parameter order; the tests skip index 4, LastTime, when comparing.
            Notifications.Add(New Object() {Hostname, CheckName, Result, LastResult, LastTime, MessageString, Simulate})
        End SyncLock
    End Sub

End Module
