' Stand-in for RNXCMP's CRX2RNX (Hatanaka decompression; served by no package registry here), copied to bin/crx2rnx.exe.
' "crx2rnx [-f] [-s] file" restores Compact RINEX 1.0/3.0 to RINEX 2/3 beside it: name.crx -> name.rnx, name.yyd -> name.yyo;
' with no file it is the filter that RTKLIB runs for a .yyd or .crx input: crx2rnx < in.yyd > out.yyo.
' It always overwrites. Exit code 0 on success, 1 on error.
Imports System.IO
Imports System.Text

Module Program
    ' One observable (or the receiver clock): an arc of differences of the given order, values in the file's last-digit units.
    Private Class Arc
        Public Order As Integer = -1, ArcOrder As Integer = -1
        Private ReadOnly y(5) As Long
        ' "n&value" starts an arc of order n; a plain number is the next difference of the running arc.
        Public Function Apply(field As String) As Long
            Dim amp = field.IndexOf("&"c)
            If amp > 0 Then
                ArcOrder = CInt(field.Substring(0, amp))
                Order = -1
                field = field.Substring(amp + 1)
            ElseIf ArcOrder < 0 Then
                Throw New InvalidDataException("data arc is not initialised")
            End If
            If Order < ArcOrder Then Order += 1
            y(Order) = Long.Parse(field)
            For i = Order - 1 To 0 Step -1
                y(i) += y(i + 1)
            Next
            Return y(0)
        End Function
    End Class

    Private crxVersion, rnxVersion As Integer
    Private ntype As Integer
    Private ReadOnly ntypeGnss As New Dictionary(Of Char, Integer)

    Function Main(args As String()) As Integer
        Dim input = args.FirstOrDefault(Function(a) Not a.StartsWith("-")), output As String = Nothing
        If input IsNot Nothing Then
            Dim ext = Path.GetExtension(input)
            If ext.Length <> 4 OrElse Not (ext.ToLower() = ".crx" OrElse Char.ToLower(ext(3)) = "d"c) Then
                Console.Error.WriteLine("Usage: crx2rnx [-f] file.crx|file.yyd, or crx2rnx < in > out")
                Return 1
            End If
            output = input.Substring(0, input.Length - 3) & If(ext.ToLower() = ".crx", If(ext = ".CRX", "RNX", "rnx"), ext.Substring(1, 2) & If(ext(3) = "D"c, "O", "o"))
        End If
        Try
            Using reader = If(input Is Nothing, New StreamReader(Console.OpenStandardInput()), New StreamReader(input)),
                  writer = If(output Is Nothing, New StreamWriter(Console.OpenStandardOutput()), New StreamWriter(output))
                Restore(reader, writer)
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine($"ERROR : {If(input, "standard input")}: {ex.Message}")
            Return 1
        End Try
    End Function

    Private Function Repair(old As String, diff As String) As String
        Dim s As New StringBuilder(old)
        For i = 0 To diff.Length - 1
            Dim c = If(diff(i) = "&"c, " "c, diff(i))
            If i >= s.Length Then
                s.Append(c)
            ElseIf diff(i) <> " "c Then
                s(i) = c
            End If
        Next
        Return s.ToString()
    End Function

    Private Function Fixed(v As Long, decimals As Integer) As String
        Dim scale = CLng(10 ^ decimals), a = Math.Abs(v)
        Return If(v < 0, "-", "") & (a \ scale).ToString() & "." & (a Mod scale).ToString(New String("0"c, decimals))
    End Function

    Private Sub ReadTypes(line As String)
        Dim label = If(line.Length > 60, line.Substring(60), "")
        If label.StartsWith("# / TYPES OF OBSERV") AndAlso line(5) <> " "c Then ntype = CInt(line.Substring(0, 6))
        If label.StartsWith("SYS / # / OBS TYPES") AndAlso line(0) <> " "c Then ntypeGnss(line(0)) = CInt(line.Substring(3, 3))
    End Sub

    Private Function NextLine(reader As StreamReader) As String
        Dim line = reader.ReadLine()
        If line Is Nothing Then Throw New InvalidDataException("the file is truncated")
        Return line
    End Function

    Private Sub Restore(reader As StreamReader, writer As StreamWriter)
        Dim line = NextLine(reader)
        If Not (line.StartsWith("1.0") OrElse line.StartsWith("3.0")) OrElse Not line.Substring(60).StartsWith("CRINEX VERS") Then Throw New InvalidDataException("not a Compact RINEX 1.0/3.0 file")
        crxVersion = CInt(line.Substring(0, 1))
        NextLine(reader)
        Do
            line = NextLine(reader).TrimEnd()
            If rnxVersion = 0 Then rnxVersion = CInt(line.Substring(5, 1))
            ReadTypes(line)
            writer.WriteLine(line)
        Loop Until line.Length > 60 AndAlso line.Substring(60).StartsWith("END OF HEADER")

        Dim v2 = rnxVersion = 2
        Dim top = If(v2, "&"c, ">"c), flagPos = If(v2, 28, 31), nsatPos = If(v2, 29, 32), satPos = If(v2, 32, 41)
        Dim epoch = "", sats As New List(Of String), clock As New Arc()
        Dim arcs As New Dictionary(Of String, Arc()), flags As New Dictionary(Of String, String)
        Do
            line = reader.ReadLine()
            If line Is Nothing Then Exit Do
            If crxVersion = 3 AndAlso line.StartsWith("&") Then Continue Do
            If line.StartsWith(top) Then
                line = If(v2, " ", ">") & line.Substring(1)
                If line.Length > flagPos AndAlso "01".IndexOf(line(flagPos)) < 0 Then
                    ' Event record: the epoch line and its n special records are kept as they are.
                    writer.WriteLine(line.TrimEnd())
                    For i = 1 To If(line.TrimEnd().Length > 29, CInt("0" & line.Substring(nsatPos, 3).Trim()), 0)
                        Dim record = NextLine(reader).TrimEnd()
                        ReadTypes(record)
                        writer.WriteLine(record)
                    Next
                    Continue Do
                End If
                epoch = ""
                sats.Clear()
            End If
            epoch = Repair(epoch, line).TrimEnd()
            Dim nsat = CInt(epoch.Substring(nsatPos, 3))
            Dim epochSats = Enumerable.Range(0, nsat).Select(Function(i) epoch.Substring(satPos + 3 * i, 3)).ToList()
            Dim clockLine = NextLine(reader)
            Dim out As New StringBuilder()
            If clockLine = "" Then
                out.AppendLine(If(v2, Left(epoch, 68), Left(epoch, 41).TrimEnd()))
            Else
                out.AppendLine(If(v2, Left(epoch, 68).PadRight(68) & Fixed(clock.Apply(clockLine), 9).PadLeft(12), Left(epoch, 41).PadRight(41) & Fixed(clock.Apply(clockLine), 12).PadLeft(15)))
            End If
            ' RINEX 2 lists 12 satellites a line.
            For i = 68 To If(v2, satPos + 3 * nsat - 1, 0) Step 36
                out.AppendLine(New String(" "c, 32) & Mid(epoch, i + 1, 36))
            Next
            For Each sat In epochSats
                Dim n = If(v2, ntype, ntypeGnss(sat(0)))
                If Not sats.Contains(sat) Then
                    arcs(sat) = Enumerable.Range(0, n).Select(Function(k) New Arc()).ToArray()
                    flags(sat) = ""
                End If
                ' Data line: n space-separated fields (empty = no observation), then the differenced LLI/SSI flags.
                Dim data = NextLine(reader), fields As New List(Of String), pos = 0
                While fields.Count < n
                    Dim gap = If(pos < data.Length, data.IndexOf(" "c, pos), -1)
                    fields.Add(If(pos >= data.Length, "", If(gap < 0, data.Substring(pos), data.Substring(pos, gap - pos))))
                    pos = If(gap < 0, data.Length, gap + 1)
                End While
                Dim flag = Repair(flags(sat), If(pos < data.Length, data.Substring(pos), "")).PadRight(2 * n).ToCharArray()
                Dim record As New StringBuilder(If(v2, "", sat))
                For j = 0 To n - 1
                    If fields(j) = "" Then
                        arcs(sat)(j).ArcOrder = -1
                        If crxVersion = 1 Then flag(2 * j) = " "c : flag(2 * j + 1) = " "c
                        record.Append(New String(" "c, 14))
                    Else
                        record.Append(Fixed(arcs(sat)(j).Apply(fields(j)), 3).PadLeft(14))
                    End If
                    record.Append(flag(2 * j)).Append(flag(2 * j + 1))
                    If j = n - 1 OrElse (v2 AndAlso j Mod 5 = 4) Then
                        out.AppendLine(record.ToString().TrimEnd())
                        record.Clear()
                    End If
                Next
                flags(sat) = New String(flag)
            Next
            writer.Write(out.ToString())
            sats = epochSats
        Loop
    End Sub
End Module
