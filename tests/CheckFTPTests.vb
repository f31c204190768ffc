Imports System.Threading
Imports System.Xml
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports Xunit

' Module1's state is shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests need an FTP server on localhost that accepts TestUser and TestPassword, and they share
''' the registry values under Key.
''' </summary>
Public Class CheckFTPTests

    ' The user of the FTP server that the README's test command starts on localhost.
    Const TestUser As String = "tester"
    Const TestPassword As String = "testpass"
    ''' <summary>
    ''' Deleting this key leaves the plug-in with no stored values; its GetLastStatus value appears
    ''' in the logged path at 424.
    ''' </summary>
    Const Key As String = "SOFTWARE\HealthMonitor\Check\CheckFTP"

    ' Writes a settings file with the seven parameters, less the one named by Missing.
    Private Shared Function SettingsFile(Optional ByVal Password As String = TestPassword, Optional ByVal Server As String = "localhost", Optional ByVal Seconds As Integer = 600, Optional ByVal Enabled As Boolean = True, Optional ByVal Logging As Boolean = False, Optional ByVal Missing As String = "") As String
        ' The Dictionary(Of String, String) initializer turns the numbers and Booleans into text,
        ' so 600 is stored as "600" and True as "True".
        Dim Values As New Dictionary(Of String, String) From {
            {"CheckSeconds", Seconds}, {"CheckEnabled", Enabled}, {"LoggingEnabled", Logging}, {"Hostname", "testhost"},
            {"FTPServerNameStr", Server}, {"FTPUserNameStr", TestUser}, {"FTPPasswordStr", Password}}
        ' When Missing matches none of the seven names, Remove returns False and the dictionary
        ' keeps all seven.
        Values.Remove(Missing)
        Dim FileName As String = IO.Path.GetTempFileName()
        ' Call is needed because a VB statement cannot begin with New. Each parameter becomes a
        ' child element of a CheckFTP root.
        Call New XElement("CheckFTP", From V In Values Select New XElement(V.Key, V.Value)).Save(FileName)
        Return FileName
    End Function

    ' Creates the plug-in as the host does, imports and saves the settings, and forgets what the host received.
    Private Shared Function Load(ByVal Settings As String, Optional ByVal Verbose As Boolean = False) As HM_Plugin.CheckFTP
        Dim Check As New HM_Plugin.CheckFTP("CheckFTPTests", Verbose)
        Assert.True(Check.Import(Settings))
        Check.WriteValues()
        ' The recorders are shared module fields, so clearing them leaves each test only its own
        ' calls.
        Logging.Lines.Clear()
        Logging.Rows.Clear()
        ProcessNotification.Notifications.Clear()
        Return Check
    End Function

    <Fact>
    Public Sub CheckIconReturnsTheEmbeddedIcon()
        Assert.Equal(16, New HM_Plugin.CheckFTP("CheckFTPTests", False).CheckIcon().Width)
    End Sub

    <Fact>
    Public Sub InteractiveCheckStoresTheResultAndTellsTheHostNothing()
        Dim Check As HM_Plugin.CheckFTP = Load(SettingsFile(Logging:=True))
        Check.RunCheck(True)
        Assert.Equal(0, Check.GetLastStatus())
        Assert.Equal("OK", Check.GetLastStatusDetails())

        ' The result changes without WriteValues, so RunCheck uses the imported values directly.
        Check.Import(SettingsFile(Password:="wrong", Logging:=True))
        Check.RunCheck(True)
        Assert.Equal(2, Check.GetLastStatus())
        Assert.StartsWith("530 ", Check.GetLastStatusDetails())

        Check.Import(SettingsFile(Server:="nohost.invalid", Logging:=True))
        Check.RunCheck(True)
        Assert.Equal(2, Check.GetLastStatus())
        ' The pattern matches empty text and any "nnn text" reply line, so this asserts that the
        ' details hold an error message rather than a server reply.
        Assert.DoesNotMatch("^(\d{3} .*)?$", Check.GetLastStatusDetails())

        Assert.Empty(ProcessNotification.Notifications)
        Assert.Empty(Logging.Rows)
    End Sub

    <Fact>
    Public Sub TimerRunsTheCheckUntilStoppedAndOnlyWhenEnabled()
        ' The failing run stores status 2, which becomes the LastResult of the first scheduled
        ' notification.
        Dim Check As HM_Plugin.CheckFTP = Load(SettingsFile(Server:="nohost.invalid"))
        Check.RunCheck(True)
        Check.Import(SettingsFile(Seconds:=1))
        Check.WriteValues()
        Check.TimerStart()
        ' Polls every 100 ms for up to 10 s until the first scheduled run reports.
        Dim Deadline As DateTime = Now.AddSeconds(10)
        Do While ProcessNotification.Notifications.Count = 0 AndAlso Now < Deadline
            Thread.Sleep(100)
        Loop
        Check.TimerStop()
        Dim First() As Object = ProcessNotification.Notifications(0)
        ' Index 4, LastTime, is skipped; the others are host, check, result 0, last result 2,
        ' message and the Simulate flag.
        Assert.Equal({"testhost", "CheckFTP", "0", "2", "OK", "False"}, {First(0), First(1), First(2), First(3), First(5), First(6)}.Select(Function(V) CStr(V)))
        ' The first pause lets a run already in progress finish. The count must then stay
        ' unchanged over 2.5 s, more than two 1 s intervals.
        Thread.Sleep(1500)
        Dim Count As Integer = ProcessNotification.Notifications.Count
        Thread.Sleep(2500)
        Assert.Equal(Count, ProcessNotification.Notifications.Count)

        ' With CheckEnabled False, timer fires produce no runs and so no notifications.
        Check = Load(SettingsFile(Seconds:=1, Enabled:=False))
        Check.TimerStart()
        Thread.Sleep(2500)
        Check.TimerStop()
        Assert.Empty(ProcessNotification.Notifications)
    End Sub

    <Fact>
    Public Sub ScheduledRunsLogFailuresAndTheFirstRecoveryOnly()
        Dim Check As HM_Plugin.CheckFTP = Load(SettingsFile(Password:="wrong", Logging:=True))
        Check.RunCheck()
        Check.Import(SettingsFile(Logging:=True))
        Check.RunCheck()
        Check.RunCheck()
        ' Scheduled runs notify every time, failure, recovery and OK, but only the failure and the
        ' first recovery reach Log2DB.
        Assert.Equal(3, ProcessNotification.Notifications.Count)
        Assert.Equal(2, Logging.Rows.Count)
        Dim Failed() As Object = Logging.Rows(0)
        Dim Field(,) As String = Failed(4)
        Assert.Equal({"testhost", "CheckFTP", "2", "RemoteHost", "String255", "localhost"}, {Failed(0), Failed(1), Failed(2), Field(0, 0), Field(0, 1), Field(0, 2)}.Select(Function(V) CStr(V)))
        Assert.StartsWith("530 ", Failed(3))
        ' The recovery row is recorded with result 3 and message "OK".
        Assert.Equal({"3", "OK"}, {CStr(Logging.Rows(1)(2)), CStr(Logging.Rows(1)(3))})
    End Sub

    <Fact>
    Public Sub LastStatusGivesDefaultsUntilACheckStoresOne()
        Dim Check As New HM_Plugin.CheckFTP("CheckFTPTests", False)
        ' Passing False keeps DeleteSubKeyTree from throwing when the key is absent.
        Registry.LocalMachine.DeleteSubKeyTree(Key, False)
        Dim Before As DateTime = Now.AddSeconds(-1)
        Assert.Equal(0, Check.GetLastStatus())
        Assert.Equal("The result details is null, maybe the check has never been started...", Check.GetLastStatusDetails())
        ' With no stored time, GetLastCheckTime gives the current time, so it falls inside this
        ' window.
        Assert.InRange(Check.GetLastCheckTime(), Before, Now)

        Check.Import(SettingsFile(Password:="wrong"))
        Check.RunCheck(True)
        Assert.Equal(2, Check.GetLastStatus())
        Assert.StartsWith("530 ", Check.GetLastStatusDetails())
        Assert.InRange(Check.GetLastCheckTime(), Before, Now)
    End Sub

    <Fact>
    Public Sub TimerStartSavesDefaultsAndReadsTheRegistryOverImportedValues()
        Dim Check As New HM_Plugin.CheckFTP("CheckFTPTests", False)
        Registry.LocalMachine.DeleteSubKeyTree(Key, False)
        Check.TimerStart()
        Check.TimerStop()
        Using Saved As RegistryKey = Registry.LocalMachine.OpenSubKey(Key)
            ' With nothing stored, TimerStart saves these defaults as text.
            Assert.Equal({"600", "True", "False", "Localhost"}, {"CheckSeconds", "CheckEnabled", "LoggingEnabled", "Hostname"}.Select(Function(Name) Saved.GetValue(Name)))
            ' The default password is saved protected, not as plain text.
            Assert.NotEqual("password", Saved.GetValue("FTPPasswordStr"))
        End Using
        Dim Stored As String = Check.Export().OuterXml

        ' The import succeeds, but TimerStart reloads the stored values, so the export is
        ' unchanged.
        Assert.True(Check.Import(SettingsFile(Password:="other", Seconds:=5, Enabled:=False, Logging:=True)))
        Check.TimerStart()
        Check.TimerStop()
        Assert.Equal(Stored, Check.Export().OuterXml)
    End Sub

    <Fact>
    Public Sub ImportChangesExportOnlyWhenTheFileIsCompleteAndNotSimulated()
        Dim Check As HM_Plugin.CheckFTP = Load(SettingsFile())
        Dim Before As String = Check.Export().OuterXml
        ' A simulated import reports success and changes nothing.
        Assert.True(Check.Import(SettingsFile(Password:="other", Seconds:=30), Simulate:=True))
        Assert.Equal(Before, Check.Export().OuterXml)
        Assert.False(Check.Import(SettingsFile(Password:="other", Seconds:=30, Missing:="FTPUserNameStr")))
        Assert.Equal(Before, Check.Export().OuterXml)

        Assert.True(Check.Import(SettingsFile(Password:="other", Seconds:=30)))
        ' Export lists the parameters in this fixed order, with the password as plain text.
        Assert.Equal("<CheckFTP><CheckSeconds>30</CheckSeconds><CheckEnabled>True</CheckEnabled><LoggingEnabled>False</LoggingEnabled>" &
                     "<Hostname>testhost</Hostname><FTPServerNameStr>localhost</FTPServerNameStr><FTPUserNameStr>tester</FTPUserNameStr>" &
                     "<FTPPasswordStr>other</FTPPasswordStr></CheckFTP>", Check.Export().OuterXml)
    End Sub

    <Fact>
    Public Sub FieldsListGivesTheRemoteHostField()
        Dim Fields(,) As String = New HM_Plugin.CheckFTP("CheckFTPTests", False).GetFieldsList()
        Assert.Equal(1, Fields.GetLength(0))
        Assert.Equal({"String255", "RemoteHost"}, {Fields(0, 0), Fields(0, 1)})
    End Sub

    <Fact>
    Public Sub TextLogGetsTaggedLinesAndTheStepsOnlyWhenVerbose()
        Dim Check As HM_Plugin.CheckFTP = Load(SettingsFile(), Verbose:=True)
        Check.RunCheck(True)
        ' Verbose runs log their steps, each tagged with "[CheckFTP]".
        Assert.Equal({"[CheckFTP] Starting Routine", "[CheckFTP] Authenticated"}, Logging.Lines)

        Check = Load(SettingsFile())
        Check.RunCheck(True)
        Registry.LocalMachine.DeleteSubKeyTree(Key, False)
        Check.GetLastStatus()
        ' The non-verbose run logged nothing, so the only line is the failed read, which names the
        ' full HKLM value path.
        Assert.Equal({"[CheckFTP] Failed to Read registry value: HKLM\SOFTWARE\HealthMonitor\Check\CheckFTP\GetLastStatus"}, Logging.Lines)
    End Sub

End Class
