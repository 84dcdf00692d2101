' Declares the shared and per-instance state of the main Windows Forms window, along with a Win32
' message import. Shared fields hold values common to every Form1 instance, such as projection,
' geoid, leap seconds and session identifiers. Instance fields hold per-window processing state,
' such as rover coordinates, file paths, event epochs and camera data. Shared values persist
' across form instances until code reassigns them.
Imports PhotoPPK.Utilities
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression

Imports DotSpatial.Projections
Imports MathNet.Numerics
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NLog
Imports PhotoPPK.GraphHelper
Imports PhotoPPK.IMF_Parser
Imports PhotoPPK.ITRF
Imports PhotoPPK.TransformationFromNED_to_ITRFtoGCS
Imports PhotoPPK.User_Interface
Imports RestSharp
Imports System.Net.Mail
Imports System.Web
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    'PUBLIC 
    Public rover_cords As ArrayList
    Public server As String
    Public productId As Long
    ''' <summary>
    ''' Unlike productId and isUS beside it, credit is Shared, so one value serves every Form1
    ''' instance and can be read as Form1.credit without a form reference.
    ''' </summary>
    Public Shared credit As Boolean
    Public isUS As Boolean
    Public make As String
    Public model As String

    'SET THE TIME IN WHICH ZALDELIN STARTED RUNNING
    Private startDate As Date

    Private backward_process_finished As Boolean
    Private forward_process_finished As Boolean
    Private extractedForwardCameraCoordinates As DataTable

    Private lastDialogCloseTime As Date
    ''' <summary>
    ''' These are fixed column positions 4 to 7 of a table, and they are consecutive, so inserting
    ''' or reordering columns at or before position 7 means updating each constant.
    ''' </summary>
    Private Const sigmaColumnIndex As Integer = 4
    Private Const standardDeviationColumnIndex As Integer = 5
    Private Const triggerIntervalColumnIndex As Integer = 6
    Private Const localTriggerTimeColumnIndex As Integer = 7

    'DJI VARS
    Public rover_ecef As ArrayList
    Public img_path As String
    Public folder_path As String
    Public nav_rinex As String
    Public rinexNavFiles() As String
    Public us_cors As Boolean
    Public base_rinex As String
    Public base_rinex_files() As String
    Public Shared djI_lat As Double
    Public Shared dji_long As Double


    Public Shared gps_week As Double
    Public Shared gps_year As Double
    Public Shared gps_time As Double
    Private email_sent As Boolean
    Public coords_geo As ArrayList
    Public dj As Boolean
    Public startnumber As Integer
    ''' <summary>
    ''' Under one As clause, all three names are typed String; the same rule makes froll, fpitch and
    ''' fyaw all Double, and x_lev, y_lev, rh and gh all Double.
    ''' </summary>
    Public CY, CX, CH As String
    Public Shared Projection As String
    Public Shared local_projection As String
    Public Shared UTM_zone As Integer

    Public isdji_missing As Boolean
    Public fetchedCors As Boolean

    'MICASENSE VARIABLES
    Public eventEpochs As List(Of Double)
    Public flightSet As FlightSet
    Public flightReportLines As List(Of String)
    Public event_velocities As List(Of Double())
    Public photoEventIndex As List(Of Integer)
    Public msSiblings As Dictionary(Of String, List(Of String))
    Public msExifData As Dictionary(Of String, String())
    Public photoPaths As Dictionary(Of String, String)

#End Region

    Dim wimages As ArrayList
    Dim mismatch As Boolean


    Public froll, fpitch, fyaw As Double
    Dim interp As Boolean


    Dim delta As Double


    Dim tolerance As Double


    Dim sline As Integer


    Dim mrk_file As String, prjs As String


    Dim ts_original As ArrayList
    Dim psi As ProcessStartInfo


    Dim cmd As Process


    Dim long_hdr As Double


    Dim lat_hdr As Double


    Dim ht_hdr As Double

    Public t_start As DateTime
    Public t_end As DateTime

    Public obsInterval As Double

    Dim con As String
    Dim processing_type As String


    Dim sender_tab_index As Integer

    Dim img_dist As ArrayList


    ''' <summary>
    ''' All four names are typed Object, so member access on them is late-bound.
    ''' </summary>
    Dim X_L_G, X_G_L, Z_G_L, Z_L_G As Object


    Dim xshift As Double, yshift As Double


    Dim ht_avg As Double

    Dim lcs_proj As String

    'DECIMAL CHARACTER SETTINGS FROM CLIENT COMPUTER
    Public decimal_char As String

    Public Shared geoid_lines() As String

    Public geo_cnt As Integer


    Public geoid_0 As Double
    'lower bound of the geoid file in the first column
    Dim nPrevLineIndex As Integer


    Public Shared x_lev, y_lev, rh, gh As Double


    Public cors_dir As String


    Public cors_path As String


    Dim verify_star As Boolean


    Public Shared fn1 As String
    Public Shared fn2 As String
    Public Shared fn3 As String
    Public Shared fn4 As String
    Public Shared fn5 As String
    Public Shared fn6 As String

    Private week0 As Double

    Public Shared firstMarkTime As DateTime

    Public marks_offset As ArrayList
    Dim maxTrialUsage As Integer
    Dim maxTrialDays As Integer
    Public trialDaysRemaining As Integer

    Dim geoidCount As Integer

    Dim geoid0 As Double
    'lower bound of the geoid file in the first column
    Public installedVersion As String

    ''' <summary>
    ''' The regex has two alternatives: a name ending in .mrk, or exactly imagelog.json because of
    ''' the ^ and $ anchors. For example, flight.mrk and imagelog.json match while old_imagelog.json
    ''' does not, and matching is case-sensitive unless the caller adds RegexOptions.IgnoreCase.
    ''' </summary>
    Friend Const MarkerFilePattern As String = "(.*\.mrk$)|(^imagelog\.json$)"


    Public Shared partnersDemo As Boolean

    Dim failedProcessCounter As Integer
    Dim gpsWeek As Integer
    Dim gpsSecondsOfWeek As Double

    Dim isDJIM4 As Object

    Public preferences As PreferencesData
    Public freeflyCS As Dictionary(Of String, String())
    Public updateResult As UpdateCheckResult
    Public useUSSpelling As Boolean

    ''' <summary>
    ''' This imports Win32 SendMessage through P/Invoke, and SetLastError lets callers read a
    ''' failure code with Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Shared initialisers run once, when the type is first used. These defaults, such as empty
    ''' strings, Ellipsoid names, trial True and leap_sec 0.0, hold only until code assigns the
    ''' fields, and they carry over to later forms.
    ''' </summary>
    Public Shared token As String = ""
    Public Shared projectName As String = ""
    Public Shared jobID As String = ""
    Public Shared folderID As String = ""
    Public Shared Custom_CS As Boolean = False
    ''' <summary>
    ''' The ArrayList is created once and shared, so items added through any form are visible to all
    ''' of them.
    ''' </summary>
    Public Shared photo_ori As New ArrayList()
    Public Shared geoid_name As String = "Ellipsoid"
    Public Shared projections As New ProjectionInfo()
    Public Shared is_feet As Boolean = False
    Public Shared leap_sec As Double = 0.0
    Public Shared cnt As Integer = 0
    Public Shared base_cs As Boolean = False
    Public Shared is_geotagged As Boolean = False
    Public Shared dat_name As String = "Ellipsoid"
    Public Shared custom_xml As New ArrayList()
    Public Shared OSTN02 As Boolean = False
    Public Shared OSTN15 As Boolean = False
    Public Shared trial As Boolean = True
    ''' <summary>
    ''' This twelve-hour span is Shared ReadOnly, so it cannot be reassigned after type
    ''' initialisation.
    ''' </summary>
    Private Shared ReadOnly MissionWindow As TimeSpan = TimeSpan.FromHours(12.0)

    ''' <summary>
    ''' This container holds designer-created components, which the standard WinForms pattern
    ''' disposes together with the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

End Class
