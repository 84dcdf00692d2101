' Tracks when the application first ran and detects clock changes made to stretch a trial period.
' CheckTimeTamper first compares the local clock with network time and may reset it. It then reads
' a DPAPI-protected hidden file under AppData and a registry value under HKLM SOFTWARE\Classes,
' throwing SecurityException with an ER-T code when their timestamps disagree. Each run rewrites
' the file with a fresh stamp and creates the registry value if it is absent. The file's own
' creation and write times are shifted back by timeSlip and must match the stamp stored inside it.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Security.Cryptography

Public Class TimeChecker

    Private Const DATEFORMAT As String = "yyyyMMdd HH:mm:ss"
    ''' <summary>
    ''' ProtectedData only decrypts with the same entropy bytes and LocalMachine scope used when
    ''' writing.
    ''' </summary>
    Private Shared ReadOnly entropy As Byte() = Text.Encoding.UTF8.GetBytes("<ENTROPY_PLACEHOLDER>")
    ''' <summary>
    ''' Subtracted from the file's timestamps on write and added back on read.
    ''' </summary>
    Private Shared ReadOnly timeSlip As TimeSpan = New TimeSpan(100, 0, 0, 0, 0)

    Public Shared Function EssentialFileDateCheck() As Boolean
        Return EssentialFileDateCheck(Assembly.GetExecutingAssembly.Location & ".config")
    End Function

    ''' <summary>
    ''' Returns False when the file is missing, or when its creation time is not in the past and is
    ''' either 26 or more hours ahead or more than two seconds from the last-write time. Any
    ''' exception returns True. A past creation time is moved forward to now.
    ''' </summary>
    Public Shared Function EssentialFileDateCheck(f As String) As Boolean
        Try
            If File.Exists(f) Then
                Dim CreationTime As DateTime = File.GetCreationTime(f)
                If CreationTime < DateTime.Now Then
                    File.SetCreationTime(f, DateTime.Now)
                    Return True
                Else
                    'check for timeslip
                    Dim LastWriteTime = File.GetLastWriteTime(f)
                    'check expiration date
                    If (CreationTime - LastWriteTime).Duration().TotalSeconds <= 2 Then
                        If (CreationTime - DateTime.Now).TotalHours < 26 Then
                            File.SetCreationTime(f, DateTime.Now)
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Returns the first-run time in UTC, except when the clock is corrected, where Exit Function
    ''' returns the default Date and skips the file and registry checks.
    ''' </summary>
    Public Shared Function CheckTimeTamper() As DateTime
        Dim ntpTime As DateTime
        Dim isNtpTimeOk As Boolean = False
        Try
            If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then
                ntpTime = Ntp.GetNetworkTime(100)
                isNtpTimeOk = True
                ' A gap of more than 24 hours triggers setting the system clock; the correction
                ' only counts if the gap then drops below 24 hours.
                If (DateTime.Now - ntpTime).Duration.TotalHours > 24 Then
                    'set time
                    Try
                        Dim result = SystemClock.SetTime(ntpTime)
                        If result And (DateTime.Now - ntpTime).Duration.TotalHours < 24 Then
                            Exit Function
                        Else
                            Throw New SecurityException("ER-T1001")
                        End If
                    Catch ex As Exception
                        ' ER-T1001 is rethrown unchanged, while any other failure while setting
                        ' the clock becomes ER-T1002.
                        If ex.Message = "ER-T1001" Then
                            Throw
                        Else
                            Throw New SecurityException("ER-T1002")
                        End If
                    End Try
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            ' Errors are rethrown only once network time was obtained; if the lookup itself
            ' failed, the check falls back to the local stores.
            If isNtpTimeOk Then
                Throw
            Else
                'ignore
            End If
        End Try

        'else check registry wihth HKLM\SOFTWARE\Classes\{*}

        Dim appName = Assembly.GetEntryAssembly.GetName.Name
        ' A brace-wrapped, GUID-like name from the MD5 of the entry assembly name; ExtendTrial
        ' builds the identical name.
        Dim regSubKey = String.Format("{{{0}}}", ToOneWayHex(ComputeHash(HashAlgorithmName.MD5, Text.Encoding.UTF8.GetBytes(appName)), 8, 13, 18, 23))

        Dim firstRunTimeReg As Object = Nothing
        Try
            ' Null-conditional chain yields Nothing when any key or the machine-named value is
            ' absent; read errors also leave Nothing.
            firstRunTimeReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE")?.OpenSubKey("Classes")?.OpenSubKey(regSubKey)?.GetValue(Environment.MachineName)
        Catch ex As Exception
            'ignore
        End Try

        'if all if 0 or empty then use filecontents to validate
        Dim fn = GetTimeFilePath()
        Dim firstRunTimeFile As Date = DateTime.UtcNow
        Dim isFirstRunTimeFileOK As Boolean = True
        If File.Exists(fn) Then
            Dim from As Byte() = New Byte() {}
            Try
                ' On a decryption failure, the flag stops the file being rewritten, and the empty
                ' buffer makes it be ignored below.
                from = ProtectedData.Unprotect(File.ReadAllBytes(fn), entropy, DataProtectionScope.LocalMachine)
            Catch ex As Exception
                isFirstRunTimeFileOK = False
            End Try
            If from.Length = 0 Then
                'just ignore - corrupt file
            Else
                Dim tmp As String = Text.Encoding.Unicode.GetString(from)
                ' DATEFORMAT holds no dash, so the split gives the first-run time and then the
                ' write stamp.
                Dim dat As String() = tmp.Split(New Char() {"-"c})
                firstRunTimeFile = DateTime.ParseExact(dat(0), DATEFORMAT, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
                Dim stamp As Date = DateTime.ParseExact(dat(1), DATEFORMAT, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
                Dim fcreation = File.GetCreationTimeUtc(fn) + timeSlip
                Dim fwrite = File.GetLastWriteTimeUtc(fn) + timeSlip
                ' File times plus timeSlip must lie within a minute of the stored stamp; copying
                ' or touching the file breaks this and raises ER-T1003.
                If (stamp - fwrite).Duration().TotalMinutes > 1 Or (stamp - fcreation).Duration.TotalMinutes > 1 Then
                    Throw New SecurityException("ER-T1003")
                End If
                ' A stamp later than the current UTC time means the clock moved back after the
                ' last write.
                If DateTime.UtcNow < stamp Or stamp.Year < 2025 Or stamp.Year > 2100 Then        'possible timetamp abuse!
                    Throw New SecurityException("ER-T1004")
                End If
            End If
        Else
            ' An existing registry value with no file is rejected while offline; with confirmed
            ' network time, a new file is created instead.
            If firstRunTimeReg IsNot Nothing And Not isNtpTimeOk Then
                Throw New SecurityException("ER-T1005")
            End If
        End If

        If isFirstRunTimeFileOK Then
            ' Keeps the stored first-run time with a new stamp; a missing file starts with the
            ' current UTC time as its first run.
            WriteTimeFile(fn, firstRunTimeFile)
        End If
        If firstRunTimeReg = Nothing Then
            WriteTimeReg(regSubKey, firstRunTimeFile)
        Else
            ' The registry holds the local time of its first write as a binary Date, so a later
            ' value means the clock was set back.
            If DateTime.FromBinary(CLng(firstRunTimeReg)) > DateTime.Now Then
                Throw New SecurityException("ER-T1006")
            End If
        End If

        Return firstRunTimeFile
    End Function

    ''' <summary>
    ''' Restarts the trial by recording now as the first run in both stores.
    ''' </summary>
    Public Shared Sub ExtendTrial()
        Dim appName = Assembly.GetEntryAssembly.GetName.Name
        Dim regSubKey = String.Format("{{{0}}}", ToOneWayHex(ComputeHash(HashAlgorithmName.MD5, Text.Encoding.UTF8.GetBytes(appName)), 8, 13, 18, 23))
        Dim firstRun As Date = Date.Now
        WriteTimeFile(GetTimeFilePath(), firstRun)
        WriteTimeReg(regSubKey, firstRun)
    End Sub

    Private Shared Function GetTimeFilePath() As String
        Dim appName = Assembly.GetEntryAssembly.GetName.Name
        ' The folder name is the undashed MD5 hex of machine name plus app name; the file is named
        ' after the machine with a .dll extension.
        Dim timeFolder As String = ToOneWayHex(ComputeHash(HashAlgorithmName.MD5, Text.Encoding.UTF8.GetBytes(Environment.MachineName & appName)))

        Dim fn = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), timeFolder, Path.ChangeExtension(Clean(Environment.MachineName, Path.GetInvalidFileNameChars()) & "-WIN", ".dll"))
        Dim dir = Path.GetDirectoryName(fn)
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
            ' New folder times are moved back 165 days, 165 hours and 165 minutes, about 171 days
            ' 23 hours 45 minutes.
            Dim tmp = Date.Now - New TimeSpan(165, 165, 165, 0)
            Directory.SetCreationTime(dir, tmp)
            Directory.SetLastAccessTime(dir, tmp)
            Directory.SetLastWriteTime(dir, tmp)
        End If
        Return fn
    End Function
    Private Shared Sub WriteTimeFile(fn As String, firstRunDate As DateTime)
        Dim stamp As Date = DateTime.UtcNow
        Dim buffer As Byte() = ProtectedData.Protect(Text.Encoding.Unicode.GetBytes(firstRunDate.ToString(DATEFORMAT) & "-" & stamp.ToString(DATEFORMAT)), entropy, DataProtectionScope.LocalMachine)
        ' Deleted first because the file carries the Hidden and System attributes, which make
        ' overwriting it with WriteAllBytes fail.
        If File.Exists(fn) Then File.Delete(fn)
        File.WriteAllBytes(fn, buffer)
        File.SetAttributes(fn, FileAttributes.Encrypted Or FileAttributes.Hidden Or FileAttributes.System)
        ' CheckTimeTamper adds timeSlip back to these times and compares them with the stored
        ' stamp.
        File.SetCreationTimeUtc(fn, stamp - timeSlip)
        File.SetLastWriteTimeUtc(fn, stamp - timeSlip)
    End Sub
    Private Shared Sub WriteTimeReg(key As String, firstRunDate As DateTime)
        Try
            ' The value is named after the machine and holds the current local time as a QWord
            ' from ToBinary. Any failure, such as missing write rights under HKLM, is ignored and
            ' leaves the value absent.
            Dim rg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True).OpenSubKey("Classes", True).CreateSubKey(key, True)
            rg.SetValue(Environment.MachineName, Date.Now.ToBinary(), Microsoft.Win32.RegistryValueKind.QWord)
        Catch ex As Exception
            'ignore
        End Try
    End Sub

    Public Shared Function ValidateTrialExtensionCode(code As String) As Boolean
        ' With this range the accepted sums are 115028 to 175025, and codes older than eight days
        ' fail.
        Return ValidateKey(code, 115000, 175000)
    End Function
    Public Shared Function ValidateReactivationCode(code As String) As String
        ' Same range; reactivation codes expire after three days and return their leading part.
        Return ValidateReactivationKey(code, 115000, 175000)
    End Function
End Class
