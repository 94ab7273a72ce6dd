Imports System.ServiceProcess
Imports System.Threading
Imports System.Configuration
Imports System.Timers
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Runtime.InteropServices


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ES_Service
    Inherits System.ServiceProcess.ServiceBase

    '*******************COMPONENTS***********************
    'Internals
    Dim msProduct As String
    Dim msDir As String
    Dim msLogFileName As String
    Dim msVersion As String = My.Application.Info.Version.ToString

    'WSDL info
    Dim moESInfoService As New ES_Info.BasicHttpBinding_IESInfo
    'WMI info
    Dim msCurrentUser As String

    'Set a PopUpLaunched so that we will not send the pop up more than once
    Dim mbPopUpLaunched As Boolean = False

    'SMS info
    Dim msSiteCode As String
    Dim moWQLConnection As Object

    'Proxy Info
    Dim msProxyURL As String
    Dim msProxyUser As String
    Dim msProxyPW As String

    Public moConfig As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None)

    'Need a list to store the products that are returned.
    Private moProductList As New List(Of ES_Info.LicensingInfo)

    'Object used to populate the product list.
    Private moESCompanyInfo As New ES_Info.CompanyInput

    ''' <summary>
    ''' GetLogFilePath must run first, because AddLine writes to msLogFileName and every later step
    ''' logs. AddInfoToReg sets NextCheck 24 hours ahead, so the first real run comes a day after
    ''' the service starts.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        'Add code here to start your service. Your service will start working here.
        GetLogFilePath()
        AddIntroToLogFile()
        AddInfoToReg()

        AddLine("ES Service has started", 1)

        ScheduleService()
    End Sub

    Protected Overrides Sub OnStop()
        'Add code here to perform any tear-down necessary to stop your service. Your service will stop here.
        AddLine("ES Service has been stopped", 1)
    End Sub

    '*******************Log file stuff*************************
    Public Sub GetLogFilePath()
        'Explanation of locating the Local SMS Path
        'https://social.technet.microsoft.com/wiki/contents/articles/27786.configmgr-locating-the-local-sms-path.aspx
        Dim oSMSKey As RegistryKey 'This key contains the path to the local SMS folder
        ' The 32-bit view is tried first and the 64-bit view only when the key is missing there.
        ' Only the 64-bit branch checks write access.
        oSMSKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
        oSMSKey = oSMSKey.OpenSubKey("SOFTWARE\Microsoft\SMS\Client\Configuration\Client Properties")

        ' The registry value is joined without a separator, so it must end in a backslash for the
        ' log to land in its logs subfolder.
        If oSMSKey IsNot Nothing Then
            'All is good
            msLogFileName = oSMSKey.GetValue("Local SMS Path") & "logs\ESService.log"
        Else
            'Chances are we are on a 64 bit machine
            oSMSKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
            oSMSKey = oSMSKey.OpenSubKey("SOFTWARE\Microsoft\SMS\Client\Configuration\Client Properties")

            If oSMSKey IsNot Nothing Then
                'All is good
                msLogFileName = oSMSKey.GetValue("Local SMS Path", "") & "logs\ESService.log"
                CheckForDirectoryAccess()
                oSMSKey.Close()
            Else
                'Need to bail on the process, lets use temp
                FindTempDirectory()
            End If
        End If
    End Sub

    Public Sub AddIntroToLogFile()
        AddLine("::::::::::::::::::::::::::::::::::", 1)
        AddLine("Ralrato Service", 1)
        AddLine("Version: " & msVersion, 1)
        AddLine("Ralrato Inc.", 1)
        GetCurrentUser()
        AddLine("User: " & msCurrentUser, 1)
        AddLine(" ", 1)
        AddLine("Date: " & Now, 1)
        AddLine(" ", 1)
        AddLine("OS (Enviroment): " & Environment.Version.ToString, 1)
        AddLine("::::::::::::::::::::::::::::::::::", 1)
    End Sub

    Public Sub GetCurrentUser()
        Try
            'Get current User info
            msCurrentUser = New String(" ", 50)
            ' The buffer is 50 spaces and the name ends at the first null. If no null is found,
            ' IndexOf returns -1, Substring throws and msCurrentUser keeps the padded buffer.
            GetUserName(msCurrentUser, 50)
            'strip and return the substring of the user name
            msCurrentUser = msCurrentUser.Substring(0, msCurrentUser.IndexOf(Chr(0)))
        Catch ex As Exception
            AddLine("Error Handler Triggered in GetCurrentUser", 3)
        End Try
    End Sub

    Private Sub CheckForDirectoryAccess()
        'Check to make sure that we have access to write to the directory
        Try
            ' OpenOrCreate leaves an existing log untouched and creates an empty one otherwise.
            ' Only a failure to open switches logging to the temp folder.
            Dim oFS As New System.IO.FileStream(msLogFileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
            oFS.Close()
        Catch ex As Exception
            'No Access
            'Need to bail on the process, lets use temp
            FindTempDirectory()
            ' These lines go to the temp log, because FindTempDirectory has already changed
            ' msLogFileName.
            AddLine(" ", 1)
            AddLine("Current User does not have permissions to Local SMS Path.", 1)
        End Try
    End Sub

    Private Sub FindTempDirectory()
        'Couldn't find the in reg, going to use the Temp Path and beyone!
        Dim vsTempPath As String
        Dim vsTest As String = ""
        Dim vnStart As Integer
        Dim vnCount As Integer

        vsTempPath = My.Computer.FileSystem.GetTempFileName
        vnStart = vsTempPath.Length
        ' GetTempFileName creates an empty file and returns its full path. The loop walks back to
        ' the last backslash, and vnCount counts that backslash and the name after it, so Remove
        ' leaves only the folder, e.g. C:\Temp\tmp1A.tmp gives C:\Temp\ESService.log.
        Do Until vsTest = "\" Or vnStart = 1
            vnStart -= 1
            vsTest = vsTempPath.Substring(vnStart, 1)
            vnCount += 1
        Loop

        msLogFileName = vsTempPath.Remove(vnStart, vnCount) & "\ESService.log"
    End Sub

    ''' <summary>
    ''' The file is opened and closed on every call, and a line is appended by seeking to the end.
    ''' There is no Try here, so a write failure propagates to the caller.
    ''' </summary>
    Public Sub AddLine(ByVal Line As String, ByVal Type As Integer)
        'Adding a minimal version of Smarts logging so that we can redirect the output
        'Type 1 = Statis
        'Type 2 = Warning
        'Type 3 = Error

        Dim oFS As New System.IO.FileStream(msLogFileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        Dim oSW As New System.IO.StreamWriter(oFS)
        oSW.BaseStream.Seek(0, IO.SeekOrigin.End)

        'Set variables only here
        Dim vsCOMPONENT As String = My.Application.Info.AssemblyName
        Dim vsTHREAD As String = "0"
        Dim vsSOURCE As String = My.Application.Info.DirectoryPath
        Dim vnLOGSIZE As Integer = 2000000

        'Write the Line
        oSW.WriteLine("<![LOG[" & Line & "]LOG]!><time=" & Chr(34) & _
                Right("0" & Hour(Now), 2) & ":" & _
                                Right("0" & Minute(Now), 2) & ":" & _
                                Right("0" & Second(Now), 2) & _
                            ".000+240" & Chr(34) & " date=" & Chr(34) & LogDate(Today) & Chr(34) & " component=" & _
                            Chr(34) & vsCOMPONENT & Chr(34) & " context=" & Chr(34) & Chr(34) & " type=" & Chr(34) & _
                            Type & Chr(34) & " thread=" & Chr(34) & vsTHREAD & Chr(34) & " file=" & Chr(34) & vsSOURCE & Chr(34) & ">")
        oSW.Close()
        'Check the log file for size
        CheckLogfile(vnLOGSIZE)
    End Sub

    ''' <summary>
    ''' The limit is 2,000,000 bytes and is checked after each write, so the file can exceed it by
    ''' one line. The backup name replaces the last character with an underscore, e.g. ESService.log
    ''' becomes ESService.lo_. An earlier backup is deleted first because MoveTo fails when the
    ''' target exists, and FileInfo.Delete does not throw when the file is absent.
    ''' </summary>
    Private Sub CheckLogfile(ByVal logsize As Long)
        'checks to see if the log file hass reached it's capasity, then back it up if true
        Dim sFileName As String = msLogFileName
        Dim file_length As Long = New IO.FileInfo(msLogFileName).Length
        If file_length > logsize Then ' 2 MB
            sFileName = sFileName.Remove(sFileName.Length - 1) & "_"
            Dim objFSO_ToDelete As New IO.FileInfo(sFileName)
            objFSO_ToDelete.Delete()
            Dim objFSO_ToBackup As New IO.FileInfo(msLogFileName)
            objFSO_ToBackup.MoveTo(sFileName)
        End If
    End Sub

    ''' <summary>
    ''' Gives month-day-year without leading zeros, e.g. day 7 of month 3 becomes 3-7-YYYY.
    ''' </summary>
    Private Function LogDate(ByVal sDate As String) As String
        Dim vsDay, vsMonth, vsYear As String
        vsDay = Day(CDate(sDate))
        vsMonth = Month(CDate(sDate))
        vsYear = Year(CDate(sDate))

        Return vsMonth & "-" & vsDay & "-" & vsYear
    End Function

    '******************SERVICE STUFF**************************************
    Public Sub ScheduleService()
        Try
            'Schedule our next pull from Ralrato
            'Set a timer as the interval checker

            Dim vTimer As New System.Timers.Timer(TimeSpan.FromMinutes(5).TotalMilliseconds)
            AddHandler vTimer.Elapsed, AddressOf TimerCallback
            AddLine("Timer Set", 1)
            vTimer.AutoReset = False
            vTimer.Enabled = True
        Catch ex As System.Exception
            AddLine("Error in ScheduleService: " & ex.Message, 3)
        End Try
    End Sub

    Private Sub TimerCallback()
        Dim vsNextCheck As String = ""

        AddLine(":::::::::::::::::::::::::::::", 1)
        AddLine("Timer expired", 1)

        Try
            'If the time is greater than the next check then check, else schedule again
            vsNextCheck = Registry.LocalMachine.OpenSubKey("Software\Ralrato\Ralrato Service", True).GetValue("NextCheck")

            ' NextCheck was written by SetValue from a Date, which stores its string form in the
            ' current culture. CDate parses it back under the current culture, so writing and
            ' reading must run with the same regional settings.
            If (Now > CDate(vsNextCheck)) Then
                RunUtility()
            Else
                ScheduleService()
            End If
        Catch ex As System.Exception
            AddLine("Error in TimerCallback: " & ex.Message, 3)
            ScheduleService()
        End Try
    End Sub

    Private Sub AddInfoToReg()
        ' Get the existing ringcode from the registry
        ' So that we do not lose info on service updates
        Dim vsRingCode As String = ""
        ' RingCode is read before the key is rewritten, so a reinstall or update keeps it. A
        ' missing key or value falls back to Slow.
        Try
            Try
                Dim vRegKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Ralrato\Ralrato Service", True)
                vsRingCode = vRegKey.GetValue("RingCode")
                vRegKey.Close()
            Catch ex As System.Exception
                'Soemthing went wrong, probably the first install of reporting
                AddLine("First Install of Service", 1)
            End Try
            AddLine("RingCode: " & vsRingCode, 1)
            'Default back to Slow if there is no value
            If vsRingCode = "" Then
                vsRingCode = "Slow"
            End If
        Catch ex As System.Exception
            vsRingCode = "Slow"
        End Try

        Try

            'Add the folder and write the entries to reg
            AddLine("AddInfoToRegKey", 1)
            Dim regKEY As Microsoft.Win32.RegistryKey

            regKEY = Registry.LocalMachine.OpenSubKey("Software", True)
            ' CreateSubKey opens the key when it already exists, so this does not fail on later
            ' starts.
            regKEY.CreateSubKey("Ralrato\Ralrato Service")
            regKEY.Close()

            ' Version is overwritten with this assembly's version, and NextCheck moves 24 hours
            ' ahead on every start.
            regKEY = Registry.LocalMachine.OpenSubKey("Software\Ralrato\Ralrato Service", True)
            regKEY.SetValue("Version", msVersion)
            'Get value from existing key
            regKEY.SetValue("RingCode", vsRingCode)
            regKEY.SetValue("NextCheck", Now.AddHours(24))
        Catch ex As System.Exception
            AddLine("Error in AddInfoToReg: " & ex.Message, 3)
        End Try
    End Sub

    Private Sub RunChecks()
        ' SecurityProtocol is process-wide and is set before the first web service call of the
        ' run.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        ' Cleared at the start of each run, so at most one popup is launched per run however many
        ' products ask for it.
        mbPopUpLaunched = False

        AddLine("Running Checks", 1)

        Try
            'Get Ralrato Reporting LK info
            Dim vRegKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Ralrato\Ralrato Service", False)
            Dim vsCompanyName As String = vRegKey.GetValue("CompanyName")
            moESCompanyInfo.CompanyName = vsCompanyName
            moESCompanyInfo.LK = vRegKey.GetValue("LicenseKey")

            vRegKey.Close()

            Try
                moProductList.AddRange(moESInfoService.GetLicensingInfo(moESCompanyInfo))
                AddLine("Num items returned: " & moProductList.Count.ToString, 1)
            Catch ex As System.Exception
                AddLine("Error in Getting Licensing Info: " & ex.Message, 3)
            End Try

            AddLine("Products returned for ES Service LK: ", 1)
            For Each LicensingInfo In moProductList
                AddLine("..." & LicensingInfo.ProductName, 1)
            Next

            'Loop through each listing for the LK
            For Each LicensingInfo In moProductList
                Try

                    'Test for the different products names
                    'If we get one and only one then process it
                    'EAM and SAAS will return multiple
                    Select Case LicensingInfo.ProductName
                        Case "EAM"
                            ' FullNames is split on commas without trimming. "A,B" processes A and
                            ' B, while "A, B" processes "A" and " B", and the space becomes part
                            ' of the registry key name.
                            Dim sProducts() As String = LicensingInfo.FullNames.Split(",")
                            Dim nNumProducts As Integer = sProducts.Count - 1

                            For i As Integer = 0 To nNumProducts
                                'Lets make this goofy string "magically appear" so that we can process each product
                                ProcessProduct(sProducts(i), LicensingInfo.LK, vsCompanyName)
                            Next


                        ' These status strings come back in place of a product name. They are only
                        ' logged as warnings and nothing is processed.
                        Case "Renewal Date has passed", "Demo key has expired", "SAAS licensing has expired", "License Key is inactive"
                            AddLine(LicensingInfo.ProductName, 2)

                        Case Else
                            ProcessProduct(LicensingInfo.FullNames, LicensingInfo.LK, vsCompanyName)

                    End Select

                Catch ex As System.Exception
                    AddLine("Error in CheckNow: " & ex.Message, 3)
                End Try
            Next

            'Need to run something for the Service too

            msProduct = "Ralrato Service"
            SendInformation()

        Catch ex As System.Exception
            AddLine("Unable to find the Ralrato Service LK.", 3)
        End Try

        ' NextCheck moves on even when the licence lookup failed, so a failed run is not retried
        ' for another 24 hours.
        ResetNextCheck()
        ScheduleService()
    End Sub

    Private Sub ProcessProduct(ByVal sProduct As String, ByVal sLK As String, ByVal sCompany As String)
        'Write the key to the registry is it doesn't exist for the product
        AddLine("Processing: " & sProduct, 1)
        Try
            'Need to find out if the product exists int he registry
            Dim sKeyExists As String
            ' OpenSubKey returns Nothing for a missing key, so GetValue throws and the catch
            ' writes the default entries. An existing key is left as it is, so a licence key
            ' already stored is never replaced here.
            sKeyExists = Registry.LocalMachine.OpenSubKey("Software\Ralrato\" & sProduct, False).GetValue("LicenseKey")
            AddLine("...." & sProduct & " exists in registry", 1)
        Catch ex As System.Exception
            WriteLKInfoToReg(sProduct, sLK, sCompany)
        End Try

        ' msProduct must be set before SendInformation, which builds its registry path from it.
        ' SendInformation must run before LKExpired, because it writes the LKType and LKExpiry
        ' values that LKExpired reads.
        msProduct = sProduct
        SendInformation()

        If LKExpired() Then
            AddLine("LK Expired", 1)
            RunUninstall()
        Else
            AddLine("LK has Not expired", 1)
        End If
    End Sub

    Private Sub SendInformation()
        'Set WSDL information
        Dim oESInput As New ES_Info.ESInput
        Dim oESOutput As New ES_Info.ESOutput

        'Send the info
        AddLine("Product: " & msProduct, 1)
        ' Values missing from the product key are sent as Nothing. Only a missing product key
        ' aborts the send.
        Try
            Dim vRegKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Ralrato\" & msProduct, True)
            Dim vsTemstring As String

            'Do not do the LastRun and CheckInDate because we are running the tests that often
            vsTemstring = vRegKey.GetValue("Version")
            AddLine("...Current installed Version: " & vsTemstring, 1)
            oESInput.Version = vsTemstring
            oESInput.Product = msProduct
            vsTemstring = vRegKey.GetValue("RingCode")
            AddLine("...Current Ring Code: " & vsTemstring, 1)
            oESInput.RingCode = vsTemstring
            vsTemstring = vRegKey.GetValue("CompanyName")
            AddLine("...CompanyName: " & vsTemstring, 1)
            oESInput.CompanyName = vsTemstring
            vsTemstring = vRegKey.GetValue("LicenseKey")
            AddLine("...LicenseKey: " & If(vsTemstring = "", "(none)", "(set)"), 1)
            oESInput.LK = vsTemstring

            oESInput.CMConsoleID = GetConsoleID()
            AddLine("...ConsoleID: " & oESInput.CMConsoleID, 1)

            'Now send all of the information
            AddLine("Sending Information", 1)
            'Using new input web service
            oESOutput = moESInfoService.CheckInformation(oESInput)

            'Check to see if a PopUp is required
            'Only send the pop up once a check.
            If oESOutput.PopUpRequired And mbPopUpLaunched = False Then
                ' msDir must point at the utility before LaunchPopup, which starts whatever msDir
                ' holds. RunUninstall overwrites the same field.
                AddLine("Popup required.", 1)
                'Need to get the application directory, leveraging the dir for the utility.
                msDir = System.AppDomain.CurrentDomain.BaseDirectory & "ES_Utility.exe"
                AddLine("...msDIR: " & msDir, 1)
                mbPopUpLaunched = True
                LaunchPopup()
            End If

            ' LKType and LKExpiry are written only after a reply. If the call throws, the values
            ' from the last successful reply stay.
            vRegKey = Registry.LocalMachine.OpenSubKey("Software\Ralrato\" & msProduct, True)
            vRegKey.SetValue("LKType", oESOutput.LKType)
            vRegKey.SetValue("LKExpiry", oESOutput.LKExpiry)
        Catch ex As System.Exception
            AddLine("Error in SendInformation: " & ex.Message, 3)
        End Try
    End Sub

    Private Function GetConsoleID() As String
        'Gets the Site Code for the console beig run by this machine.
        Dim vsSiteCode As String = ""
        Dim vsSQL As Object
        Dim voSupportID As Object
        Dim vo As Object

        Try
            moWQLConnection = ConnectToWMI("", "", "")

            ' msSiteCode is set inside ConnectToWMI, so the query must be built after the connect
            ' call. If ConnectToWMI returned an empty string, ExecQuery throws and the result is
            ' "0".
            vsSQL = "SELECT * FROM SMS_Identification WHERE ThisSiteCode= '" & msSiteCode & "'"

            voSupportID = moWQLConnection.ExecQuery(vsSQL, , 16)

            ' With several matching rows the last SupportID wins.
            For Each vo In voSupportID
                vsSiteCode = vo.SupportID
            Next

            If vsSiteCode <> "" Then
                Return vsSiteCode
            Else
                Return "0"
            End If

        Catch ex As System.Exception
            AddLine("Error in GetConsoleID: " & ex.Message, 3)
            'blank the code because something failed.
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Under On Error Resume Next, errors are only seen through Err.Number at the two checks below.
    ''' Returns the site namespace connection on success and an empty string otherwise. It also sets
    ''' msSiteCode as a side effect, which GetConsoleID relies on.
    ''' </summary>
    Function ConnectToWMI(ByVal server, ByVal userName, ByVal userPassword)
        On Error Resume Next

        Dim locator
        Dim cimv2

        Dim bDifferentIdentity

        Dim prov
        Dim sms

        locator = CreateObject("WbemScripting.SWbemLocator")
        locator.Security_.AuthenticationLevel = 6

        'Do something called "smart credential usage"
        'this necessitates calling the namespace for
        'SMS site, and only altering the credential
        'if we are failing because of a permissions
        'problem, rather than a target/connection
        'problem

        sms = CreateObject("WScript.NetWork")
        bDifferentIdentity = (UCase(sms.ComputerName) = UCase(server))

        If (bDifferentIdentity = True) Then
            bDifferentIdentity = True
            userName = "smsdomain\administrator"
            userPassword = "password"
            server = "\\smsserver"
        End If

        cimv2 = locator.ConnectServer(server, "root\sms", userName, userPassword)

        If Err.Number <> 0 Then
            'Couldn't connect
            AddLine("Couldn't connect: " & Err.Description, 1)
            Return ""
        End If

        ' Find the site code.
        prov = cimv2.InstancesOf("SMS_ProviderLocation")
        For Each sms In prov
            If sms.ProviderForLocalSite = True Then
                ' Only the provider for the local site is used, and the first one found ends the
                ' loop.
                cimv2 = locator.ConnectServer(sms.Machine, "root\sms" & "\site_" & sms.SiteCode, userName, userPassword)
                msSiteCode = sms.sitecode
                AddLine("Site Code: " & msSiteCode, 1)
                If Err.Number <> 0 Then
                    'Couldn't connect
                    AddLine("Couldn't connect:" & Err.Description, 1)
                    Return ""
                End If
                Return cimv2
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' GetValue returns Nothing for a missing value without throwing. This is therefore True
    ''' whenever the product key opens, even without CompanyName.
    ''' </summary>
    Private Function RegKeyExists() As Boolean
        Try
            Dim sKeyExists As String
            sKeyExists = Registry.LocalMachine.OpenSubKey("Software\Ralrato\" & msProduct, True).GetValue("CompanyName")
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the next check 24 hours from now. Timer ticks before then only reschedule.
    ''' </summary>
    Private Sub ResetNextCheck()
        'Reset the next date for a check
        Dim vRegKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Ralrato\Ralrato Service", True)
        vRegKey.SetValue("NextCheck", Now.AddHours(24))
    End Sub

    Public Sub WriteLKInfoToReg(ByVal sProduct As String, ByVal sLK As String, ByVal sCompany As String)
        'Writing product info to registry
        AddLine("Writing LK to the registry for: " & sProduct, 1)
        Try
            'Add the folder and write the entries to reg
            Dim RegKEY As RegistryKey

            RegKEY = Registry.LocalMachine.OpenSubKey("Software", True)
            RegKEY.CreateSubKey("Ralrato\" & sProduct)
            RegKEY.Close()

            RegKEY = Registry.LocalMachine.OpenSubKey("Software\Ralrato\" & sProduct, True)
            RegKEY.SetValue("LicenseKey", sLK)
            RegKEY.SetValue("CompanyName", sCompany)
            RegKEY.SetValue("Version", "0.0.0.0")
            'Setting as "Slow" as a default just in case stuff gets out of whack
            RegKEY.SetValue("RingCode", "Slow")
            RegKEY.Close()
        Catch ex As System.Exception
            AddLine("Error in Write LK to the Registry: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' The temp file holds four lines in order: product, LK type, expiry, licence key. The product
    ''' key must already exist, or SetValue throws. Any failure inside ends in the same "File does
    ''' not exist" line. The file is deleted only after all three values are written, so a failed
    ''' write leaves it for the next read.
    ''' </summary>
    Private Sub CheckForTempFile()
        'Reads from a temp file if it exists
        'Temp file is created in %temp% by ES_Utility.
        'This is because the service runs as loacl system and does not have 
        'access to write to other areas.

        Try

            Dim vsTempPath As String
            Dim vsTest As String = ""
            Dim vnStart As Integer
            Dim vnCount As Integer
            Dim vsFileName As String
            Dim oStream As IO.StreamReader

            Dim vsProduct As String
            Dim vsType As String
            Dim vsExpiry As String
            Dim vsLK As String

            AddLine("Check for Temp file with LK expiry info", 1)

            vsTest = ""

            vsTempPath = My.Computer.FileSystem.GetTempFileName
            vnStart = vsTempPath.Length
            Do Until vsTest = "\" Or vnStart = 1
                vnStart -= 1
                vsTest = vsTempPath.Substring(vnStart, 1)
                vnCount += 1
            Loop

            ' Same folder derivation as FindTempDirectory, giving the temp folder of the account
            ' running this code.
            vsFileName = vsTempPath.Remove(vnStart, vnCount) & "\ESTemp.txt"

            Try
                oStream = My.Computer.FileSystem.OpenTextFileReader(vsFileName)
                AddLine("...Path: " & vsFileName, 1)
                vsProduct = oStream.ReadLine
                vsType = oStream.ReadLine
                vsExpiry = oStream.ReadLine
                vsLK = oStream.ReadLine

                AddLine("...Product: " & vsProduct, 1)
                AddLine("...Type: " & vsType, 1)
                AddLine("...Expiry: " & vsExpiry, 1)
                AddLine("...LK: " & If(vsLK = "", "(none)", "(set)"), 1)

                oStream.Close()

                'Now write back to the registry and delete the file.
                Dim vKey As RegistryKey

                vKey = Registry.LocalMachine.OpenSubKey("Software\Ralrato\" & vsProduct, True)
                vKey.SetValue("LKType", vsType)
                vKey.SetValue("LKExpiry", vsExpiry)
                vKey.SetValue("LicenseKey", vsLK)

                My.Computer.FileSystem.DeleteFile(vsFileName)
            Catch ex As System.Exception
                AddLine("...File does not exist", 1)
            End Try
        Catch ex As System.Exception
            AddLine("Error in CreateLKFile: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Type "2" expires at LKExpiry itself. Type 3 gets 7 more days, so an expiry on day D counts
    ''' as expired only after D plus 7. An unparsable date, any other type or any error counts as
    ''' not expired.
    ''' </summary>
    Private Function LKExpired() As Boolean
        Dim vsExpiryDate As String = ""
        Dim vsType As String
        AddLine("Checking for LK Expiry", 1)

        Try

            Dim vRegKey As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Ralrato\" & msProduct, True)

            vsExpiryDate = vRegKey.GetValue("LKExpiry")
            AddLine("LK Expiry: " & vsExpiryDate, 1)

            vsType = vRegKey.GetValue("LKType")
            AddLine("LK Type: " & vsType, 1)

            Dim vdLKExpiry As Date

            If vsType = "2" Then
                'This means that it is a demo LK
                If IsDate(vsExpiryDate) Then
                    vdLKExpiry = vsExpiryDate
                    If Now > vdLKExpiry Then
                        'Expired
                        Return True
                    Else
                        'Not Expired
                        Return False
                    End If
                Else
                    'Not a valid date
                    Return False
                End If
            ElseIf vsType = 3 Then
                'This means LK was newly added and we are giving them 7 days to use the product
                If IsDate(vsExpiryDate) Then
                    vdLKExpiry = vsExpiryDate
                    vdLKExpiry = vdLKExpiry.AddDays(7)
                    If Now > vdLKExpiry Then
                        'Expired
                        Return True
                    Else
                        'Not Expired
                        Return False
                    End If
                Else
                    'Not a valid date
                    Return False
                End If
            Else
                'Not expired
                Return False
            End If
        Catch ex As System.Exception
            AddLine("Error in LKExpired: " & ex.Message, 3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing runs when GetDirectoryPath leaves msDir empty. Verb runas is honoured only with
    ''' UseShellExecute set to True.
    ''' </summary>
    Private Sub RunUninstall()
        Dim Process As New Process
        Dim startInfo As New ProcessStartInfo

        GetDirectoryPath()
        Try
            If msDir <> "" Then
                AddLine("Running Uninstall", 1)
                'Need the name of the exe
                If msProduct.Contains("Ralrato Reporting") Then
                    msDir = msDir & "\bin\Setup\Ralrato Reporting Uninstall"
                Else
                    msDir = msDir & "\Setup\WIR_Uninstall"
                End If

                AddLine(msDir, 1)
                startInfo.FileName = msDir
                startInfo.UseShellExecute = True
                startInfo.Arguments = "/Silent"
                startInfo.Verb = "runas"
                Process.Start(startInfo)
            End If
        Catch ex As System.Exception
            AddLine("Error in RunUninstall: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Reads Path from the product key, trying the 32-bit view first and the 64-bit view only when
    ''' the key is missing there.
    ''' </summary>
    Private Sub GetDirectoryPath()
        Try
            'Find the directory of the install
            'Leveraging the path that is in the registry
            Dim oRegKey As RegistryKey

            'Checking for 32 bit with:  RegistryView.Registry32
            oRegKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
            oRegKey = oRegKey.OpenSubKey("SOFTWARE\Ralrato\" & msProduct)

            If oRegKey Is Nothing Then
                'Chcking for 64 bit with:  RegistryView.Registry64
                oRegKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                oRegKey = oRegKey.OpenSubKey("SOFTWARE\Ralrato\" & msProduct)
            End If

            msDir = oRegKey.GetValue("Path")
            AddLine("Directory: " & msDir, 1)
        Catch ex As System.Exception
            AddLine("Error in GetDirectoryPath: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Starts msDir as the user of the last active session other than 0, which is the services
    ''' session. When there is no such session nothing starts and vnSession is logged as 0.
    ''' </summary>
    Private Sub LaunchPopup()
        Dim vWTS As New ManagedWTSAPI
        Dim vnSession, vnError As Integer
        Dim vsServer As String = My.Computer.Name
        Dim token As IntPtr = IntPtr.Zero
        Dim bLaunchPopUp As Boolean = False
        'Use the CreateProcessAsUser method to create the process in the user's session

        Try
            'Changed to a recognized structure
            Dim vvInfo() As ManagedWTSAPI.strSessionsInfo = vWTS.GetSessions(vsServer)

            For Each vSession In vvInfo
                If vSession.ConnectionState = "Active" And vSession.SessionID <> 0 Then
                    vnSession = vSession.SessionID
                    'Just trying to make sure that the system is not logged out
                    bLaunchPopUp = True
                End If
            Next

            AddLine("SessionID: " & vnSession.ToString, 1)

            If bLaunchPopUp = True Then

                ' Obtain the process token.
                WindowsAPI.WTSQueryUserToken(vnSession, token)
                vnError = Runtime.InteropServices.Marshal.GetLastWin32Error

                'Create first structure
                Dim pi As New WindowsAPI.PROCESS_INFORMATION
                Dim si As New WindowsAPI.STARTUPINFOW

                'Initialize it
                si.cb = CUInt(Runtime.InteropServices.Marshal.SizeOf(si))

                ' Call CreateProcessAsUser
                WindowsAPI.CreateProcessAsUser(token, msDir, IntPtr.Zero, _
                          IntPtr.Zero, IntPtr.Zero, False, 0, _
                          IntPtr.Zero, Nothing, si, pi)

                vnError = Runtime.InteropServices.Marshal.GetLastWin32Error
                AddLine("Error: " & vnError.ToString, 1)
                vnError = Runtime.InteropServices.Marshal.GetLastWin32Error

                ' Close handle of the process token.
                'Only close the handle if it wasn't null because we will be checking for: NULL in the structure.
                If token <> IntPtr.Zero Then WindowsAPI.CloseHandle(token)
                ' Close the process and thread handles that CreateProcessAsUser returned.
                If pi.hProcess <> IntPtr.Zero Then WindowsAPI.CloseHandle(pi.hProcess)
                If pi.hThread <> IntPtr.Zero Then WindowsAPI.CloseHandle(pi.hThread)

            Else
                AddLine("User Token not found", 2)
            End If
        Catch ex As System.Exception
            AddLine("Error Integer LaunchPopUp: " & ex.Message, 3)
        End Try
    End Sub

    Private Sub SetProxy()
        Try
            ReadFromConfig("ProxyURL", msProxyURL)
            ReadFromConfig("ProxyUser", msProxyUser)
            ReadFromConfig("ProxyPassword", msProxyPW)

            'Decrypt the Password
            msProxyPW = Decrypt(msProxyPW, "<PROXY_PASSWORD_KEY>")
            If msProxyURL <> "" Then
                AddLine("Proxy information detected.", 1)
                AddLine("ProxyUser: " & msProxyUser, 1)
                AddLine("ProxyURL: " & msProxyURL, 1)
                If msProxyPW <> "" Then
                    AddLine("Proxy Password detected.", 1)
                Else
                    AddLine("Proxy Password NOT detected", 1)
                End If
            Else
                AddLine("Proxy information was not detected.", 1)
            End If
        Catch ex As System.Exception
            AddLine("Error in SetProxy: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' A missing setting makes Settings(sName) return Nothing, so .Value throws. sValue is then
    ''' left as it was and the error is logged.
    ''' </summary>
    Public Sub ReadFromConfig(ByVal sName As Object, ByRef sValue As Object)
        Try
            sValue = moConfig.AppSettings.Settings(sName).Value
        Catch ex As System.Exception
            AddLine("Error Handler Triggered in ReadFromConfig: " & ex.Message, 3)
        End Try
    End Sub

    Public Function Decrypt(ByVal vstrStringToBeDecrypted As String, _
        ByVal vstrDecryptionKey As String) As String
        'This was written to handle pw decryption
        'Code was adapted from the MSDN documentation - https://msdn.microsoft.com/en-us/library/system.security.cryptography.rijndael(v=vs.110).aspx

        Dim vbytDecryptionKey() As Byte
        Dim vbytIV() As Byte = New Byte() _
         {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, _
         78, 14, 211, 22, 62}

        Dim vbytDataToBeDecrypted() As Byte

        Dim ms As System.IO.MemoryStream
        Dim loAlg As New System.Security.Cryptography.RijndaelManaged


        Dim vbytDecryptedData() As Byte
        Dim vnLen As Integer

        Dim vstrReturnValue As String = String.Empty

        'Assumes vstrStringToBeDecrypted is base64 encoded

        vbytDataToBeDecrypted = Convert.FromBase64String(vstrStringToBeDecrypted)

        vnLen = Len(vstrDecryptionKey)

        ' The key is cut or padded with X to exactly 32 characters, giving 32 ASCII bytes for a
        ' 256-bit key. A 20 character key gets 12 X's.
        If vnLen >= 32 Then
            vstrDecryptionKey = Left(vstrDecryptionKey, 32)
        Else
            vnLen = Len(vstrDecryptionKey)
            Dim vnRandLen As Integer = 32 - vnLen
            vstrDecryptionKey = vstrDecryptionKey _
             & StrDup(vnRandLen, "X")
        End If
        '    
        vbytDecryptionKey = System.Text.Encoding.ASCII.GetBytes _
          (vstrDecryptionKey.ToCharArray)


        ' The buffer is one byte longer than the ciphertext. Bytes the read does not fill stay
        ' zero and are removed by StripNullCharacters.
        ReDim vbytDecryptedData(vbytDataToBeDecrypted.Length)

        ms = New System.IO.MemoryStream(vbytDataToBeDecrypted)

        Try
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, _
              loAlg.CreateDecryptor(vbytDecryptionKey, vbytIV), _
                System.Security.Cryptography.CryptoStreamMode.Read)

            ' cs.Read decrypts the stream into vbytDecryptedData:

            cs.Read(vbytDecryptedData, 0, vbytDecryptedData.Length)
            cs.FlushFinalBlock()

            ms.Close()
            cs.Close()

        Catch Exc As Exception

        End Try

        vstrReturnValue = System.Text.Encoding.ASCII.GetString(vbytDecryptedData)
        Return StripNullCharacters(vstrReturnValue)

    End Function

    Public Function EncryptString128Bit(ByVal vstrTextToBeEncrypted As String, _
            ByVal vstrEncryptionKey As String) As String
        ' Encrypt a string using Rijndael encryption with a 128-bit block
        ' size and a 256-bit key.  Returns the result as a Base-64 encoded
        ' string.

        ' Note: the above code adapted from MSDN:
        ' http://msdn.microsoft.com/library/default.asp?url
        ' =/library/en-us/cpref/html/frlrfSystemSecurityCryptographyRijndaelManagedClass.asp

        Dim vbytEncryptionKey() As Byte

        Dim vbytIV() As Byte = New Byte() _
         {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, _
         78, 14, 211, 22, 62}
        Dim vbytTextToBeEncrypted() As Byte
        Dim vnLen As Integer
        Dim vnRandLen As Integer
        Dim loMemoryStream As New System.IO.MemoryStream
        Dim loCryptoStream As System.Security.Cryptography.CryptoStream
        Dim loAlg As System.Security.Cryptography.RijndaelManaged
        Dim vbytEncryptedTextBytes() As Byte
        'Modified to Using a memory stream instead

        'Update - Stripping out any null characters before we perform the encryption
        vstrTextToBeEncrypted = StripNullCharacters(vstrTextToBeEncrypted)

        vbytTextToBeEncrypted = _
          System.Text.Encoding.ASCII.GetBytes(vstrTextToBeEncrypted.ToCharArray)


        vnLen = Len(vstrEncryptionKey)

        ' Key and IV must be derived exactly as in Decrypt, or the result cannot be decrypted.
        If vnLen >= 32 Then
            vstrEncryptionKey = Left(vstrEncryptionKey, 32)
        Else
            vnLen = Len(vstrEncryptionKey)
            vnRandLen = 32 - vnLen
            vstrEncryptionKey = vstrEncryptionKey & StrDup(vnRandLen, "X")
        End If

        vbytEncryptionKey = _
                System.Text.Encoding.ASCII.GetBytes(vstrEncryptionKey.ToCharArray)

        ' Create a Rijndael Crypto object:

        loAlg = New System.Security.Cryptography.RijndaelManaged

        Try

            ' Create a Crypto stream using the MemoryStream object, the
            ' Rijndael Encryptor object, and the CryptoStreamMode.Write
            ' flag, indicating that we're writing to the stream:

            loCryptoStream = _
               New System.Security.Cryptography.CryptoStream _
                 (loMemoryStream, loAlg.CreateEncryptor _
                 (vbytEncryptionKey, vbytIV), _
                 System.Security.Cryptography.CryptoStreamMode.Write)

            ' Start the actual encryption:

            loCryptoStream.Write(vbytTextToBeEncrypted, _
             0, vbytTextToBeEncrypted.Length)

            ' Indicate end-of-stream:

            loCryptoStream.FlushFinalBlock()

            ' Return the encrypted value in Base-64 format:

            vbytEncryptedTextBytes = loMemoryStream.ToArray
            loMemoryStream.Close()
            loCryptoStream.Close()

        Catch Exc As Exception
            Throw
        End Try
        Return Convert.ToBase64String(vbytEncryptedTextBytes)

    End Function

    Public Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String
        ' This function strips all null characters from a string, which
        ' is required for encrypting strings under VB .NET.

        Dim vnCharacterPosition As Integer
        Dim vstrModifiedString As String

        vnCharacterPosition = 1
        vstrModifiedString = vstrStringWithNulls

        Do Until vnCharacterPosition = 0

            vnCharacterPosition = InStr(vnCharacterPosition, _
                vstrModifiedString, vbNullChar)

            If vnCharacterPosition > 0 Then
                vstrModifiedString = Left$(vstrModifiedString, _
                 vnCharacterPosition - 1) _
                 & Right$(vstrModifiedString, _
                        Len(vstrModifiedString) _
                        - vnCharacterPosition)
            End If

            If vnCharacterPosition > _
                Len(vstrModifiedString) Then Exit Do

        Loop

        Return vstrModifiedString

    End Function

    ''' <summary>
    ''' The timer takes this path once NextCheck has passed. It launches the utility in the user's
    ''' session, then moves NextCheck and rearms the timer.
    ''' </summary>
    Private Sub RunUtility()
        AddLine("Running Utility", 1)
        'Need to get the application directory, leveraging the dir for the utility.
        msDir = System.AppDomain.CurrentDomain.BaseDirectory & "ES_Utility.exe"
        AddLine("...msDIR: " & msDir, 1)

        'Launch the Utility into the system
        LaunchPopup()
        ResetNextCheck()
        ScheduleService()
    End Sub

    ''' <summary>
    ''' Members count up from TokenUser = 1, so inserting or reordering a member changes every later
    ''' value.
    ''' </summary>
    Public Enum TOKEN_INFORMATION_CLASS
        TokenUser = 1
        TokenGroups
        TokenPrivileges
        TokenOwner
        TokenPrimaryGroup
        TokenDefaultDacl
        TokenSource
        TokenType
        TokenImpersonationLevel
        TokenStatistics
        TokenRestrictedSids
        TokenSessionId
        TokenGroupsAndPrivileges
        TokenSessionReference
        TokenSandBoxInert
        TokenAuditPolicy
        TokenOrigin
        TokenElevationType
        TokenLinkedToken
        TokenElevation
        TokenHasRestrictions
        TokenAccessInformation
        TokenVirtualizationAllowed
        TokenVirtualizationEnabled
        TokenIntegrityLevel
        TokenUIAccess
        TokenMandatoryPolicy
        TokenLogonSid
        MaxTokenInfoClass
    End Enum

    '*******************COMPONENTS***********************
    'No eqivalent in .NET therefore need to use API
    Public Declare Ansi Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByRef lpBuffer As String, ByRef nSize As Integer) As Integer


    '*******************COMPONENTS***********************
    Private components As IContainer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ES_Service()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'ES_Service
        '
        Me.ServiceName = "ES_Service"

    End Sub

End Class
