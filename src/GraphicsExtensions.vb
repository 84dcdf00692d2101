' Builds rounded-rectangle outlines as GraphicsPath objects and fills or strokes them on a
' Graphics. Both drawing helpers get their path from BuildRoundedPath and dispose it through Using
' after a single call, whereas direct callers of BuildRoundedPath own the returned path and must
' dispose it.
Imports System.Drawing.Drawing2D

''' <summary>
''' Helpers on System.Drawing.Graphics for drawing with rounded corners
''' </summary>
Public Module GraphicsExtensions

    ''' <summary>
    ''' Fills a rectangle with rounded corners.
    ''' </summary>
    Public Sub FillRoundedRectangle(ByVal g As Graphics, ByVal brush As Brush,
                                     ByVal x As Int32, ByVal y As Int32,
                                     ByVal width As Int32, ByVal height As Int32,
                                     ByVal radius As Int32)
        Using path As GraphicsPath = BuildRoundedPath(x, y, width, height, radius)
            g.FillPath(brush, path)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a rectangle outline with rounded corners.
    ''' </summary>
    Public Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal pen As Pen,
                                     ByVal x As Int32, ByVal y As Int32,
                                     ByVal width As Int32, ByVal height As Int32,
                                     ByVal radius As Int32)
        Using path As GraphicsPath = BuildRoundedPath(x, y, width, height, radius)
            g.DrawPath(pen, path)
        End Using
    End Sub

    Public Function BuildRoundedPath(ByVal x As Int32, ByVal y As Int32,
                                      ByVal width As Int32, ByVal height As Int32,
                                      ByVal radius As Int32) As GraphicsPath
        Dim path As New GraphicsPath()
        ' Each corner arc sits in a square whose side is the diameter.
        Dim d As Int32 = radius * 2
        ' A radius of zero yields a plain square-cornered rectangle.
        If d = 0 Then
            path.AddRectangle(New Rectangle(x, y, width, height))
            Return path
        End If
        ' Arcs run clockwise from the top-left, and GDI+ joins consecutive arcs with straight
        ' edges; for x=0, y=0, width 100, height 40 and radius 8, the corner squares start at
        ' (0,0), (84,0), (84,24) and (0,24).
        path.AddArc(x, y, d, d, 180, 90)
        path.AddArc(x + width - d, y, d, d, 270, 90)
        path.AddArc(x + width - d, y + height - d, d, d, 0, 90)
        path.AddArc(x, y + height - d, d, d, 90, 90)
        ' Closing the figure adds the final left edge back to the first arc.
        path.CloseFigure()
        Return path
    End Function

End Module
