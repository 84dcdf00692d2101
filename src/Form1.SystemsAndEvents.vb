' Fills the coordinate-system and geoid pickers, loads marker events into the form's collections
' and grid, finds mission photos, and checks base-station RINEX coverage against each flight.
' InitCoordinateSystems builds the projected groups from DotSpatial's KnownCoordinateSystems, adds
' fixed and custom local systems, and parses transverse Mercator definitions from
' Local_CS\custom.xml into name and proj-string pairs in custom_xml. ProcessEventFile reads a
' marker file and hands the events to PopulateEventCollections, which refills marks_offset,
' eventEpochs, ts_original and the sort grid. Photo lookup goes through photoPaths, with img_path
' as the fallback. ConfirmBaseCoverageForFlights returns False only when the user cancels the
' coverage warning.
Imports System.IO
Imports DotSpatial.Projections

Partial Public Class Form1
    Inherits Form

    'variables to store 0 Epoch and other marks parameters

    ''' Populate the spatial-reference picker with the projected coordinate systems
    ''' and the local coordinate system list.
    Private Sub InitCoordinateSystems()
        Try
            ' The groups are cleared first, so a repeated call rebuilds the picker instead of
            ' appending a second copy of every group.
            Dim groups = Projections_form.Groups
            groups.Clear()

            ' Adds a group holding the formatted names of one DotSpatial category
            ' (e.g. KnownCoordinateSystems.Projected.Africa).
            Dim addCategoryGroup = Sub(groupTitle As String, categoryProp As String, displayNames As IEnumerable(Of String))
                                       ' Each call makes one group named groupTitle and adds it to
                                       ' the shared list straight away, so the order of the calls
                                       ' below is the order in which groups appear.
                                       Dim group As New ProjectionGroup(groupTitle)
                                       For Each n In displayNames
                                           ' FormatDisplayName receives the category name together
                                           ' with each entry, so the same entry name from two
                                           ' categories produces two different display strings.
                                           group.Items.Add(ProjectionCatalogue.FormatDisplayName(categoryProp, n))
                                       Next
                                       groups.Add(group)
                                   End Sub

            addCategoryGroup("Africa", "Africa", KnownCoordinateSystems.Projected.Africa.Names)
            addCategoryGroup("Asia", "Asia", KnownCoordinateSystems.Projected.Asia.Names)

            Dim AustraliaGroup As New ProjectionGroup("Australia")
            ' Zones 48 to 58 are listed, each carrying 7800 plus the zone number as its code, so
            ' zone 55 carries 7855.
            For i As Integer = 48 To 58
                AustraliaGroup.Items.Add(ProjectionCatalogue.FormatWithCode("GDA2020 MGA Zone " & i.ToString, 7800 + i))
            Next
            ' The DotSpatial Australian national grids go into the same group after the eleven
            ' generated zone entries.
            For Each n In KnownCoordinateSystems.Projected.NationalGridsAustralia.Names
                AustraliaGroup.Items.Add(ProjectionCatalogue.FormatDisplayName("NationalGridsAustralia", n))
            Next
            groups.Add(AustraliaGroup)

            addCategoryGroup("Canada", "NationalGridsCanada", KnownCoordinateSystems.Projected.NationalGridsCanada.Names)
            addCategoryGroup("Europe", "Europe", KnownCoordinateSystems.Projected.Europe.Names)
            addCategoryGroup("India", "NationalGridsIndia", KnownCoordinateSystems.Projected.NationalGridsIndia.Names)

            Dim japanGroup As New ProjectionGroup("JGD_2011 Japan")
            ' Zones 1 to 19, each with code 6668 plus the zone number, so zone 1 carries 6669 and
            ' zone 19 carries 6687.
            For Japan_zones As Integer = 1 To 19
                japanGroup.Items.Add(ProjectionCatalogue.FormatWithCode("JapanZone_" & Japan_zones.ToString, 6668 + Japan_zones))
            Next
            groups.Add(japanGroup)

            addCategoryGroup("National Coordinate Systems Worldwide", "NationalGrids", KnownCoordinateSystems.Projected.NationalGrids.Names)
            addCategoryGroup("New Zealand", "NationalGridsNewZealand", KnownCoordinateSystems.Projected.NationalGridsNewZealand.Names)

            Dim northAmerica As New ProjectionGroup("North America")
            ' Unlike addCategoryGroup, this adds to the single northAmerica group, so several
            ' DotSpatial categories end up merged under one heading.
            Dim addNorthAmericaCategory = Sub(categoryProp As String, displayNames As IEnumerable(Of String))
                                              For Each n In displayNames
                                                  northAmerica.Items.Add(ProjectionCatalogue.FormatDisplayName(categoryProp, n))
                                              Next
                                          End Sub

            addNorthAmericaCategory("NorthAmerica", KnownCoordinateSystems.Projected.NorthAmerica.Names)
            addNorthAmericaCategory("Wisconsin", KnownCoordinateSystems.Projected.Wisconsin.Names)
            addNorthAmericaCategory("Nad1983IntlFeet", KnownCoordinateSystems.Projected.Nad1983IntlFeet.Names)
            addNorthAmericaCategory("StatePlaneNad1983Feet", KnownCoordinateSystems.Projected.StatePlaneNad1983Feet.Names)
            addNorthAmericaCategory("StatePlaneNad1983", KnownCoordinateSystems.Projected.StatePlaneNad1983.Names)
            addNorthAmericaCategory("StatePlaneNad1927", KnownCoordinateSystems.Projected.StatePlaneNad1927.Names)

            ' Iowa Regional Coordinate Systems with their EPSG codes in the display name.
            northAmerica.Items.AddRange(IowaRCS.DisplayNamesWithCodes())
            ' Sorting after every category and the Iowa entries are added interleaves all of them
            ' alphabetically; the other groups keep the order their source lists give.
            northAmerica.Items.Sort()
            groups.Add(northAmerica)

            addCategoryGroup("Norway", "NationalGridsNorway", KnownCoordinateSystems.Projected.NationalGridsNorway.Names)
            addCategoryGroup("Polar", "Polar", KnownCoordinateSystems.Projected.Polar.Names)
            addCategoryGroup("South America", "SouthAmerica", KnownCoordinateSystems.Projected.SouthAmerica.Names)
            addCategoryGroup("Sweden", "NationalGridsSweden", KnownCoordinateSystems.Projected.NationalGridsSweden.Names)

            Dim ostn15group As New ProjectionGroup("UK_OSTN2/OSTN15")
            ' Both entries carry the same code 27700 and differ only in their display name.
            ostn15group.Items.Add(ProjectionCatalogue.FormatWithCode("British Ordnance Survey National Grid 2002", 27700))
            ostn15group.Items.Add(ProjectionCatalogue.FormatWithCode("British Ordnance Survey National Grid 2015", 27700))
            groups.Add(ostn15group)

            addCategoryGroup("UTM_NAD1983", "UtmNad1983", KnownCoordinateSystems.Projected.UtmNad1983.Names)
            addCategoryGroup("UTM_WGS1984", "UtmWgs1984", KnownCoordinateSystems.Projected.UtmWgs1984.Names)
            addCategoryGroup("WorldSpheroid", "WorldSpheroid", KnownCoordinateSystems.Projected.WorldSpheroid.Names)

            ' Rebuilt once after every group is in place, so the picker's tree is built from the
            ' complete set of groups.
            Projections_form.RebuildTree("")

            With CS_form
                'here we add variants of coordinate systems that not defined in DotSpatial Projected Class
                .local_cslist.Items.Add("AGD84/AMG Zone50 Higgins")
                ' These fixed entries are added before the custom file is read, so they stay
                ' listed even when the file is absent or fails to parse.
                .local_cslist.Items.Add("AGD84/AMG Zone51 Higgins")
                .local_cslist.Items.Add("AGD84/AMG Zone52 Higgins")
                .local_cslist.Items.Add("AGD84/AMG Zone53 Higgins")
                .local_cslist.Items.Add("AGD84/AMG Zone54 Higgins")
                .local_cslist.Items.Add("AGD84/AMG Zone55 Higgins")
                .local_cslist.Items.Add("AGD84/AMG Zone56 Higgins")

                .local_cslist.Items.Add("BW66 BHP_Zone49 North")
                .local_cslist.Items.Add("BW66 BHP_Zone50 North")
                .local_cslist.Items.Add("BW66 BHP_Zone51 North")
                .local_cslist.Items.Add("BW66 BHP_Zone52 North")
                .local_cslist.Items.Add("BW66 BHP_Zone53 North")
                .local_cslist.Items.Add("BW66 BHP_Zone54 North")
                .local_cslist.Items.Add("BW66 BHP_Zone55 North")
                .local_cslist.Items.Add("BW66 BHP_Zone56 North")

                .local_cslist.Items.Add("BW66 BHP_Zone49 South")
                .local_cslist.Items.Add("BW66 BHP_Zone50 South")
                .local_cslist.Items.Add("BW66 BHP_Zone51 South")
                .local_cslist.Items.Add("BW66 BHP_Zone52 South")
                .local_cslist.Items.Add("BW66 BHP_Zone53 South")
                .local_cslist.Items.Add("BW66 BHP_Zone54 South")
                .local_cslist.Items.Add("BW66 BHP_Zone55 South")
                .local_cslist.Items.Add("BW66 BHP_Zone56 South")

                .local_cslist.Items.Add("NAD 83 / Barron County Wisconsin (FTUS)")
                .local_cslist.Items.Add("Wisconsin County Coordinate System (WCCS Feet)")
                .local_cslist.Items.Add("Belgian Lambert 72")

                ' add custom local coordinate systems from Local_CS\custom.xml file
                Try
                    ' Scale defaults to "1", so a projection block with no Scale element gets a
                    ' scale factor of 1; it is reset to this after each emitted projection.
                    Dim k As String = "1" ' Scale factor on central meridian
                    Dim type As String = ""
                    Dim East As String = ""
                    Dim North As String = ""
                    Dim name As String = ""
                    Dim lon As String
                    Dim cm As Double
                    Dim lt As Double

                    ' The custom file is optional; when it is missing only the fixed local entries
                    ' appear in the list.
                    If (My.Computer.FileSystem.FileExists(Application.StartupPath & "\Local_CS\custom.xml")) Then
                        ' The file is scanned line by line rather than parsed as XML, so each
                        ' element must sit on its own line. After tags become commas, index 2 of
                        ' the split is the element text, as in "<Type>TMERC</Type>" giving
                        ' ",Type,TMERC,/Type," and then "TMERC".
                        For Each line As String In IO.File.ReadAllLines(Application.StartupPath & "\Local_CS\custom.xml")
                            If line.Contains("<Type>") Then    ' we seek for only transverse mercator cs
                                line = line.Replace("<", ",")
                                line = line.Replace("<", ",")
                                line = line.Replace(">", ",")
                                line = line.Replace(">", ",")
                                type = line.Split(",")(2)
                                ' Only the rest of this one line is skipped. Because type keeps
                                ' the non-TMERC value, the closing Projection tag at the end of
                                ' that block emits nothing.
                                If Not (type = "TMERC") Then
                                    Continue For
                                End If
                            End If
                            If line.Contains("<Name>") Then
                                name = line.Replace("<Name>", "")
                                line = line.Replace("<", ",")
                                line = line.Replace("<", ",")
                                line = line.Replace(">", ",")
                                line = line.Replace(">", ",")
                                name = line.Split(",")(2)
                            End If
                            ' The central meridian is stored as packed degrees, minutes and
                            ' seconds. Dividing by 10000 leaves the degrees in the whole part and
                            ' the minutes and seconds digits in the fraction.
                            If line.Contains("Lon0") Or line.Contains("Central Meridian") Then
                                line = line.Replace("<", ",")
                                line = line.Replace("<", ",")
                                line = line.Replace(">", ",")
                                line = line.Replace(">", ",")
                                lon = line.Split(",")(2)
                                ' Double.Parse follows the current culture, so the dot is swapped
                                ' for the local decimal character first; with a comma culture,
                                ' "1173015.5" becomes "1173015,5".
                                If Not decimal_char = "." Then
                                    lon = lon.Replace(".", decimal_char)
                                End If
                                cm = Double.Parse(lon)
                                cm = cm / 10000
                                Dim neg As Boolean = cm < 0
                                cm = Math.Abs(cm)
                                ' Worked case: 1173015.5 gives cm 117.30155, fraction 0.30155, ff
                                ' 3015.5 after rounding (which absorbs float error such as
                                ' 3015.4999), minutes "30", seconds 15 plus 0.5, so cm = 117 +
                                ' 30/60 + 15.5/3600 ≈ 117.504306.
                                Dim ff As Double = cm - Int(cm)
                                If Not ff = 0 Then
                                    ff *= 10000
                                    ff = Math.Round(ff, 2, MidpointRounding.AwayFromZero)
                                    Dim gg As Double = ff - Int(ff)
                                    Dim hh = Int(ff).ToString("0000")
                                    ' The whole part is written as four digits, so minutes below 10,
                                    ' as with 530, become "0530" and the first two characters stay
                                    ' the minutes.
                                    If hh.Length = 3 Then
                                        hh = "0" & hh
                                    End If
                                    Dim ss As String = hh.Substring(0, 2)
                                    Dim tmp As String = hh.Substring(2, 2)
                                    Double.Parse(ss)
                                    Dim nn As Double = Double.Parse(tmp)
                                    nn += gg
                                    cm = Int(cm) + CDbl(ss) / 60 + nn / 3600
                                End If
                                ' The decoding works on the absolute value and the sign is put
                                ' back here, so -1173015.5 gives about -117.504306.
                                If neg Then cm = -cm
                            End If
                            If line.Contains("Scale") Then
                                line = line.Replace("<", ",")
                                line = line.Replace("<", ",")
                                line = line.Replace(">", ",")
                                line = line.Replace(">", ",")
                                k = line.Split(",")(2)
                                If Not decimal_char = "." Then
                                    k = k.Replace(".", decimal_char)
                                End If
                            End If
                            ' The latitude of origin uses the same packed degrees, minutes and
                            ' seconds decoding as the central meridian above.
                            If line.Contains("Lat0") Then
                                line = line.Replace("<", ",")
                                line = line.Replace("<", ",")
                                line = line.Replace(">", ",")
                                line = line.Replace(">", ",")
                                line = line.Split(",")(2)
                                If Not decimal_char = "." Then
                                    line = line.Replace(".", decimal_char)
                                End If
                                lt = Double.Parse(line)
                                lt = lt / 10000
                                Dim neg As Boolean = lt < 0
                                lt = Math.Abs(lt)
                                Dim ff As Double = lt - Int(lt)
                                If Not ff = 0 Then
                                    ff *= 10000
                                    ff = Math.Round(ff, 2, MidpointRounding.AwayFromZero)
                                    Dim gg As Double = ff - Int(ff)
                                    Dim hh = Int(ff).ToString("0000")
                                    If hh.Length = 3 Then
                                        hh = "0" & hh
                                    End If
                                    Dim ss As String = hh.Substring(0, 2)
                                    Dim tmp As String = hh.Substring(2, 2)
                                    Double.Parse(ss)
                                    Dim nn As Double = Double.Parse(tmp)
                                    nn += gg
                                    lt = Int(lt) + CDbl(ss) / 60 + nn / 3600
                                End If
                                If neg Then lt = -lt
                            End If
                            ' False easting and false northing are kept as the raw element text
                            ' and placed in the proj string unchanged.
                            If line.Contains("East0") Then
                                line = line.Replace("<", ",")
                                line = line.Replace("<", ",")
                                line = line.Replace(">", ",")
                                line = line.Replace(">", ",")
                                East = line.Split(",")(2)
                            End If
                            If line.Contains("North0") Then
                                line = line.Replace("<", ",")
                                line = line.Replace("<", ",")
                                line = line.Replace(">", ",")
                                line = line.Replace(">", ",")
                                North = line.Split(",")(2)
                            End If
                            ' The decoded angles are formatted in the current culture and then
                            ' turned back to dot decimals, because the proj string below expects
                            ' "." as the separator.
                            Dim s_cm As String = cm.ToString
                            Dim s_lt As String = lt.ToString
                            If Not decimal_char = "." Then
                                s_cm = s_cm.Replace(decimal_char, ".")
                                s_lt = s_lt.Replace(decimal_char, ".")
                            End If
                            ' A projection is emitted only at its closing tag and only when its
                            ' Type was TMERC; the string always uses the GRS80 ellipsoid with a
                            ' zero seven-parameter towgs84 shift.
                            If line.Contains("</Projection>") And type = "TMERC" Then
                                Dim proj = "+proj=tmerc +lat_0=" & s_lt & " +lon_0=" & s_cm & " +k=" & k & " +x_0=" & East & " +y_0=" & North & " +ellps=GRS80 +towgs84=0,0,0,0,0,0,0 +units=m +no_defs"
                                ' custom_xml holds alternating entries: a name at each even index
                                ' and its proj string at the next odd index.
                                custom_xml.Add(name)    ' add name of cs
                                custom_xml.Add(proj)
                                k = "1"
                                type = ""
                            End If
                        Next
                        ' update local list in CS form
                        For i As Integer = 0 To custom_xml.Count - 1 Step 2
                            CS_form.local_cslist.Items.Add(custom_xml.Item(i))
                        Next
                    End If
                Catch ex As Exception
                    ' A failure in the custom file is logged and swallowed, so the entries already
                    ' added remain and the base-station setup below still runs.
                    Logging.Logger.Error(ex, "Failed to load custom coordinate systems")
                End Try
                ' A non-geographic choice means grid coordinates, so decimal and DMS entry on the
                ' base-station form are disabled and its two labels switch to Northing and
                ' Easting.
                Custom_CS = Not CS_form.geographic_radio.Checked
                Base_station_frm.dd.Enabled = Not Custom_CS
                Base_station_frm.DMS.Enabled = Not Custom_CS
                If Custom_CS Then
                    Base_station_frm.Label11.Text = "Northing"
                    Base_station_frm.Label10.Text = "Easting"
                Else
                    Base_station_frm.Label11.Text = "Latitude"
                    Base_station_frm.Label10.Text = "Longitude"
                End If
            End With

            ' Grid-shift files are loaded from the grids folder under the startup path; a failure
            ' here falls to the outer handler and is only logged.
            DotSpatial.Projections.GridShift.InitializeExternalGrids(Application.StartupPath & "\grids", True)
        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed to initialise coordinate systems")
        End Try
    End Sub

    ''' Populate geoid models for orthometric height correction.
    Private Sub InitGeoids()
        ' The top-level node indices used below depend on this order of adds: index 0 is the
        ' ellipsoid-only choice with no children, and inserting a new top-level node shifts every
        ' later index.
        geoid_form.geoid_list.Nodes.Add("No Geoid Model - Use Ellipsoid")
        geoid_form.geoid_list.Nodes.Add("Global Geoid Models")
        geoid_form.geoid_list.Nodes(1).Nodes.Add("EGM96")
        geoid_form.geoid_list.Nodes(1).Nodes.Add("EGM2008")
        geoid_form.geoid_list.Nodes.Add("Australian Geoid Models")
        geoid_form.geoid_list.Nodes(2).Nodes.Add("AusGeoid09")
        geoid_form.geoid_list.Nodes(2).Nodes.Add("AusGeoid98")
        geoid_form.geoid_list.Nodes(2).Nodes.Add("AusGeoid2020")
        geoid_form.geoid_list.Nodes.Add("Canadian Geoid Models")
        geoid_form.geoid_list.Nodes(3).Nodes.Add("HTv2-1997")
        geoid_form.geoid_list.Nodes(3).Nodes.Add("HTv2-2002")
        geoid_form.geoid_list.Nodes(3).Nodes.Add("HTv2-2010")
        geoid_form.geoid_list.Nodes.Add("Japanese Geoid Models")
        geoid_form.geoid_list.Nodes(4).Nodes.Add("GSIGEO2011")
        geoid_form.geoid_list.Nodes.Add("New Zealand Geoid Models")
        geoid_form.geoid_list.Nodes(5).Nodes.Add("NZ2009")
        geoid_form.geoid_list.Nodes(5).Nodes.Add("NZ2016")
        geoid_form.geoid_list.Nodes(5).Nodes.Add("NZAuk16")
        geoid_form.geoid_list.Nodes.Add("North American Geoid Models")
        geoid_form.geoid_list.Nodes(6).Nodes.Add("Geoid99")
        geoid_form.geoid_list.Nodes(6).Nodes.Add("Geoid03")
        geoid_form.geoid_list.Nodes(6).Nodes.Add("Geoid09")
        geoid_form.geoid_list.Nodes(6).Nodes.Add("Geoid12a")
        geoid_form.geoid_list.Nodes(6).Nodes.Add("Geoid12b")
        geoid_form.geoid_list.Nodes(6).Nodes.Add("Geoid18")
        geoid_form.geoid_list.Nodes.Add("Norway Geoid Models")
        geoid_form.geoid_list.Nodes(7).Nodes.Add("NN2000")
        geoid_form.geoid_list.Nodes.Add("Swedish Geoid Models")
        geoid_form.geoid_list.Nodes(8).Nodes.Add("RH2000")
        geoid_form.geoid_list.Nodes.Add("UK Geoid Models")
        geoid_form.geoid_list.Nodes(9).Nodes.Add("OSGM15")

    End Sub

    ''' Parses the given event file, then stores the resulting event objects.
    Private Sub ProcessEventFile(eventFile As String, Optional setCountLabel As Boolean = True)
        ' mrk_file is set only after ReadMarkerEvents returns, so a read that throws leaves the
        ' previous file name and collections in place.
        Dim events = ReadMarkerEvents(eventFile, False)
        mrk_file = eventFile
        PopulateEventCollections(events, setCountLabel)
    End Sub

    ''' Stores parsed event data.
    Private Sub PopulateEventCollections(events As List(Of EventData), Optional setCountLabel As Boolean = True)

        ' Clear previous data
        marks_offset.Clear()
        ' All three collections are cleared before the count check, so an empty event list leaves
        ' no data from a previous file behind.
        eventEpochs.Clear()
        ts_original.Clear()

        If events.Count > 0 Then
            ' The first event supplies the reference position, GPS week, seconds of week and first
            ' mark time.
            Dim firstEvent = events.First
            djI_lat = firstEvent.Latitude
            dji_long = firstEvent.Longitude
            gpsWeek = firstEvent.GetGpsWeek
            gpsSecondsOfWeek = firstEvent.GetGpsSecondsOfWeek
            firstMarkTime = firstEvent.UtcTime
            For Each e In events
                ' Each entry is a seven-element Object array in the order north, east and vertical
                ' offset, latitude, longitude, height and reference; code reading marks_offset
                ' depends on this order.
                marks_offset.Add(New Object() {e.AntennaOffsetNorth, e.AntennaOffsetEast, e.AntennaOffsetVertical, e.Latitude, e.Longitude, e.Height, e.Reference})
            Next
            'This datatable will work nullref errors
            Dim events_dt As New DataTable
            ' The grid columns hold the GPS time in seconds followed by the three offsets,
            ' latitude, longitude and height; time comes first and the reference is left out,
            ' unlike marks_offset.
            events_dt.Columns.Add("C1", GetType(Double))
            events_dt.Columns.Add("C2", GetType(Double))
            events_dt.Columns.Add("C3", GetType(Double))
            events_dt.Columns.Add("C4", GetType(Double))
            events_dt.Columns.Add("C5", GetType(Double))
            events_dt.Columns.Add("C6", GetType(Double))
            events_dt.Columns.Add("C7", GetType(Double))
            ' The grid is detached before the table is filled and attached again once all rows are
            ' in.
            geotg_form.SortGridView.DataSource = Nothing

            For Each e In events
                events_dt.Rows.Add(e.GpsTimeInSeconds, e.AntennaOffsetNorth, e.AntennaOffsetEast, e.AntennaOffsetVertical, e.Latitude, e.Longitude, e.Height)
            Next

            geotg_form.SortGridView.DataSource = events_dt
            geotg_form.SortGridView.Update()

            ' Populate timespan series
            ts_original = New ArrayList(events.Select(Function(et) et.GpsTimeInSeconds).ToArray)
            eventEpochs = events.Select(Function(et) et.GpsTimeInSeconds).ToList()

        Else
            ' With no events only the reference latitude and longitude are zeroed; GPS week,
            ' seconds of week, first mark time and the grid keep their earlier values.
            djI_lat = 0
            dji_long = 0
        End If

        ' Callers can pass False to leave the event count label unchanged.
        If setCountLabel Then
            events_label.Text = events.Count.ToString()
        End If
    End Sub

    ''' <summary>
    ''' A name found among discovered photos returns its recorded full path; any other name is
    ''' joined to img_path, so "a.jpg" becomes img_path\a.jpg even when that file does not exist.
    ''' </summary>
    Public Function ResolvePhotoPath(name As String) As String
        Dim fullPath As String = Nothing
        If photoPaths.TryGetValue(name, fullPath) Then
            Return fullPath
        End If
        Return Path.Combine(img_path, name)
    End Function

    ''' Distinct folders of the discovered photos, or the image folder when no
    ''' photo paths are known.
    Public ReadOnly Property PhotoFolders As List(Of String)
        Get
            ' Folders are compared ignoring case, so C:\M\F1 and c:\m\f1 count as one entry.
            Dim folders = photoPaths.Values.Select(Function(p) Path.GetDirectoryName(p)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()

            ' img_path is used only when no photo paths are known; if it is also empty, the list
            ' comes back empty.
            If folders.Count = 0 AndAlso Not String.IsNullOrEmpty(img_path) Then
                folders.Add(img_path)
            End If

            Return folders
        End Get
    End Property
    Private Function CollectMissionPhotos(folder As String) As FileInfo()
        ' Multi-flight sets search every subfolder, while a single flight looks only in the given
        ' folder.
        Dim scanOption As SearchOption = If(flightSet.IsMultiFlight, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
        Dim dir As New DirectoryInfo(folder)
        For Each ext In {"*.jpg", "*.jpeg", "*.tif"}
            ' Names are lowercased before the Like match, so "IMG.JPG" matches "*.jpg"; "*.tif"
            ' does not match ".tiff" names. The first extension that finds any file is the only
            ' one returned, so a folder with both JPEG and TIFF files yields only the JPEGs.
            Dim matches = dir.GetFiles("*", scanOption).Where(Function(f) f.Name.ToLower() Like ext AndAlso Not IsExcludedPhotoFolder(f.DirectoryName)).ToArray()
            If matches.Length > 0 Then
                Return matches
            End If
        Next
        ' No matching files gives an empty array rather than Nothing.
        Return New FileInfo() {}
    End Function

    ''' Support/artifact folders are ignored during photo discovery.
    Private Shared Function IsExcludedPhotoFolder(directoryPath As String) As Boolean
        ' Every path segment is compared ignoring case, so any file under a "_processing" or
        ' "thumbs" folder at any depth is excluded, while "processing" without the underscore is
        ' kept.
        Dim segments = directoryPath.Split(Path.DirectorySeparatorChar)
        Return segments.Any(Function(p) p.Equals("_processing", StringComparison.OrdinalIgnoreCase) OrElse p.Equals("Thumbs", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' Compares the base station RINEX time span with each flight's capture time
    ''' and warns if any flight is not fully covered.
    Private Function ConfirmBaseCoverageForFlights() As Boolean
        Try
            Dim rinexFiles As String() = Nothing
            ' A multi-file list takes precedence; a single path is used only when it has no
            ' wildcard, and with neither the check is skipped by returning True.
            If base_rinex_files IsNot Nothing AndAlso base_rinex_files.Length > 0 Then
                rinexFiles = base_rinex_files
            ElseIf Not String.IsNullOrEmpty(base_rinex) AndAlso Not base_rinex.Contains("*") Then
                rinexFiles = New String() {base_rinex}
            Else
                Return True
            End If

            Dim al1 As New Rinex()
            Dim rinexDays = New List(Of DateTime())()
            For Each rinexFile In rinexFiles
                Dim tmp_rinex_path As String
                ' Paths that no longer exist are skipped silently instead of failing the whole
                ' check.
                If File.Exists(rinexFile) Then
                    tmp_rinex_path = rinexFile
                    Dim rd = RunWithSpinnerPump(Function() al1.Read(tmp_rinex_path, base_only:=1))
                    If rd IsNot Nothing AndAlso rd.RinexInfo IsNot Nothing Then
                        Dim rStart = rd.RinexInfo.UtcStartTime
                        Dim rEnd = rd.RinexInfo.UtcEndTime
                        ' A file whose start or end time is DateTime.MinValue adds no span; if no
                        ' span remains, the check passes.
                        If rStart <> DateTime.MinValue AndAlso rEnd <> DateTime.MinValue Then
                            rinexDays.Add(New DateTime() {rStart, rEnd})
                        End If
                    End If
                End If
            Next

            If rinexDays.Count = 0 Then Return True

            Dim problem_flights As New List(Of String)()
            For Each flight In flightSet.Flights
                Dim flightDurationSec = (flight.EndTime - flight.StartTime).TotalSeconds
                ' A flight whose end is not after its start is skipped and never reported.
                If flightDurationSec <= 0 Then Continue For

                Dim covered As Double = 0
                For Each dr In rinexDays
                    ' Coverage is the sum of each RINEX span clipped to the flight window; a span
                    ' fully outside the flight adds nothing.
                    Dim overlapStart As Date = If(dr(0) > flight.StartTime, dr(0), flight.StartTime)
                    Dim overlapEnd As Date = If(dr(1) < flight.EndTime, dr(1), flight.EndTime)
                    If overlapEnd > overlapStart Then
                        covered += (overlapEnd - overlapStart).TotalSeconds
                    End If
                Next

                If covered <= 0 Then
                    problem_flights.Add($"  {flight.Label}: no base station data during this flight")
                ElseIf covered < flightDurationSec - 30 Then
                    Dim pct As Double = covered / flightDurationSec
                    problem_flights.Add($"  {flight.Label}: base station data covers only {pct:P0} of the flight")
                End If
            Next

            If problem_flights.Count = 0 Then
                Return True
            End If

            ' OK returns True so processing continues; Cancel returns False.
            Return MessageBox.Show("The base station data does not cover every flight:" & vbCrLf & vbCrLf & String.Join(vbCrLf, problem_flights) & vbCrLf & vbCrLf & "Flights without base station coverage cannot be corrected and will produce low accuracy results." & vbCrLf & vbCrLf & "Click OK to process anyway, or Cancel to review the base station data.", "Base Station Coverage", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = DialogResult.OK

        Catch ex As Exception
            ' Any failure while checking is logged as a warning and treated as a pass, so
            ' processing is never blocked by the check itself.
            Logging.Logger.Warn(ex, "Per-flight base coverage check failed - continuing without it")
            Return True
        End Try
    End Function

End Class
