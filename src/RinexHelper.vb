' Prepares GNSS files in RINEX format for use. Compact (Hatanaka) RINEX is expanded by launching
' the bundled crx2rnx.exe, and the output path is derived from the input extension. That output is
' kept only when the exit code and its header show a complete file. RINEX 4 navigation files are
' rewritten in place as RINEX 3, keeping only legacy ephemeris records. Compact text is converted
' by writing it to a temporary .crx file and reusing the file conversion. Failures are logged and
' reported as Nothing rather than thrown.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class RinexHelper

    ' Navigation message types of legacy (RINEX 3 lineage) ephemeris records.
    ' Used to tell legacy ephemeris records from genuine RINEX 4 records, e.g. BDS CNV1/CNV3.
    Private Shared ReadOnly LegacyNavMessageTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "LNAV", "FDMA", "FNAV", "INAV", "D1", "D2", "D1D2", "SBAS"
    }

    ' Standard RINEX 3 navigation header labels carried over when a RINEX 4
    ' navigation file is rewritten as RINEX 3.
    Private Shared ReadOnly Rinex3NavHeaderLabels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "PGM / RUN BY / DATE", "COMMENT", "IONOSPHERIC CORR", "TIME SYSTEM CORR", "LEAP SECONDS"
    }

    ''' <summary>
    ''' Returns the path of the expanded observation file, or Nothing when nothing usable was
    ''' produced; a rejected output file is deleted before returning.
    ''' </summary>
    Public Shared Function ConvertCompactRinexToRinex(filePath As String) As String
        Dim filename = System.IO.Path.GetFileNameWithoutExtension(filePath)
        Dim folderPath = System.IO.Path.GetDirectoryName(filePath)

        Try
            ' The tool runs only when FileHelper.FileExists finds a name ending in .crx or in two
            ' digits plus "d" in the input's folder.
            Dim found = FileHelper.FileExists(folderPath, "\.(crx|\d{2}d)$")

            If found Then
                Dim fileToConvert = filePath
                Dim executable = System.IO.Path.Combine(Application.StartupPath, "bin", "crx2rnx.exe")
                Dim arguments = $"-f ""{fileToConvert}"""

                Dim startInfo As ProcessStartInfo = New ProcessStartInfo With {
                    .FileName = executable,
                    .Arguments = arguments,
                    .UseShellExecute = False,
                    .CreateNoWindow = True,
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True
                }

                Dim exitCode As Integer
                Dim crx2rnxOutput As String

                Using proc As Process = New Process()
                    proc.StartInfo = startInfo
                    proc.Start()
                    ' Both output streams are redirected, so both must be drained or the child can
                    ' block on a full pipe; standard output is read asynchronously with no
                    ' handler, so its text is discarded.
                    proc.BeginOutputReadLine()

                    ' Reading standard error before WaitForExit to avoid deadlock conditions
                    crx2rnxOutput = proc.StandardError.ReadToEnd()

                    proc.WaitForExit()
                    exitCode = proc.ExitCode
                End Using

                ' Figure out the produced RINEX path.
                Dim convertedFilePath As String = Nothing
                ' The output name follows the input name: "x.crx" becomes "x.rnx", and
                ' "site0010.21d" loses its last three characters "21d" and gains "21" plus "o",
                ' giving "site0010.21o".
                If filePath.EndsWith(".crx", StringComparison.OrdinalIgnoreCase) Then
                    convertedFilePath = System.IO.Path.ChangeExtension(filePath, ".rnx")
                Else
                    Dim dMatch = Regex.Match(filePath, "\.(\d{2})d$", RegexOptions.IgnoreCase)
                    If dMatch.Success Then
                        Dim digits = dMatch.Groups(1).Value
                        convertedFilePath = filePath.Substring(0, filePath.Length - 3) + digits + "o"
                    End If
                End If

                ' Any other extension, or a missing output file, falls through to the final Return
                ' Nothing without an error being logged.
                If convertedFilePath IsNot Nothing AndAlso IO.File.Exists(convertedFilePath) Then

                    If exitCode = 2 Then
                        ' crx2rnx recovered the file, skipping the corrupted epochs.
                        Logging.Logger.Warn($"crx2rnx skipped epochs while converting ""{filePath}"": {crx2rnxOutput.Trim()}")
                    End If

                    ' AndAlso binds tighter than OrElse, so this reads as an exit code other than
                    ' 0 or 2, or else an output lacking END OF HEADER; the header check rejects
                    ' truncated output even after exit code 0.
                    If exitCode <> 0 AndAlso exitCode <> 2 OrElse Not HasEndOfHeader(convertedFilePath) Then
                        ' Anything else than success or skipped epochs, or a file without a complete header, is a failure.
                        Logging.Logger.Error($"crx2rnx could not convert ""{filePath}"" (exit code {exitCode}): {crx2rnxOutput.Trim()}")

                        ' Do not leave a partial observation file behind.
                        Try
                            IO.File.Delete(convertedFilePath)
                        Catch ex As Exception
                            Logging.Logger.Warn(ex, $"Could not remove the incomplete conversion ""{convertedFilePath}""")
                        End Try

                        Return Nothing
                    End If

                    Return convertedFilePath
                End If
            End If
        Catch ex As Exception
            Logging.Logger.Error(ex, $"Exception occurred while converting compact rinex to rinex for file ""{filePath}""")

            ' Only a COM exception or a message mentioning group policy shows the dialog; other
            ' exceptions are just logged.
            If TypeOf ex Is Runtime.InteropServices.COMException OrElse ex.Message.Contains("blocked by group policy") Then
                MessageBox.Show("The RINEX conversion tool could not be launched because it is blocked by your organisation's group policy." &
                    " Please contact your IT administrator to whitelist the application, or try running the software as administrator.",
                    "Blocked by Group Policy", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try

        Return Nothing
    End Function

    Private Shared Function HeaderLine(content As String, label As String) As String
        ' RINEX header lines hold their content in columns 1 to 60 and the label from column 61;
        ' PadRight only pads, so content longer than 60 characters would push the label right.
        Return content.PadRight(60) & label
    End Function

    ' Number of lines of a navigation record, its epoch line included.
    Private Shared Function Rinex3NavRecordLineCount(satelliteId As String) As Integer
        ' Identifiers starting with R or S (GLONASS and SBAS in RINEX) give 4 lines; any other
        ' identifier, including null or empty, gives 8.
        If Not String.IsNullOrEmpty(satelliteId) AndAlso
            (satelliteId.StartsWith("R", StringComparison.OrdinalIgnoreCase) OrElse
             satelliteId.StartsWith("S", StringComparison.OrdinalIgnoreCase)) Then
            Return 4
        End If

        Return 8
    End Function

    ' Rewrites a RINEX 4 navigation file as RINEX 3, carrying over only legacy
    ' (lineage) ephemeris records. All other RINEX 4 records (e.g. BDS CNV1/CNV3,
    ' ionosphere/EOP/STO sets) are dropped.
    Public Shared Function DowngradeRinex4NavToRinex3(filePath As String) As String
        ' A small state machine runs over the lines: header lines are filtered until END OF
        ' HEADER, and after that each ">" line opens a record. The lines following an open legacy
        ' record are copied up to that record's line count. The input file is overwritten, and the
        ' same path is returned.
        Try
            Dim converted As New List(Of String)
            Dim inHeader = True
            Dim legacyRecord = False
            Dim linesLeft = 0
            Dim recordCount = 0

            For Each line In IO.File.ReadAllLines(filePath)
                If inHeader Then
                    ' Lines of 60 characters or fewer have no label and are dropped from the
                    ' header.
                    Dim label = If(line.Length > 60, line.Substring(60).Trim(), String.Empty)

                    If String.Equals(label, "RINEX VERSION / TYPE", StringComparison.OrdinalIgnoreCase) Then
                        ' Columns 41 to 60 hold the satellite system; a line too short to reach
                        ' column 41 falls back to "M: MIXED".
                        Dim satelliteSystem = If(line.Length > 40, line.Substring(40, Math.Min(20, line.Length - 40)).Trim(), "M: MIXED")
                        converted.Add(HeaderLine("     3.04".PadRight(20) & "N: GNSS NAV DATA".PadRight(20) & satelliteSystem.PadRight(20), "RINEX VERSION / TYPE"))
                    ElseIf String.Equals(label, "END OF HEADER", StringComparison.OrdinalIgnoreCase) Then
                        ' The added COMMENT line is placed just before END OF HEADER; header
                        ' labels outside Rinex3NavHeaderLabels are dropped.
                        converted.Add(HeaderLine("Converted from RINEX 4 - legacy ephemeris messages only", "COMMENT"))
                        converted.Add(HeaderLine(String.Empty, "END OF HEADER"))
                        inHeader = False
                    ElseIf Rinex3NavHeaderLabels.Contains(label) Then
                        converted.Add(line)
                    End If
                ElseIf line.StartsWith(">") Then
                    ' RINEX 4 record header: > EPH <satellite> <message type>
                    Dim fields = line.Substring(1).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    ' Example: "> EPH G01 LNAV" splits into EPH, G01 and LNAV and is kept, while
                    ' "> EPH C19 CNV1" or a non-EPH record such as "> ION ..." sets the flag to
                    ' False, so the lines under it are skipped.
                    legacyRecord = fields.Length >= 3 AndAlso
                        String.Equals(fields(0), "EPH", StringComparison.OrdinalIgnoreCase) AndAlso
                        LegacyNavMessageTypes.Contains(fields(2))

                    If legacyRecord Then
                        recordCount += 1
                        ' The counter restarts for each record, and any lines beyond the count
                        ' before the next ">" are dropped.
                        linesLeft = Rinex3NavRecordLineCount(fields(1))
                    End If
                ElseIf legacyRecord AndAlso linesLeft > 0 Then
                    converted.Add(line)
                    linesLeft -= 1
                End If
            Next

            ' The file is left untouched when no legacy record was found.
            If recordCount = 0 Then
                Logging.Logger.Warn($"RINEX 4 navigation file ""{filePath}"" holds no legacy ephemeris records")
                Return Nothing
            End If

            IO.File.WriteAllLines(filePath, converted)
            Logging.Logger.Info($"Converted RINEX 4 navigation file ""{filePath}"" to RINEX 3 ({recordCount} ephemeris records)")
            Return filePath
        Catch ex As Exception
            Logging.Logger.Error(ex, $"Failed to convert RINEX 4 navigation file ""{filePath}"" to RINEX 3")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scans at most 2000 lines for the END OF HEADER label in column 61 or later; an empty file
    ''' gives False.
    ''' </summary>
    Private Shared Function HasEndOfHeader(filePath As String) As Boolean
        ' The RINEX header is located at the very beginning of the file.
        ' END OF HEADER is expected within the first lines only.
        Dim linesRead = 0

        For Each line In IO.File.ReadLines(filePath)
            If line.Length > 60 AndAlso line.Substring(60).Trim().Equals("END OF HEADER", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            linesRead += 1
            If linesRead >= 2000 Then
                Exit For
            End If
        Next

        Return False
    End Function

    Public Shared Function ConvertCompactRinexTextToRinex(inputText As String) As String
        Try
            Dim tempPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".crx")
            System.IO.File.WriteAllText(tempPath, inputText)

            Dim result = ConvertCompactRinexToRinex(tempPath)

            If result Is Nothing Then
                If IO.File.Exists(tempPath) Then
                    IO.File.Delete(tempPath)
                End If
                Return Nothing
            End If

            Dim convertedFile As String = Path.ChangeExtension(tempPath, ".rnx")

            If Not IO.File.Exists(convertedFile) Then
                If IO.File.Exists(tempPath) Then
                    IO.File.Delete(tempPath)
                End If
                Return Nothing
            End If

            ' Joining with Environment.NewLine normalises line endings and drops any trailing
            ' newline of the converted file.
            Dim convertedText As String = String.Join(Environment.NewLine, IO.File.ReadAllLines(convertedFile))
            IO.File.Delete(convertedFile)

            If IO.File.Exists(tempPath) Then
                IO.File.Delete(tempPath)
            End If

            Return convertedText
        Catch ex As Exception
            Logging.Logger.Error(ex, "Exception occurred while converting compact rinex text to rinex")
            Return Nothing
        End Try
    End Function

End Class
