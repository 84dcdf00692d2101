Imports System.IO
Imports System.Threading

''' <summary>
''' Options affecting the I/O with the ExifTool
''' </summary>
<System.Xml.Serialization.XmlRoot(ExifToolIOOptions.ElementName)>
<System.Xml.Serialization.XmlType("", [Namespace]:="")>
Public Class ExifToolIOOptions
    ''' <summary>
    ''' Element name for Serialization
    ''' </summary>
    Public Const ElementName As String = "ExiftoolIOOptions"
    ''' <summary>
    ''' If true, leftover temporary exiftool processes are killed on initialization
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("DeleteTempProcesses")> Public DeleteTempProcesses As Boolean = True
    ''' <summary>
    ''' If true, commands will be sent to exiftool via standard input, otherwise a command file will be used
    ''' </summary>
    ''' <seealso cref="ExifToolIOOptions.CommandFileName"/>
    <System.Xml.Serialization.XmlAttribute("UseStdInpCommandFile")> Public UseStdInpCommandFile As Boolean = True
    ''' <summary>
    ''' If <see cref="UseStdInpCommandFile"/> is false, this will be the the command file name. 
    ''' <para>If <see cref="UseStdInpCommandFile"/> is true, this is ignored and standard input (-) used instead.</para> 
    ''' </summary>
    ''' <seealso cref="ExifToolIOOptions.UseStdInpCommandFile"/>
    <System.Xml.Serialization.XmlAttribute("CommandFileName")> Public CommandFileName As String = "-"
    ''' <summary>
    ''' If <see cref="UseResourcesExifToolExe"/> is true, this is ignored. Otherwise, it specifies from where to start exiftool
    ''' <para>Defaults to bin\exiftool.exe beside the program</para>
    ''' </summary>
    ''' <seealso cref="ExifToolIOOptions.UseResourcesExifToolExe"/>
    <System.Xml.Serialization.XmlAttribute("ExifToolExeFileName")> Public ExifToolExeFileName As String = Application.StartupPath & "\bin\exiftool.exe"
    ''' <summary>
    ''' If true, a temporary exiftool executable in the local application data folder is started, otherwise the value of <see cref="ExifToolIOOptions.ExifToolExeFileName"/>.
    ''' <para>Defaults to false.</para>
    ''' </summary>
    ''' <seealso cref="ExifToolIOOptions.ExifToolExeFileName"/>
    <System.Xml.Serialization.XmlAttribute("UseResourcesExifToolExe")> Public UseResourcesExifToolExe As Boolean = False
End Class

''' <summary>
''' Gives access to an exiftool process
''' </summary>
Public Class ExifToolIO
#Region "Fields"
    ''' <summary>
    ''' Expected amount of time characters at the start of a temporary exiftool process name
    ''' </summary>
    Private Const NTimeChars As Integer = 8

    ''' <summary>
    ''' Default wait time (in msec) for the exiftool process to exit
    ''' </summary>
    ''' <seealso cref="ExifToolProcess"/>
    ''' <seealso cref="CmdFn"/>
    Private Const ProcessExitWaitTime As Integer = 10000

#Region "Commands and replies"
    Private Const CmdQuiet As String = "-q"
    Private Const CmdTableFormat As String = "-T"
    Private Const CmdExecute As String = "-execute"
    Private Const CmdStayOpen As String = "-stay_open"
    Private Const ReadyString As String = "{ready}"
#End Region

#End Region

#Region "Fields"
    ''' <summary>
    ''' Options for the I/O
    ''' </summary>
    Public Shared Options As New ExifToolIOOptions
#End Region

#Region "Attributes and properties"

    ''' <summary>
    ''' Where to send commands: either stdin or a command file.
    ''' </summary>
    Private Shared CmdFn As String

    ''' <summary>
    ''' Stream to write the commands to.
    ''' </summary>
    Private Shared CmdStream As StreamWriter

    ''' <summary>
    ''' The process running ExifTool Process
    ''' </summary>
    Private Shared ExifToolProcess As Process

    ''' <summary>
    ''' Wait Handle indicating that all data from stdout is read. Set upon ReadyString
    ''' </summary>
    Private Shared stdoutReadyHandle As AutoResetEvent

    ''' <summary>
    ''' Wait Handle indicating that all error data is read
    ''' </summary>
    Private Shared erroutWaitHandle As AutoResetEvent

    ''' <summary>
    ''' Collects Standard Output from <see cref="ExifToolProcess"/>
    ''' </summary>
    Private Shared stdoutString As New System.Text.StringBuilder

    ''' <summary>
    ''' Will hold the Error Output (if any)
    ''' </summary>
    Private Shared erroutString As New System.Text.StringBuilder

    ''' <summary>
    ''' Collects Cmd() arguments until Execute sends and clears them. It is shared by all
    ''' callers, so interleaved Cmd/Execute sequences mix their arguments.
    ''' </summary>
    Private Shared CmdString As New System.Text.StringBuilder

    ''' <summary>
    ''' A flag to indicate if the initialization has already been done
    ''' </summary>
    Private Shared InitializationDone As Boolean = False

    ''' <summary>
    ''' Lock object for Initialization
    ''' </summary>
    Private Shared ReadOnly lockObject As New Object()

    ''' <summary>
    ''' The message (if any) accompaigning the previously returned string from <see cref="Execute(String, Integer)"/>
    ''' </summary>
    ''' <value>An empty string if no warning or error message.</value>
    Private Shared _LastErrorMsg As String
    ''' <summary>
    ''' The message (if any) accompaigning the previously returned string from <see cref="Execute(String, Integer)"/>
    ''' </summary>
    ''' <value>An empty string if no warning or error message.</value>
    Public Shared ReadOnly Property LastErrorMsg As String
        Get
            Return _LastErrorMsg
        End Get
    End Property

    ''' <summary>
    ''' Contains the file name of the exiftool executable to start.
    ''' </summary>
    ''' <seealso cref="ExifToolIOOptions.UseResourcesExifToolExe"/>
    Private Shared ExifToolExeFn_ As String


    ''' <summary>
    ''' Determines the absolute path of command file (-stay_open option) for exiftool. 
    ''' </summary>
    ''' <remarks>If <c>UseStdInpCommandFile</c> is true, this is ignored and standard input (-) used instead.</remarks>
    ''' <seealso cref="ExifToolIOOptions.UseStdInpCommandFile"/>
    Private Shared ExifToolCmdFn_ As String

    ''' <summary>
    ''' Suffix of the names of temporary exiftool processes started by this assembly
    ''' </summary>
    Private Shared ExifToolProcessNameBase As String = "_exiftool" & My.Application.Info.AssemblyName

    ''' <summary>
    ''' Returns the version of ExifTool that has been loaded.
    ''' <para>If <see cref="ExifToolIOOptions.UseResourcesExifToolExe"/> has been set to true, this value matches <see cref="ResourcesVersion"/></para>
    ''' </summary>
    Private Shared _LoadedExifToolVer As String = "<ExifTool not initialized yet.>"
    ''' <summary>
    ''' Returns the version of ExifTool that has been loaded.
    ''' <para>If <see cref="ExifToolIOOptions.UseResourcesExifToolExe"/> has been set to true, this value matches <see cref="ResourcesVersion"/></para>
    ''' </summary>
    Public Shared ReadOnly Property LoadedVersion() As String
        Get
            Return _LoadedExifToolVer
        End Get
    End Property

    ''' <summary>
    ''' True if the ExifToolI/O process is running.
    ''' </summary>
    Public Shared ReadOnly Property IsRunning() As Boolean
        Get
            Return InitializationDone
        End Get
    End Property


    ''' <summary>
    ''' True if the temporary exiftool exe is used
    ''' </summary>
    Private Shared CreatedTempExe As Boolean = True

#End Region

#Region "Public Interface"

    Private Const StdInpFileName As String = "-"
    ''' <summary>
    ''' Provides the version included in the resources
    ''' </summary>
    Private Shared _ResourcesExifToolVer As String = "9.63"
    ''' <summary>
    ''' Provides the version included in the resources
    ''' </summary>
    Public Shared ReadOnly Property ResourcesVersion() As String
        Get
            Return _ResourcesExifToolVer
        End Get
    End Property

    ''' <summary>
    ''' Initializes the I/O with the ExifTool process
    ''' </summary>
    ''' <returns>True if exiftool has successfully been started: <see cref="InitializationDone"></see></returns>
    Public Shared Function Initialize() As Boolean
        If Not InitializationDone Then
            SyncLock lockObject
                ' Runs before the new temp name is chosen, so only earlier processes matching
                ' the name pattern are killed.
                If Options.DeleteTempProcesses Then
                    DoKillExifToolProcesses()
                End If
                Try
                    ' Select executable name and associated action
                    If Options.UseResourcesExifToolExe Then
                        ' obtain a unique file name
                        Dim timeStr As String = Now.Ticks.ToString()

                        ' Last eight digits of Now.Ticks plus ExifToolProcessNameBase.
                        ' DoKillExifToolProcesses recognises leftovers by exactly this shape.
                        ExifToolExeFn_ = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & Path.DirectorySeparatorChar & timeStr.Substring(timeStr.Length - 8) & ExifToolProcessNameBase & ".exe"
                        CreatedTempExe = True
                    Else
                        ExifToolExeFn_ = Options.ExifToolExeFileName
                        CreatedTempExe = False
                    End If

                    ' Select stdin or commandfile
                    If Options.UseStdInpCommandFile Then
                        ExifToolCmdFn_ = StdInpFileName
                    Else
                        ExifToolCmdFn_ = Options.CommandFileName
                    End If

                    StartExifToolProcess()
                    ' Must be set before Execute, which throws otherwise. If the -ver call
                    ' then fails, the flag stays True while LoadedVersion holds the failure
                    ' text.
                    InitializationDone = True
                    ' Getting the loaded version number for informational purposes
                    _LoadedExifToolVer = Execute("-ver", 5000).Trim()

                    If CreatedTempExe Then
                        ' With a temp exe, ResourcesVersion reports the version that actually
                        ' ran.
                        _ResourcesExifToolVer = _LoadedExifToolVer
                    End If
                Catch ex As Exception
                    _LoadedExifToolVer = "<ExifTool failed to start: " & ex.Message & ">"
                End Try
            End SyncLock
        End If
        ' False when the process failed to start, and LoadedVersion then holds the reason.
        Return InitializationDone
    End Function

    ''' <summary>
    ''' Sends a command to the exiftool process created by this library
    ''' </summary>
    ''' <param name="cmd">The command (or set of commands) to be sent.</param>
    ''' <param name="ReplaceSpaceWithCRLF">Whether to replace all spaces with linebreaks</param>
    ''' <example>
    ''' A command line such as:
    ''' -s -m -iso
    ''' is sent as one argument per line:
    ''' -s
    ''' -m
    ''' -iso
    ''' (note EVERY line is terminated by a CR+LF)
    ''' The result is retrieved by a call to <see cref="Execute"/> after the Cmd() calls.
    ''' </example>
    ''' <seealso cref="Execute"/>
    Public Shared Sub Cmd(cmd As String, Optional ReplaceSpaceWithCRLF As Boolean = True)
        ' Each space-separated token becomes its own line, because -@ reads one argument per
        ' line. Pass False for a single argument containing spaces, such as a path.
        If ReplaceSpaceWithCRLF Then
            CmdString.Append(cmd.Trim().Replace(" ", vbCrLf))
        Else
            CmdString.Append(cmd)
        End If
        CmdString.Append(vbCrLf)
    End Sub

    ''' <summary>
    ''' Executes the collected commands, optionally on a file
    ''' </summary>
    ''' <param name="fn">An optional (can be Nothing) place to give the final file name in cases where that can not be given in <see cref="Cmd"/></param>
    ''' <param name="MaxWait">The maximum waiting time in milliseconds for the process to return</param>
    Public Shared Function Execute(Optional fn As String = Nothing, Optional MaxWait As Integer = 5000) As String
        If Not InitializationDone Then
            Throw New Exception("ExifToolIO not initialized yet, can not use Execute")
        End If
        ' The buffer is cleared before sending, so retries resend from cmds, and nothing
        ' queued survives a throw.
        Dim cmds As String = CmdString.ToString()
        CmdString.Clear()

        _LastErrorMsg = String.Empty
        Dim Tries As Integer = 0
        Dim res As String = ""
        Dim StartTime As DateTime = Now
        Do
            _LastErrorMsg = String.Empty
            If Not String.IsNullOrEmpty(cmds) Then
                CmdStream.Write(cmds)
            End If
            If Not String.IsNullOrEmpty(fn) Then
                CmdStream.WriteLine(fn)
            End If
            ' Each -execute makes exiftool finish the batch and print {ready}, which stdout()
            ' waits for.
            CmdStream.WriteLine(CmdExecute)

            ' Cmd ends every entry with CR+LF, so for Cmd-built text it is the Contains checks
            ' that match -q and -T.
            If cmds.Contains(CmdQuiet & vbCrLf) OrElse cmds.EndsWith(CmdQuiet) OrElse
                    cmds.Contains(CmdTableFormat & vbCrLf) OrElse cmds.EndsWith(CmdTableFormat) Then
                CmdStream.WriteLine(CmdExecute)
            End If

            ' stdout() waits with no timeout, so MaxWait limits only the retries. A reply
            ' without {ready} blocks here while the process is running.
            res = stdout()
            ' Empty error output, or text containing "warning", counts as success. Any other
            ' error text resends the whole batch.
            If _LastErrorMsg = String.Empty OrElse _LastErrorMsg.ToLower().Contains("warning") Then
                Exit Do
            End If

            ' The deadline is checked only after a failed attempt, so at least one try always
            ' runs.
            If Past(StartTime, MaxWait) Then
                Throw New Exception("ExifTool execute failed after " & Tries & " attempts. Error: " & _LastErrorMsg)
            End If
            System.Threading.Thread.Sleep(50)
            Tries += 1
        Loop
        If Tries > 0 Then
            If _LastErrorMsg <> String.Empty Then
                _LastErrorMsg += vbCrLf
            End If
            _LastErrorMsg += "Warning: Execute took " & Tries & " tries to succesfully execute"
        End If
        Return res
    End Function

    ''' <summary>
    ''' Closes the exiftool process, and optionally deletes the command file.
    ''' </summary>
    ''' <param name="DeleteCmdFile">If true, and the command file exists, deletes the CmdFn file</param>
    ''' <returns>The exit code of the process. -1 means the process never initialized/exited.</returns>
    Public Shared Function Close(Optional DeleteCmdFile As Boolean = True) As Integer
        Dim ExitCode As Integer = -1
        Dim SinceStart As Integer = 0
        Dim dSinceStart As Integer = 100
        ' Gives a concurrent Initialize up to ProcessExitWaitTime (10 s, in 100 ms steps) to
        ' finish. If it never does, -1 is returned.
        While Not InitializationDone
            System.Threading.Thread.Sleep(dSinceStart)
            SinceStart += dSinceStart
            If SinceStart > ProcessExitWaitTime Then
                Exit While
            End If
        End While
        If InitializationDone Then
            SyncLock lockObject
                Dim proc As New List(Of String)
                If CreatedTempExe Then
                    ' Paths are read while the process still runs, since its main module can't
                    ' be read after exit.
                    proc = GetFilesAssociatedWithProcess(ExifToolProcess.ProcessName)
                End If

                ' Sent as two lines, "-stay_open" then "False", which makes exiftool exit
                ' after reading them.
                CmdStream.WriteLine(CmdStayOpen)
                CmdStream.WriteLine("False")
                ' When standard input is the command channel, closing the stream also ends it.
                CmdStream.Close()

                If CmdFn <> StdInpFileName Then
                    If DeleteCmdFile Then
                        ' CmdFn is quoted for the command line
                        DeleteFile(CmdFn.Trim(Chr(34)))
                    End If
                End If

                If ExifToolProcess.WaitForExit(ProcessExitWaitTime) Then
                    ExitCode = ExifToolProcess.ExitCode
                End If


                ' Handlers are removed before Close, so no late output lands in the shared
                ' buffers.
                RemoveHandler ExifToolProcess.OutputDataReceived, AddressOf OutputDataHandler
                RemoveHandler ExifToolProcess.ErrorDataReceived, AddressOf ErrorOutputHandler

                ExifToolProcess.Close()
                ' Reset so that Initialize can start a new process.
                InitializationDone = False

                ' The executables are deleted only after the process is gone, since a running
                ' executable can't be deleted.
                For Each Fn As String In proc
                    DeleteFile(Fn)
                Next
            End SyncLock
        End If
        Return ExitCode
    End Function


#End Region

#Region "Private state"

    ''' <summary>
    ''' Starts the exiftool process
    ''' </summary>
    ''' <remarks>
    ''' The command line used is: "[ExifToolExeFn_]" -stay_open True -@ [CmdFn]
    ''' </remarks>
    Private Shared Sub StartExifToolProcess()
        ExifToolProcess = New System.Diagnostics.Process()

        With ExifToolProcess
            ' Take control of the process I/O
            .StartInfo.FileName = ExifToolExeFn_
            ' UseShellExecute must be False for stream redirection.
            .StartInfo.UseShellExecute = False

            ' -@ commandfile vs stdin
            If ExifToolCmdFn_ = StdInpFileName OrElse ExifToolCmdFn_.Equals("standardinput", StringComparison.OrdinalIgnoreCase) OrElse ExifToolCmdFn_.Equals("stdinp", StringComparison.OrdinalIgnoreCase) Then
                CmdFn = StdInpFileName
                .StartInfo.RedirectStandardInput = True
            Else
                If ExifToolCmdFn_ Is Nothing Then
                    ' Nothing selects a new temporary file as the command file.
                    CmdFn = System.IO.Path.GetTempFileName()
                Else
                    CmdFn = ExifToolCmdFn_
                End If

                ' Created, or truncated, before exiftool starts, so the file exists when -@
                ' opens it.
                CmdStream = New System.IO.StreamWriter(CmdFn)
                ' Quoted only for the argument line. Close strips the quotes again before
                ' deleting.
                CmdFn = Chr(34) & CmdFn & Chr(34)
            End If

            .StartInfo.Arguments = "-stay_open True -@ " & CmdFn

            ' Deal with Standard output and error output data
            .StartInfo.RedirectStandardOutput = True
            .StartInfo.RedirectStandardError = True
            .StartInfo.CreateNoWindow = True
            .StartInfo.WindowStyle = ProcessWindowStyle.Hidden

            ' Start ExifTool using the command options.
            Try
                .Start()
            Catch
                If CmdFn <> StdInpFileName Then
                    CmdStream.Close()
                End If
                Throw
            End Try

            ' Obtain the Standard Input Stream
            If CmdFn = StdInpFileName Then
                ' StandardInput exists only after Start, which is why this assignment follows
                ' it.
                CmdStream = .StandardInput
            End If
            ' Without AutoFlush, commands could stay buffered and stdout() would wait for a
            ' {ready} that never comes.
            CmdStream.AutoFlush = True

            ' Synchronization event for stdout listener
            stdoutReadyHandle = New AutoResetEvent(False)
            ' The wait handles are created before reading begins, so the handlers never see
            ' Nothing.
            AddHandler .OutputDataReceived, AddressOf OutputDataHandler
            .BeginOutputReadLine()

            ' Synchronization for error output
            erroutWaitHandle = New AutoResetEvent(False)
            AddHandler .ErrorDataReceived, AddressOf ErrorOutputHandler
            .BeginErrorReadLine()

        End With
    End Sub

    ''' <summary>
    ''' True if a time tick is out of time
    ''' </summary>
    ''' <param name="StartTime">The start moment of the perdiod under test</param>
    ''' <param name="MaxWait">The maximum waiting time in milliseconds</param>
    ''' <returns>True if more than <paramref name="MaxWait"/> milliseconds have passed since <paramref name="StartTime"/></returns>
    Private Shared Function Past(StartTime As DateTime, MaxWait As Integer) As Boolean
        ' Counts whole milliseconds by integer division. It is true only once strictly more
        ' than MaxWait has elapsed.
        Return (Now.Ticks - StartTime.Ticks) \ TimeSpan.TicksPerMillisecond > MaxWait
    End Function


    ''' <summary>
    ''' Gets the full name of executables with name <paramref name="pname"/>
    ''' </summary>
    ''' <param name="pname">Name of the process</param>
    ''' <returns>List of full names of executables</returns>
    Private Shared Function GetFilesAssociatedWithProcess(pname As String) As List(Of String)
        Dim ProcessList As New List(Of String)
        For Each p As Process In Process.GetProcesses
            ' Matches by name only, so every running process with that name is included.
            If pname = p.ProcessName Then
                ProcessList.Add(p.MainModule.FileName)
            End If
        Next
        Return ProcessList
    End Function

    ''' <summary>
    ''' Finds processes started by this assembly and kills them
    ''' </summary>
    Private Shared Sub DoKillExifToolProcesses()
        Dim FileNames As New List(Of String)
        Dim ProcessList As New List(Of System.Diagnostics.Process)
        For Each p As Process In Process.GetProcesses
            ' Mono reads the name from the live process, which may have exited since the list was taken.
            Dim name As String
            Try
                name = p.ProcessName
            Catch ex As InvalidOperationException
                Continue For
            End Try
            ' Accepts only names made of eight digits followed by ExifToolProcessNameBase, the
            ' shape Initialize gives temp executables.
            If name.Length = (NTimeChars + ExifToolProcessNameBase.Length) AndAlso IsAllDigits(name.Substring(0, NTimeChars)) AndAlso name.EndsWith(ExifToolProcessNameBase) Then
                ' The path is taken before killing, because it can't be read once the process
                ' exits.
                FileNames.Add(p.MainModule.FileName)
                ProcessList.Add(p)
            End If
        Next
        For Each p As Process In ProcessList
            ' Processes that have already exited or can't be accessed are skipped silently.
            Try
                p.Kill()
                p.WaitForExit(ProcessExitWaitTime)
                p.Close()
            Catch Wn32ex As System.ComponentModel.Win32Exception
            Catch InoOpEx As System.InvalidOperationException
            End Try
        Next
        ' Files are deleted after the kills, since a running executable is locked.
        For Each c In FileNames
            DeleteFile(c)
        Next
    End Sub


#Region "Standard output handler"

    ''' <summary>
    ''' Handles the standard output data coming from the executable.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    Private Shared Sub OutputDataHandler(sender As Object,
                                  args As DataReceivedEventArgs)
        ' Collect the sort output.
        If (args.Data IsNot Nothing) Then
            ' The {ready} line ends one reply. Text before it on that line is kept without a
            ' trailing CR+LF, and the handle releases the waiting stdout().
            If args.Data.ToLower().EndsWith(ReadyString) Then
                stdoutString.Append(args.Data.Substring(0, args.Data.Length - ReadyString.Length))
                stdoutReadyHandle.Set()
            Else
                stdoutString.Append(args.Data & vbCrLf)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the result if and only if <see cref="OutputDataHandler"/>has received the end of file.
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function stdout() As String
        ' Blocks until {ready} arrives, and throws if the process exits first.
        Do Until stdoutReadyHandle.WaitOne(100)
            If ExifToolProcess.HasExited Then
                Throw New Exception("ExifTool process exited before it was ready")
            End If
        Loop
        Dim res As String = stdoutString.ToString()
        stdoutString.Clear()

        ' Appended, so error text accumulates within one attempt of Execute.
        _LastErrorMsg += stderr()

        Return res
    End Function

#End Region

#Region "Error output handler"

    ''' <summary>
    ''' Handles data sent to the error output by the process.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    Private Shared Sub ErrorOutputHandler(sender As Object,
                                         args As DataReceivedEventArgs)
        ' Collect the error output.
        If (args.Data IsNot Nothing) Then
            erroutString.Append(args.Data & vbCrLf)
            erroutWaitHandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Gets the collected standard error data.
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function stderr() As String
        ' Waits at most 10 ms for an error line. Lines arriving later are returned by a later
        ' call.
        erroutWaitHandle.WaitOne(10)
        Dim res As String = erroutString.ToString()
        erroutString.Clear()
        Return res
    End Function

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Helper function to delete a file, retrying every 100 milliseconds before giving up
    ''' </summary>
    ''' <param name="fn">The file to be deleted</param>
    ''' <param name="MaxWait">Returns false if the file can not be deleted after MaxWait milliseconds</param>
    ''' <returns>True if the file's successfully been deleted, false otherwise.</returns>
    Private Shared Function DeleteFile(fn As String, Optional MaxWait As Integer = 1500) As Boolean
        ' With the default MaxWait this makes up to 17 attempts about 100 ms apart, roughly
        ' 1.6 s. A file that doesn't exist counts as deleted, because File.Delete doesn't
        ' throw for it.
        Dim total As Integer = 0
        Do
            Try
                File.Delete(fn)
                Return True
            Catch
                If total <= MaxWait Then
                    Threading.Thread.Sleep(100)
                    total += 100
                Else
                    Return False
                End If
            End Try
        Loop
    End Function
    ''' <summary>
    ''' Determines whether the string only contains ascii digits
    ''' </summary>
    ''' <param name="str">The string to be tested</param>
    ''' <returns>False if a character that is not an ascii digit has been encountered, true otherwise</returns>
    Private Shared Function IsAllDigits(str As String) As Boolean
        ' Empty or Nothing counts as all digits. The caller always passes exactly eight
        ' characters.
        If String.IsNullOrEmpty(str) Then Return True
        For Each c As Char In str
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function
#End Region

#End Region
End Class
