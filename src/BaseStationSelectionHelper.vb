Imports System.IO

''' <summary>State shared between Base_station_frm.ParseObservationFiles and its worker.</summary>
Public Class BaseStationParseParams
    Public files As String()
    Public rinex As Rinex
    Public nav As Boolean
    Public multipleCRS As Boolean
    Public start As DateTime
    Public [end] As DateTime
    Public minimumObservationInterval As Double
End Class

Public Class BaseStationSelectionHelper
    ''' <summary>
    ''' A file name with one "*" (common start & "*" & common end of the names) that matches exactly
    ''' the given files in their folder, or "" when the files are in several folders or the
    ''' wildcard would also take other files.
    ''' </summary>
    Public Shared Function FindWildcardPattern(files As String()) As String
        Dim folders = files.Select(Function(f) Path.GetDirectoryName(Path.GetFullPath(f))).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If folders.Count <> 1 Then Return ""
        Dim names = files.Select(Function(f) Path.GetFileName(f)).ToList()
        Dim common As Func(Of String, String, String) = Function(a, b) a.Substring(0, Enumerable.Range(0, Math.Min(a.Length, b.Length)).TakeWhile(Function(i) a(i) = b(i)).Count())
        Dim prefix = names.Aggregate(common)
        Dim suffix = StrReverse(names.Select(Function(n) StrReverse(n)).Aggregate(common))
        suffix = suffix.Substring(Math.Max(0, prefix.Length + suffix.Length - names.Min(Function(n) n.Length)))
        Dim matched = Directory.GetFiles(folders(0)).Select(Function(f) Path.GetFileName(f)).
            Where(Function(n) n.Length >= prefix.Length + suffix.Length AndAlso n.StartsWith(prefix, StringComparison.Ordinal) AndAlso n.EndsWith(suffix, StringComparison.Ordinal))
        Return If(matched.OrderBy(Function(n) n).SequenceEqual(names.Distinct().OrderBy(Function(n) n)), prefix & "*" & suffix, "")
    End Function
End Class
