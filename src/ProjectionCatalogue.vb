Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Shared lookup for EPSG codes used to decorate projection names and trailing code suffixes
''' when storing projection references. Loads EPSG code data from embedded resources.
''' </summary>
Public Module ProjectionCatalogue

    ' Lazy-loaded EPSG codes dictionary
    Private _codes As Dictionary(Of String, String)

    ''' <summary>
    ''' Gets the EPSG codes dictionary, loading from embedded resource on first access
    ''' </summary>
    Private ReadOnly Property Codes As Dictionary(Of String, String)
        Get
            ' Codes are loaded once, on first use. A missing resource or a failed load leaves an
            ' empty dictionary cached, and names then show without codes for the rest of the run.
            If _codes Is Nothing Then
                _codes = LoadCodes()
            End If
            Return _codes
        End Get
    End Property

    ' Cached regex for stripping code suffixes
    Private ReadOnly SuffixPattern As New Regex(" \[(EPSG|ESRI):\d+\]$", RegexOptions.Compiled)

    ''' <summary>
    ''' Loads EPSG codes from embedded resource file
    ''' </summary>
    Private Function LoadCodes() As Dictionary(Of String, String)
        ' Keys are ordinal, so category and name must match case exactly.
        Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)

        Try
            Using stream = GetType(ProjectionGroup).Assembly.GetManifestResourceStream("PhotoPPK.ProjectionEpsgCodes.txt")
                ' A missing resource is not an error, and the catalogue is simply empty.
                If stream Is Nothing Then Return result

                Using reader = New StreamReader(stream)
                    Do
                        Dim line = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        ' Skip comments and empty lines
                        If line.StartsWith("#") OrElse line.Trim() = "" Then Continue Do

                        Dim parts = line.Split(ControlChars.Tab)
                        ' Only lines with exactly three tab-separated fields count. A repeated key
                        ' keeps the last value.
                        If parts.Length = 3 Then
                            ' Key format: "CategoryKey|ProjectionName" -> Value: "EPSG:32634"
                            result($"{parts(0)}|{parts(1)}") = parts(2)
                        End If
                    Loop
                End Using
            End Using
        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed to load projection authority codes")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Formats display name with EPSG/ESRI code from catalogue if available.
    ''' </summary>
    ''' <param name="categoryKey">Category key (e.g., "UTM_WGS84", "ETRS_2000")</param>
    ''' <param name="name">Projection name (without units)</param>
    ''' <returns>Name with code in brackets if found, otherwise just the name</returns>
    Public Function FormatDisplayName(categoryKey As String, name As String) As String
        Dim codeValue As String = Nothing
        If Codes.TryGetValue($"{categoryKey}|{name}", codeValue) Then
            Return $"{name} [{codeValue}]"
        End If
        Return name
    End Function

    ''' <summary>
    ''' Formats display name with EPSG code.
    ''' </summary>
    ''' <param name="name">Projection name</param>
    ''' <param name="epsgCode">EPSG code number</param>
    ''' <returns>Name with code in brackets</returns>
    Public Function FormatWithCode(name As String, epsgCode As Integer) As String
        Return $"{name} [EPSG:{epsgCode}]"
    End Function

    Public Function IsFeetUnit(unitName As String) As Boolean
        ' Nothing gives False. Any unit name containing "foot" in any case counts, e.g. "US survey
        ' foot".
        Return unitName IsNot Nothing AndAlso unitName.IndexOf("foot", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Public Function StripCodeSuffix(displayName As String) As String
        ' Removes only one trailing " [EPSG:n]" or " [ESRI:n]", undoing FormatDisplayName and
        ' FormatWithCode. For example, "UTM 34N [EPSG:32634]" gives "UTM 34N".
        Return SuffixPattern.Replace(displayName, "")
    End Function

End Module
