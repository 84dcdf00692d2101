''' <summary>
''' Holds a point as three Cartesian coordinates and formats it as "(X, Y, Z)" for display.
''' </summary>
Public Structure PositionXYZ
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("({0}, {1}, {2})", Me.X, Me.Y, Me.Z)
    End Function
End Structure
