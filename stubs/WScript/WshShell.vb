' Stand-in for the Windows Script Host's WScript.Shell COM object (not Microsoft's): Mono's CreateObject finds a class by
' its ProgId in the assemblies beside the program. Run splits the command line by Windows rules, turns "\" into "/"
' and starts the program (found on PATH) directly; a .bat file's lines are run in turn.
Imports System.Runtime.InteropServices
Imports System.Text

<ProgId("WScript.Shell")>
Public Class WshShell
    Public Function Run(command As String, Optional windowStyle As Integer = 1, Optional waitOnReturn As Boolean = False) As Integer
        Dim args As New List(Of String), cur As New StringBuilder(), quoted = False, has = False
        For Each c In command & " "
            If c = """"c Then
                quoted = Not quoted : has = True
            ElseIf c = " "c AndAlso Not quoted Then
                If has Then args.Add(cur.ToString().Replace("\"c, "/"c))
                cur.Clear() : has = False
            Else
                cur.Append(c) : has = True
            End If
        Next
        If args(0).EndsWith(".bat", StringComparison.OrdinalIgnoreCase) Then ' a batch file: its command lines in turn, as cmd runs them
            Dim code = 0
            For Each line In IO.File.ReadAllLines(args(0)).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("chcp"))
                Try
                    code = Run(line.Replace("%%", "%"), windowStyle, True)
                Catch ex As ComponentModel.Win32Exception
                    code = 9009 ' cmd's exit code for a program it cannot find
                End Try
            Next
            Return code
        End If
        Dim p = Process.Start(New ProcessStartInfo(args(0), String.Join(" ", args.Skip(1).Select(Function(a) "'" & a.Replace("'", "'\''") & "'"))) With {.UseShellExecute = False, .CreateNoWindow = windowStyle = 0})
        If Not waitOnReturn Then Return 0
        p.WaitForExit()
        Return p.ExitCode
    End Function
End Class
