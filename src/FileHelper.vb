Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>File look-ups by regular expression on the file name (case ignored, as on Windows).</summary>
Public Class FileHelper
    Public Shared Function GetFiles(folder As String, pattern As String) As String()
        Return Directory.GetFiles(folder).Where(Function(f) Regex.IsMatch(Path.GetFileName(f), pattern, RegexOptions.IgnoreCase)).
            OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).ToArray()
    End Function

    Public Shared Function FileExists(folder As String, pattern As String) As Boolean
        Return GetFiles(folder, pattern).Length > 0
    End Function

    ''' <summary>The file name without extension and trailing version numbers: "x.1.obs" and "x.0.mrk" give "x".</summary>
    Public Shared Function StripVersionsFromFileName(filePath As String) As String
        Return Regex.Replace(Path.GetFileNameWithoutExtension(filePath), "(\.\d+)+$", "")
    End Function
End Class
