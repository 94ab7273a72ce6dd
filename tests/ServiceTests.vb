''' <summary>
''' Runs the service's jobs through ES_Service itself. Each test logs to its own temp folder through
''' the Local SMS Path value and puts back the registry values it changed.
''' </summary>
<TestFixture>
Public Class ServiceTests
    ''' <summary>
    ''' Both keys live under HKLM, and the tests overwrite them, so running the tests needs
    ''' administrative rights.
    ''' </summary>
    Private Const SmsKey As String = "SOFTWARE\Microsoft\SMS\Client\Configuration\Client Properties"
    Private Const ServiceKey As String = "Software\Ralrato\Ralrato Service"
    ''' <summary>
    ''' Holds the values of each key before the test, keyed by path. Nothing means the key did not
    ''' exist.
    ''' </summary>
    Private ReadOnly mSaved As New Dictionary(Of String, Dictionary(Of String, Object))
    Private mFolder As String
    Private mLog As String
    Private mService As TestService

    ''' <summary>OnStart and OnStop are Protected, so the tests reach them through a subclass.</summary>
    Private Class TestService
        Inherits ES_Service.ES_Service

        Public Sub Start()
            OnStart(Nothing)
        End Sub

        Public Sub StopService()
            OnStop()
        End Sub
    End Class

    <SetUp>
    Public Sub SetUp()
        For Each vsKey In {SmsKey, ServiceKey}
            Dim vKey As RegistryKey = Registry.LocalMachine.OpenSubKey(vsKey)
            mSaved(vsKey) = If(vKey Is Nothing, Nothing, vKey.GetValueNames.ToDictionary(Function(n) n, Function(n) vKey.GetValue(n)))
        Next
        ' The trailing separator matters because mLog is built by plain concatenation onto this
        ' folder, which is stored as Local SMS Path.
        mFolder = Path.Combine(Path.GetTempPath, Path.GetRandomFileName) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(mFolder & "logs")
        Registry.LocalMachine.CreateSubKey(SmsKey).SetValue("Local SMS Path", mFolder)
        mLog = mFolder & "logs\ESService.log"
        mService = New TestService
    End Sub

    <TearDown>
    Public Sub TearDown()
        For Each vEntry In mSaved
            ' CreateSubKey opens the key writable, creating it if needed, so a key that a test
            ' deleted is restored too.
            Dim vKey As RegistryKey = Registry.LocalMachine.CreateSubKey(vEntry.Key)
            For Each vsName In vKey.GetValueNames
                ' Every current value is cleared first, so values added by a test do not survive
                ' the restore.
                vKey.DeleteValue(vsName)
            Next
            If vEntry.Value Is Nothing Then
                ' A key that was absent before the test is removed again. False suppresses the
                ' error if it is already gone.
                Registry.LocalMachine.DeleteSubKey(vEntry.Key, False)
            Else
                For Each vValue In vEntry.Value
                    vKey.SetValue(vValue.Key, vValue.Value)
                Next
            End If
        Next
        mService.Dispose()
        Directory.Delete(mFolder, True)
    End Sub

    Private Function ServiceValue(ByVal sName As String) As Object
        ' OpenSubKey returns Nothing when the key is absent, so this is only valid after Start has
        ' written the service key.
        Return Registry.LocalMachine.OpenSubKey(ServiceKey).GetValue(sName)
    End Function

    Private Sub AssertNextCheckADayAhead()
        ' A one-minute tolerance covers the time between writing NextCheck and this check.
        Assert.That(CDate(ServiceValue("NextCheck")), [Is].EqualTo(Now.AddHours(24)).Within(1).Minutes)
    End Sub

    ''' <summary>Invokes the timer's Elapsed handler and returns the log from its first line on.</summary>
    Private Function Tick() As String
        ' TimerCallback is non-public and takes no parameters, so it is invoked through reflection
        ' with Nothing.
        GetType(ES_Service.ES_Service).GetMethod("TimerCallback", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(mService, Nothing)
        Dim vsLog As String = File.ReadAllText(mLog)
        ' Only text from the last timer marker onward is kept, which leaves out lines written by
        ' Start. If the marker is missing, LastIndexOf gives -1 and Substring throws.
        Return vsLog.Substring(vsLog.LastIndexOf("[Timer expired]"))
    End Function

    <Test>
    Public Sub StartWritesHeaderAndRegistryValues()
        ' Removing RingCode lets the test see the value Start writes when none exists.
        Registry.LocalMachine.CreateSubKey(ServiceKey).DeleteValue("RingCode", False)
        Dim vsVersion As String = GetType(ES_Service.ES_Service).Assembly.GetName.Version.ToString

        mService.Start()

        Dim vsLog As String = File.ReadAllText(mLog)
        ' User and Date are matched by prefix only, because their values vary.
        For Each vsText In {"[Ralrato Service]", "[Version: " & vsVersion & "]", "[User: ", "[Date: ", "[ES Service has started]", "[Timer Set]"}
            StringAssert.Contains(vsText, vsLog)
        Next
        Assert.AreEqual(vsVersion, ServiceValue("Version"))
        Assert.AreEqual("Slow", ServiceValue("RingCode"))
        AssertNextCheckADayAhead()
    End Sub

    <Test>
    Public Sub StartKeepsExistingRingCode()
        Registry.LocalMachine.CreateSubKey(ServiceKey).SetValue("RingCode", "Fast")
        mService.Start()
        Assert.AreEqual("Fast", ServiceValue("RingCode"))
    End Sub

    <Test>
    Public Sub StopIsLogged()
        mService.Start()
        mService.StopService()
        StringAssert.Contains("[ES Service has been stopped]", File.ReadAllLines(mLog).Last)
    End Sub

    <Test>
    Public Sub TickBeforeNextCheckOnlyReschedules()
        mService.Start()
        Dim vsNextCheck As Object = ServiceValue("NextCheck")

        Dim vsLog As String = Tick()

        StringAssert.Contains("[Timer Set]", vsLog)
        ' Before NextCheck is due, a tick only re-arms the timer, leaving the utility unrun and
        ' NextCheck unchanged.
        StringAssert.DoesNotContain("[Running Utility]", vsLog)
        Assert.AreEqual(vsNextCheck, ServiceValue("NextCheck"))
    End Sub

    <Test>
    Public Sub TickWithUnreadableNextCheckStillReschedules()
        mService.Start()
        ' With a NextCheck that is not a date, the error is expected in the log, and the timer is
        ' still set.
        Registry.LocalMachine.OpenSubKey(ServiceKey, True).SetValue("NextCheck", "not a date")

        Dim vsLog As String = Tick()

        StringAssert.Contains("[Error in TimerCallback: ", vsLog)
        StringAssert.Contains("[Timer Set]", vsLog)
    End Sub

    <Test>
    Public Sub TickAfterNextCheckLaunchesUtilityAndReschedules()
        mService.Start()
        ' A time one hour in the past makes the check due.
        Registry.LocalMachine.OpenSubKey(ServiceKey, True).SetValue("NextCheck", Now.AddHours(-1))

        Dim vsLog As String = Tick()

        StringAssert.Contains("[Running Utility]", vsLog)
        StringAssert.Contains("[...msDIR: " & AppDomain.CurrentDomain.BaseDirectory & "ES_Utility.exe]", vsLog)
        ' The launch attempt is expected to log an error, yet NextCheck still moves a day ahead.
        StringAssert.Contains("[Error Integer LaunchPopUp: ", vsLog)
        StringAssert.Contains("[Timer Set]", vsLog)
        AssertNextCheckADayAhead()
    End Sub

    <Test>
    Public Sub LogFallsBackToTempFolderWithoutSmsPath()
        ' Without the SMS key, the log name must fall back to a path outside mFolder.
        Registry.LocalMachine.DeleteSubKey(SmsKey)
        mService.GetLogFilePath()
        ' msLogFileName is a private field, so it is read through reflection.
        Dim vsLogName As String = GetType(ES_Service.ES_Service).GetField("msLogFileName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(mService)
        Assert.That(vsLogName, Does.EndWith("\ESService.log").And.Not.Contain(mFolder))
    End Sub

    <Test>
    Public Sub LogLineHasTraceFormat()
        mService.GetLogFilePath()
        mService.AddLine("hello", 2)
        ' The pattern fixes the whole line: the message inside the LOG markers, a time with zero
        ' milliseconds, a month-day-year date without leading zeros, component ESService, the
        ' given type, thread 0, a non-empty file, and one final newline.
        Assert.That(File.ReadAllText(mLog), Does.Match("^<!\[LOG\[hello\]LOG\]!><time=""\d\d:\d\d:\d\d\.000\+240"" date=""" &
            Today.Month & "-" & Today.Day & "-" & Today.Year & """ component=""ESService"" context="""" type=""2"" thread=""0"" file="".+"">\r?\n$"))
    End Sub

    <Test>
    Public Sub LogPastLimitReplacesBackup()
        mService.GetLogFilePath()
        ' The backup name swaps the last character for an underscore, so ESService.log becomes
        ' ESService.lo_.
        Dim vsBackup As String = mLog.Remove(mLog.Length - 1) & "_"
        File.WriteAllText(vsBackup, "older backup")
        ' New Byte(1999999) holds 2,000,000 zero bytes, which is enough to push the next line past
        ' the size limit.
        File.WriteAllBytes(mLog, New Byte(1999999) {})

        mService.AddLine("over the limit", 1)

        ' The full log is expected to replace the older backup, with the new line ending up in the
        ' backup and no log file left behind.
        Assert.IsFalse(File.Exists(mLog))
        StringAssert.Contains("[over the limit]", File.ReadAllText(vsBackup))
    End Sub

    <Test>
    Public Sub EncryptThenDecryptGivesTextBack()
        Dim vsCipher As String = mService.EncryptString128Bit("proxy password", "a key")
        Assert.AreNotEqual("proxy password", vsCipher)
        Assert.AreEqual("proxy password", mService.Decrypt(vsCipher, "a key"))
    End Sub

    <Test>
    Public Sub KeysAreCutOrPaddedToThirtyTwoCharacters()
        Dim vsLongKey As New String("k"c, 32)
        ' Keys that differ only after 32 characters act alike, and "key" acts like "keyXX", while
        ' "kez" does not decrypt to the text.
        Assert.AreEqual("text", mService.Decrypt(mService.EncryptString128Bit("text", vsLongKey & "A"), vsLongKey & "B"))
        Assert.AreEqual("text", mService.Decrypt(mService.EncryptString128Bit("text", "key"), "keyXX"))
        Assert.AreNotEqual("text", mService.Decrypt(mService.EncryptString128Bit("text", "key"), "kez"))
    End Sub

    <Test>
    Public Sub StripNullCharactersRemovesEveryNull()
        ' Nulls at the start, in the middle, in a run and at the end must all be removed.
        Assert.AreEqual("abc", mService.StripNullCharacters(vbNullChar & "a" & vbNullChar & vbNullChar & "b" & vbNullChar & "c" & vbNullChar))
    End Sub
End Class
