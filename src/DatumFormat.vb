Imports System.ComponentModel

''' <summary>
''' Description supplies display text. The implicit values are 0 and 1.
''' </summary>
Public Enum DatumFormat
    <Description("ECEF")> EarthCenteredEarthFixed
    <Description("Geographic")> Geographic
End Enum
