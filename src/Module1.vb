' Runs an FTP login check for a host application on a timer, and keeps its settings and last
' outcome under a registry key named after the check. ReadValues loads the settings and saves
' defaults for any that are missing. TimerStart then arms the timer, and each TimerFire calls
' RunCheck, which logs in over FTP, reports the outcome and stores the status, details and time
' that the GetLast functions read back. Text logging, notification and database logging are passed
' by reflection to types in the entry assembly under CallerNamespace, so all of them depend on
' that field. Import and Export move the same seven settings to and from XML.
Imports System.Xml
Imports System.IO
Imports System.Threading
Imports System.Drawing
Imports System.Reflection

Module Module1

    ''' <summary>
    ''' Name of the manifest resource that CheckIcon loads from the calling assembly.
    ''' </summary>
    Dim IconName As String = "HM_Plugin.Folderhtml.ico"

#Region "Public parameters"
    ''' <summary>
    ''' Used as a registry key segment, as the XML element name in Import and Export, and as the
    ''' prefix of every log line.
    ''' </summary>
    Public _Name = "CheckFTP"
    Friend CheckTimer As Threading.Timer
    Friend CallerNamespace As String ' Namespace of the calling application
    ''' <summary>
    ''' LastTime and LastResult hold the previous run's outcome until RunCheck replaces them, which
    ''' is after Notify and Log2DB have read them.
    ''' </summary>
    Friend LastTime As DateTime
    Friend LastResult As Integer
    Friend Hostname As String
    Friend _VerboseLogging As Boolean
    ''' <summary>
    ''' Set by ReadValues once it finishes, including when some values were replaced by defaults; it
    ''' stays unset if ReadValues throws.
    ''' </summary>
    Friend LoadedParameters As Boolean
    Friend CheckSeconds As Integer
    Friend CheckEnabled As Boolean
    Friend LoggingEnabled As Boolean

    ''' <summary>
    ''' These defaults apply until ReadValues replaces them. ReadValues also restores them when a
    ''' registry value is missing.
    ''' </summary>
    Public FTPServerNameStr As String = "ftp.domain.com"
    Public FTPUserNameStr As String = "user1"
    Public FTPPasswordStr As String = "password"

    ''' <summary>
    ''' Used both to format the check time in RunCheck and to parse it in GetLastCheckTime, so the
    ''' stored text round-trips.
    ''' </summary>
    Friend myDTFI As Globalization.DateTimeFormatInfo
#End Region

#Region "Common methods"
    ''' <summary>
    ''' If the resource is missing, the stream is Nothing and the Bitmap constructor throws. The
    ''' error is logged and the function returns Nothing.
    ''' </summary>
    Public Function CheckIcon() As Image
        Try
            Dim myStream As System.IO.Stream
            Dim myAssembly As Assembly
            myAssembly = Reflection.Assembly.GetCallingAssembly()
            myStream = myAssembly.GetManifestResourceStream(IconName)
            Dim TheIcon As New Bitmap(myStream)
            Return TheIcon
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' On a missing value this returns 0. If the stored text fails CInt, the exception is logged
    ''' and the function falls through to the Integer default, which is also 0.
    ''' </summary>
    Public Function GetLastStatus() As Integer
        Dim Result As String
        Try
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastStatus", Result) Then
                Return 0
            Else
                Return CInt(Result)
            End If
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' If the read throws, the function returns Nothing rather than the fallback text.
    ''' </summary>
    Public Function GetLastStatusDetails() As String
        Dim Result As String
        Try
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastStatusDetails", Result) Then
                Return "The result details is null, maybe the check has never been started..."
            Else
                Return Result
            End If
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' A missing value gives the current time. A value that does not parse is logged, and the
    ''' function returns the default DateTime.
    ''' </summary>
    Public Function GetLastCheckTime() As DateTime
        Dim Result As String
        Try
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastCheckTime", Result) Then
                Return Now()
            Else
                Return DateTime.Parse(Result, myDTFI)
            End If
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Queries WMI on the local machine ("."). Hostname ends up as the name of the last row
    ''' returned, and "Localhost" is used if the query fails.
    ''' </summary>
    Public Sub GetHostname()
        Try
            Dim strComputer As String = "."
            Dim objWMIService As Object
            objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2")
            Dim colItems As Object = objWMIService.ExecQuery("Select * from Win32_ComputerSystem")

            Dim objItem As Object
            For Each objItem In colItems
                Hostname = objItem.name
            Next
        Catch ex As Exception
            Hostname = "Localhost"
            Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the new result together with the previous LastResult and LastTime, so the receiver
    ''' can compare the two. The last argument is always False.
    ''' </summary>
    Public Function Notify(ByVal Result As Integer, ByVal MessageString As String)
        Try
            Dim bf As BindingFlags = BindingFlags.Static Or BindingFlags.Public
            Dim type As System.Type = System.Reflection.Assembly.GetEntryAssembly().GetType(CallerNamespace & ".ProcessNotification")
            Dim mi As MethodInfo = type.GetMethod("ProcessNotificationEngine", bf)
            Dim args As Object() = New Object(6) {}
            args(0) = Hostname
            args(1) = _Name
            args(2) = Result
            args(3) = LastResult
            args(4) = LastTime
            args(5) = MessageString
            args(6) = False '<- Simulate
            mi.Invoke(Nothing, args)
        Catch ex As Exception
            Log(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Only status changes are sent. A 0 that follows 0 or 3 is dropped, and a 0 that follows 1 or
    ''' 2 is sent as 3. For example, LastResult 2 and Result 0 gives one row with status 3. RunCheck
    ''' still stores the plain 0 in LastResult, so the next 0 is dropped.
    ''' </summary>
    Public Function Log2DB(ByVal Result As Integer, ByVal MessageString As String)
        Try
            If Result = 0 And (LastResult = 0 Or LastResult = 3) Then
                'Nothing to do!
            Else
                If Result = 0 And (LastResult = 1 Or LastResult = 2) Then
                    'Risolto...
                    Result = 3
                End If
                Dim bf As BindingFlags = BindingFlags.Static Or BindingFlags.Public
                Dim type As System.Type = System.Reflection.Assembly.GetEntryAssembly().GetType(CallerNamespace & ".Logging")
                Dim mi As MethodInfo = type.GetMethod("Log2DB", bf)

                ' One extra field as a 1×3 array in the order name, type and value. This differs
                ' from GetFieldsList, which holds type and then name.
                Dim XTraField(,) As String = New String(0, 2) {}
                XTraField(0, 0) = "RemoteHost"
                XTraField(0, 1) = "String255"
                XTraField(0, 2) = FTPServerNameStr

                Dim args As Object() = New Object(4) {}
                args(0) = Hostname
                args(1) = _Name
                args(2) = Result
                args(3) = MessageString
                args(4) = XTraField
                mi.Invoke(Nothing, args)
            End If
        Catch ex As Exception
            Log(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Has no handler of its own. A failure here goes back to the caller, and the Catch blocks that
    ''' call Log would then throw again.
    ''' </summary>
    Public Function Log(ByVal messagestring As String)
        Dim bf As BindingFlags = BindingFlags.Static Or BindingFlags.Public
        Dim type As System.Type = System.Reflection.Assembly.GetEntryAssembly().GetType(CallerNamespace & ".Logging")
        Dim mi As MethodInfo = type.GetMethod("TextFileLogging", bf)
        Dim args As Object() = New Object(0) {}
        args(0) = "[" & _Name & "] " & messagestring
        mi.Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' Settings are reloaded before arming, so a changed CheckSeconds takes effect. For example,
    ''' 600 gives 600000 ms for both the first delay and the period. When CheckEnabled is false the
    ''' timer is left as it was. CheckTimer must already exist.
    ''' </summary>
    Public Sub TimerStart()
        Try
            ReadValues()
            If CheckEnabled Then
                CheckTimer.Change(CheckSeconds * 1000, CheckSeconds * 1000)
            End If
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Sub

    Public Sub TimerStop()
        ' An infinite due time and period stop further callbacks until
        ' TimerStart is called.
        CheckTimer.Change(Timeout.Infinite, Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Has the Object parameter a TimerCallback needs. The state argument is ignored.
    ''' </summary>
    Public Sub TimerFire(ByVal udtObject As Object)
        If _VerboseLogging Then
            Log("Run Check")
        End If
        RunCheck()
    End Sub

    ''' <summary>
    ''' Reads through the late-bound WScript.Shell RegRead. On any failure it logs the key, returns
    ''' False and leaves KeyValue unassigned. Callers that pass an Integer or Boolean field rely on
    ''' the ByRef copy-back to convert the returned text.
    ''' </summary>
    Public Function ReadValue(ByVal KeyName As String, ByRef KeyValue As String) As Boolean
        ReadValue = False
        Dim myShell As Object
        Try
            myShell = CreateObject("Wscript.Shell")
            KeyValue = myShell.RegRead(KeyName)
            ReadValue = True
        Catch ex As Exception
            Log("Failed to Read registry value: " & KeyName)
        End Try
    End Function

    ''' <summary>
    ''' Every value is stored as REG_SZ. Integer and Boolean arguments arrive already converted to
    ''' text, such as "600" or "True".
    ''' </summary>
    Public Function WriteStringValue(ByVal KeyName As String, ByVal KeyValue As String) As Boolean
        WriteStringValue = True
        Dim myShell As Object
        Try
            myShell = CreateObject("Wscript.Shell")
            myShell.RegWrite(KeyName, KeyValue, "REG_SZ")
        Catch ex As Exception
            WriteStringValue = False
            Log("Failed to Write registry value: " & KeyName)
        End Try
    End Function

    ''' <summary>
    ''' The FTP password is stored as Base64 text, protected for the account that runs the check.
    ''' A stored value that does not unprotect, such as one saved as plain text, is used as it is.
    ''' </summary>
    Private Function ProtectPassword(ByVal Password As String) As String
        ' Protects the UTF-8 bytes with no extra entropy and stores them as Base64, so the result
        ' fits a REG_SZ value.
        Return Convert.ToBase64String(Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(Password), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser))
    End Function

    Private Function UnprotectPassword(ByVal Stored As String) As String
        Try
            ' Reverses ProtectPassword step by step. Text that is not Base64, or data protected
            ' under another account, makes one of these steps throw.
            Return System.Text.Encoding.UTF8.GetString(Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(Stored), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Return Stored
        End Try
    End Function

#End Region

#Region "Import/Export"
    ''' <summary>
    ''' Takes the first element with this name under any element named after the check, anywhere in
    ''' the document. A missing node causes a NullReferenceException, which turns into the
    ''' "**Error**" marker. A parameter whose text is literally "**Error**" therefore reads as
    ''' missing.
    ''' </summary>
    Private Function SearchParameter(ByVal Doc As XmlDocument, ByVal ParameterName As String) As String
        Try
            Dim Node As XmlNode = Doc.SelectSingleNode("//" & _Name & "/" & ParameterName)
            SearchParameter = Node.InnerText
        Catch ex As Exception
            If _VerboseLogging Then
                Log("Error importing parameter:" & ParameterName)
            End If
            SearchParameter = "**Error**"
        End Try

    End Function

    ''' <summary>
    ''' Joins every match with ";" and splits the result again, so semicolons inside a value split
    ''' it too. For example, nodes "a" and "b;c" give "a;b;c;", which is trimmed and becomes three
    ''' elements. No matches gives an empty array, and an exception gives Nothing.
    ''' </summary>
    Private Function SearchParameterArray(ByVal Doc As XmlDocument, ByVal ParameterName As String) As String()
        Try
            Dim Node As XmlNode
            Dim Nodelist As XmlNodeList
            Dim MyString As String
            MyString = ""
            Nodelist = Doc.SelectNodes("//" & _Name & "/" & ParameterName)
            For Each Node In Nodelist
                MyString = MyString & Node.InnerText & ";"
            Next
            If MyString <> "" Then
                MyString = MyString.Remove(MyString.Length - 1, 1)
                Return MyString.Split(";"c)
            Else
                Return Array.CreateInstance(GetType(String), 0)
            End If
        Catch ex As Exception
            If _VerboseLogging Then
                Log("Error importing parameter:" & ParameterName)
            End If
        End Try

    End Function

    ''' <summary>
    ''' The element is created in the parent's own document, so it can be appended there. Passing
    ''' Nothing for the text leaves the element with no text.
    ''' </summary>
    Public Function CreateAppendElement(ByVal parentNode As System.Xml.XmlNode, ByVal name As String, Optional ByVal innerText As String = Nothing) As XmlElement
        Dim childElement As XmlElement = parentNode.OwnerDocument.CreateElement(name)
        If innerText IsNot Nothing Then
            childElement.InnerText = innerText
        End If
        parentNode.AppendChild(childElement)
        Return childElement
    End Function

    ''' <summary>
    ''' Each failed read sets its default and clears ReturnCode. All reads are still attempted, so
    ''' one missing value does not stop the others.
    ''' </summary>
    Public Sub ReadValues()
        Dim ReturnCode As Boolean
        Try
            ReturnCode = True
            If _VerboseLogging Then
                Log("Reading Values")
            End If
            ' The text read converts back into the Integer (or Boolean) field through ByRef
            ' copy-back. A value that does not convert throws into the Catch below, and the values
            ' after it are not read.
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\CheckSeconds", CheckSeconds) Then
                CheckSeconds = 600
                ReturnCode = False
            End If

            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\CheckEnabled", CheckEnabled) Then
                CheckEnabled = True
                ReturnCode = False
            End If

            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\LoggingEnabled", LoggingEnabled) Then
                LoggingEnabled = False
                ReturnCode = False
            End If

            ' With no stored hostname, the name comes from WMI instead of a fixed default.
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\Hostname", Hostname) Then
                GetHostname()
                ReturnCode = False
            End If
            ' A missing FTP value gets its default, which WriteValues then saves.
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\FTPServerNameStr", FTPServerNameStr) Then
                'Specific code for this check
                FTPServerNameStr = "ftp.domain.com"
                ReturnCode = False
            End If
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\FTPUserNameStr", FTPUserNameStr) Then
                'Specific code for this check
                FTPUserNameStr = "user1"
                ReturnCode = False
            End If
            ' The stored password is unprotected here, so FTPPasswordStr always holds plain text
            ' in memory. The default is already plain.
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\FTPPasswordStr", FTPPasswordStr) Then
                'Specific code for this check
                FTPPasswordStr = "password"
                ReturnCode = False
            Else
                FTPPasswordStr = UnprotectPassword(FTPPasswordStr)
            End If

            ' Any missing value was replaced by its default. Writing
            ' everything back stores those defaults, so the next read finds them all.
            If Not ReturnCode Then
                If _VerboseLogging Then
                    Log("Some parameters weren't readed correctly, I set it to the default values and saved")
                End If
                WriteValues()
            End If
            ' Set even when defaults were used, because those defaults were just saved.
            LoadedParameters = True
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each write reports its own failure through WriteStringValue, and the return values are
    ''' ignored, so one failed key does not stop the rest.
    ''' </summary>
    Public Sub WriteValues()
        Try
            If _VerboseLogging Then
                Log("Writing Values")
            End If
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\CheckSeconds", CheckSeconds)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\CheckEnabled", CheckEnabled)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\LoggingEnabled", LoggingEnabled)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\Hostname", Hostname)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\FTPServerNameStr", FTPServerNameStr)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\FTPUserNameStr", FTPUserNameStr)
            ' Only the stored copy is protected. FTPPasswordStr itself stays plain.
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\FTPPasswordStr", ProtectPassword(FTPPasswordStr))

        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' An interactive run skips notification and database logging, but it still updates LastTime,
    ''' LastResult and the stored status. The port is always 21.
    ''' </summary>
    Public Sub RunCheck(Optional ByVal interactive As Boolean = False)
        Dim Result As Integer
        Dim MessageString As String
        Try
            ' The FTP connection settings are copied from the module fields on every run, so
            ' changes from ReadValues or Import apply on the next check.
            FTP.sRemoteHost = FTPServerNameStr
            FTP.sRemoteUser = FTPUserNameStr
            FTP.sRemotePassword = FTPPasswordStr
            FTP.iRemotePort = 21
            'Performing Check...
            If _VerboseLogging Then
                Log("Starting Routine")
            End If
            ' A successful login gives status 0 and closes the connection. A refused login gives
            ' status 2, with the FTP message as the details.
            If FTP.Login Then
                If _VerboseLogging Then
                    Log("Authenticated")
                End If
                Result = 0
                MessageString = "OK"
                FTP.CloseConnection()
            Else
                If _VerboseLogging Then
                    Log(FTP.FTP_MessageString)
                End If
                Result = 2
                MessageString = FTP.FTP_MessageString
            End If

            ' Notify and Log2DB run before LastResult and LastTime are updated, because both
            ' compare against the previous run.
            If Not interactive Then
                Notify(Result, MessageString)
                If LoggingEnabled Then
                    Log2DB(Result, MessageString)
                End If
            End If

            LastTime = Now()
            LastResult = Result
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastStatus", Result)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastStatusDetails", MessageString)
            ' Formatted with myDTFI so that GetLastCheckTime can parse it back.
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastCheckTime", Now().ToString(myDTFI))
        Catch ex As Exception
            ' Any exception during the check is treated as status 2 with a fixed message.
            Result = 2
            MessageString = "Error performing check"
            Log(ex.ToString)
            ' The failure is reported and stored as a failed login is.
            If Not interactive Then
                Notify(Result, MessageString)
                If LoggingEnabled Then
                    Log2DB(Result, MessageString)
                End If
            End If
            LastTime = Now()
            LastResult = Result
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastStatus", Result)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastStatusDetails", MessageString)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Check\" & _Name & "\GetLastCheckTime", Now().ToString(myDTFI))
        End Try

    End Sub

    ''' <summary>
    ''' First checks all seven parameters, and only then reads them again and assigns them, so a
    ''' file with one missing parameter changes nothing. Simulate runs only the check. Imported
    ''' values are not written to the registry here. A CInt or CBool failure is shown in a message
    ''' box, and the function then returns False.
    ''' </summary>
    Public Function Import(ByVal FileName As String, Optional ByVal Simulate As Boolean = False) As Boolean
        Try
            Dim Result As String
            If _VerboseLogging Then
                Log("Starting Import")
            End If
            Dim XMLImportDoc As XmlDocument = New XmlDocument()
            XMLImportDoc.Load(FileName)

            Dim ErrorInParameters As Boolean = False

            Result = SearchParameter(XMLImportDoc, "CheckSeconds")
            If Result = "**Error**" Then ErrorInParameters = True

            Result = SearchParameter(XMLImportDoc, "CheckEnabled")
            If Result = "**Error**" Then ErrorInParameters = True

            Result = SearchParameter(XMLImportDoc, "LoggingEnabled")
            If Result = "**Error**" Then ErrorInParameters = True

            Result = SearchParameter(XMLImportDoc, "Hostname")
            If Result = "**Error**" Then ErrorInParameters = True

            Result = SearchParameter(XMLImportDoc, "FTPServerNameStr")
            If Result = "**Error**" Then ErrorInParameters = True
            Result = SearchParameter(XMLImportDoc, "FTPUserNameStr")
            If Result = "**Error**" Then ErrorInParameters = True
            Result = SearchParameter(XMLImportDoc, "FTPPasswordStr")
            If Result = "**Error**" Then ErrorInParameters = True
            If Not Simulate And Not ErrorInParameters Then
                CheckSeconds = CInt(SearchParameter(XMLImportDoc, "CheckSeconds"))
                CheckEnabled = CBool(SearchParameter(XMLImportDoc, "CheckEnabled"))
                LoggingEnabled = CBool(SearchParameter(XMLImportDoc, "LoggingEnabled"))
                Hostname = SearchParameter(XMLImportDoc, "Hostname")
                FTPServerNameStr = SearchParameter(XMLImportDoc, "FTPServerNameStr")
                FTPUserNameStr = SearchParameter(XMLImportDoc, "FTPUserNameStr")
                ' The password is taken exactly as it appears in the XML, with no unprotect step.
                FTPPasswordStr = SearchParameter(XMLImportDoc, "FTPPasswordStr")
            End If

            Return Not ErrorInParameters

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The element belongs to a new, separate document and is never appended to it. A caller must
    ''' import it into its own document before adding it there. Booleans are written as "True" or
    ''' "False", which CBool in Import accepts back.
    ''' </summary>
    Public Function Export() As XmlElement
        Try
            If _VerboseLogging Then
                Log("Starting Export")
            End If
            Dim XMLExportDoc As XmlDocument = New XmlDocument()
            Dim XMLExportParameters As XmlElement = XMLExportDoc.CreateElement(_Name)
            CreateAppendElement(XMLExportParameters, "CheckSeconds", CheckSeconds)
            CreateAppendElement(XMLExportParameters, "CheckEnabled", CheckEnabled)
            CreateAppendElement(XMLExportParameters, "LoggingEnabled", LoggingEnabled)
            CreateAppendElement(XMLExportParameters, "Hostname", Hostname)
            CreateAppendElement(XMLExportParameters, "FTPServerNameStr", FTPServerNameStr)
            CreateAppendElement(XMLExportParameters, "FTPUserNameStr", FTPUserNameStr)
            ' The password is written in the plain form held in memory.
            CreateAppendElement(XMLExportParameters, "FTPPasswordStr", FTPPasswordStr)
            Export = XMLExportParameters
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function
#End Region

#Region "XtraFields"
    ''' <summary>
    ''' Returns one row with the column type first and the field name second, matching the
    ''' "RemoteHost" value that Log2DB sends.
    ''' </summary>
    Public Function GetFieldsList() As String(,)
        Try
            Dim MyFieldList(0, 1) As String

            'XTRAFields CheckFTP Name
            MyFieldList(0, 0) = "String255"
            MyFieldList(0, 1) = "RemoteHost"

            GetFieldsList = MyFieldList
        Catch ex As Exception
            Log(ex.ToString)
        End Try
    End Function
#End Region

End Module
