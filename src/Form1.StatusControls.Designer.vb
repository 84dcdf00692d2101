Imports System.Windows.Forms.DataVisualization.Charting

Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label23 As Label
    Friend WithEvents Insert As Button
    Friend WithEvents Label25 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents InfoPanel As CustomPanel
    Friend WithEvents status_lbl As Label
    Friend WithEvents TimeOverlapGraphPanel As CustomPanel
    Friend WithEvents Label11 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents PictureBox4 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents DataOverlapGraph As Chart
    Friend WithEvents cmdtext As TextBox
    Friend WithEvents BaseFilePathLabel As TruncatedLabel
    Friend WithEvents Label7 As Label
    Friend WithEvents DroneLogPathLabel As TruncatedLabel
    Friend WithEvents ppp_ProgressBar As ProgressBar
    Friend WithEvents Label1 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents events_label As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents base_time_labl As Label
    Friend WithEvents ShutterDelay As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents time_label_gps As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents model_label As Label
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents MaskAngle As ComboBox
    Friend WithEvents WebBrowser1 As WebBrowser
    Friend WithEvents ActivationLabel As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents VisualMapControl As MapControl
    Friend WithEvents TroubleshootResultsLinkLabel As LinkLabel
    Friend WithEvents Fixed03StatLabel As Label
    Friend WithEvents FloatStatLabel As Label
    Friend WithEvents AutonomousStatLabel As Label
    Friend WithEvents Fixed15StatLabel As Label
    Friend WithEvents PictureBox5 As PictureBox
    Friend WithEvents InfoLabel As Label
    Friend WithEvents HelpCentreButton As RoundedButton
    Friend WithEvents MissionDurationWarningLabel As Label
    Friend WithEvents ObsIntervalWarningLabel As Label
    Friend WithEvents RenewLicenceLabel As Label
    Friend WithEvents PreferencesButton As RoundedButton
    Friend WithEvents BaselineDistanceLabel As Label
    Friend WithEvents BaselineDistanceDescriptionLabel As TruncatedLabel
    Friend WithEvents BaselineDistanceWarningLabel As Label
    Friend WithEvents UpdateAvailableRoundedButton As RoundedButton
End Class
