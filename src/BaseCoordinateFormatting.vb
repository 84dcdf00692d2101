''' <summary>
''' Formats coordinates as fixed-point text with a set number of decimal places: eight for
''' geographic values and three for projected values, and heights always use the projected count.
''' For example, FormatHorizontal(12.3456, True) builds the format "F3" and returns "12.346". The
''' decimal separator comes from the current culture.
''' </summary>
Public Class BaseCoordinateFormatting

    Public Const GeographicDecimalPlaces As Integer = 8

    Public Const ProjectedDecimalPlaces As Integer = 3

    Public Shared Function HorizontalDecimalPlaces(isProjected As Boolean) As Integer
        Return If(isProjected, ProjectedDecimalPlaces, GeographicDecimalPlaces)
    End Function

    Public Shared Function FormatHorizontal(value As Double, isProjected As Boolean) As String
        Return value.ToString($"F{HorizontalDecimalPlaces(isProjected)}")
    End Function

    Public Shared Function FormatHeight(value As Double) As String
        Return value.ToString($"F{ProjectedDecimalPlaces}")
    End Function
End Class
