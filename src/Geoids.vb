Imports System.Globalization
Imports System.IO

''' <summary>
''' Layout of a geoid grid as stored in Geoids\name\name_1.dat, name_2.dat ... (200,000 lines each):
''' lines "longitude,latitude,N", column by column from the north-west corner, Rows lines per
''' longitude step of Res degrees.
''' </summary>
Public Class GeoidInfo
    Public Property Name As String
    Public Property NoDataValue As Double?
    Public Property Res As Double
    Public Property Rows As Integer
    Public Property WestMostLongitude As Double
    Public Property EastMostLongitude As Double
    Public Property NorthMostLatitude As Double
End Class

Public Module Geoids
    Private ReadOnly Cache As New Dictionary(Of String, GeoidInfo)

    ''' <summary>
    ''' Reads the layout of an extracted model from its grid files, once per model. Nothing when the
    ''' model has no grid files. Undulations lie within ±110 m, so a value below -999 in the first
    ''' file is taken as the no-data value.
    ''' </summary>
    Public Function FindGeoid(name As String) As GeoidInfo
        SyncLock Cache
            If Cache.ContainsKey(name) Then Return Cache(name)
            Dim files = Enumerable.Range(1, 999).Select(Function(i) Path.Combine("Geoids", name, $"{name}_{i}.dat")).TakeWhile(AddressOf File.Exists).ToList()
            If files.Count = 0 Then Return Nothing
            Dim first = File.ReadLines(files(0)).Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split(","c).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()).ToList()
            Dim info As New GeoidInfo With {
                .Name = name,
                .WestMostLongitude = first(0)(0),
                .NorthMostLatitude = first(0)(1),
                .Res = Math.Abs(first(1)(1) - first(0)(1)),
                .Rows = first.TakeWhile(Function(p) p(0) = first(0)(0)).Count(),
                .EastMostLongitude = Double.Parse(File.ReadLines(files.Last()).Last(Function(l) l.Trim() <> "").Split(","c)(0), CultureInfo.InvariantCulture)}
            Dim noData = first.FirstOrDefault(Function(p) p(2) < -999)
            If noData IsNot Nothing Then info.NoDataValue = noData(2)
            Cache(name) = info
            Return info
        End SyncLock
    End Function
End Module
