' A short stand-in for the monitoring host that loads the check: it creates the plug-in, feeds it a
' settings file, runs it once and then on its timer, and prints what the plug-in sends back.
Imports System.Drawing

Module Program

    Sub Main(ByVal args() As String)
        ' Passes "ExampleHost" as the caller namespace and True for verbose logging; the
        ' constructor creates the check's timer stopped, so nothing runs on a schedule until
        ' TimerStart.
        Dim Check As New HM_Plugin.CheckFTP("ExampleHost", True)
        Dim Icon As Image = Check.CheckIcon()
        Console.WriteLine("Icon: " & Icon.Width & "x" & Icon.Height)
        Dim Fields(,) As String = Check.GetFieldsList()
        ' Fields is two-dimensional. The tests expect one row holding "String255" and "RemoteHost"
        ' in its first two columns.
        Console.WriteLine("Extra field: " & Fields(0, 0) & " " & Fields(0, 1))
        PrintStatus(Check)

        ' args(0) must be given, or this line throws before Import runs. Import returns False when
        ' the settings file lacks one of its parameters.
        If Not Check.Import(args(0)) Then
            Console.WriteLine("Import refused: " & args(0))
            Environment.Exit(1)
        End If
        ' TimerStart reads the stored values over imported ones, so without this save the timer
        ' would run with the old settings.
        Check.WriteValues()
        Console.WriteLine("Imported and saved " & args(0))

        ' An interactive run stores its result but calls neither the notification engine nor
        ' Log2DB.
        Check.RunCheck(True)
        PrintStatus(Check)
        Console.WriteLine("Export: " & Check.Export().OuterXml)

        Check.TimerStart()
        Console.WriteLine("Timer started: press Enter to stop")
        ' The timer runs the check on its own thread while the main thread waits here.
        Console.ReadLine()
        Check.TimerStop()
        PrintStatus(Check)
    End Sub

    Sub PrintStatus(ByVal Check As HM_Plugin.CheckFTP)
        Console.WriteLine("Last status: " & Check.GetLastStatus() & " """ & Check.GetLastStatusDetails() & """ at " & Check.GetLastCheckTime())
    End Sub

End Module

Module Logging

    Public Sub TextFileLogging(ByVal MessageString As String)
        Console.WriteLine("Log: " & MessageString)
    End Sub

    Public Sub Log2DB(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal MessageString As String, ByVal XTraField(,) As String)
        ' The row's extra field is ordered differently from GetFieldsList: column 0 holds the
        ' name, column 2 the value, so the array needs at least three columns.
        Console.WriteLine("Database row: " & Hostname & " " & CheckName & " " & Result & " """ & MessageString & """ " & XTraField(0, 0) & "=" & XTraField(0, 2))
    End Sub

End Module

Module ProcessNotification

    Public Sub ProcessNotificationEngine(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal LastResult As Integer, ByVal LastTime As DateTime, ByVal MessageString As String, ByVal Simulate As Boolean)
        Console.WriteLine("Notification: " & Hostname & " " & CheckName & " " & Result & " (was " & LastResult & " at " & LastTime & ") """ & MessageString & """ simulate " & Simulate)
    End Sub

End Module
