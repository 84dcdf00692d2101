Imports System.ComponentModel

''' <summary>
''' Description supplies display text. The implicit values are 0, 1 and 2.
''' </summary>
Public Enum DatumFormat
    <Description("ECEF")> EarthCenteredEarthFixed
    <Description("Geographic")> Geographic
    <Description("Cartesian")> Cartesian
End Enum
