' Dialog that edits one PreferencesData and reads or writes it as indented JSON. The shared
' LoadFromFile and SaveToFile do the file work without needing a form. An instance is filled
' through LoadPreferences; the constructor first shows the defaults of a new PreferencesData. Its
' values are read back through the Preferences property, which builds a fresh object from the
' controls on every read. OK and Cancel only set DialogResult, so after ShowDialog the caller
' decides whether to read Preferences.
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Edits the PPK processing preferences (PreferencesData), stored by Form1 as JSON in preferences.json.
''' </summary>
Public Class PreferencesForm
    Inherits Form

    Private ReadOnly filterType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' NumericUpDown starts at Minimum 0, so the mask range is 0 to 90 degrees.
    ''' </summary>
    Private ReadOnly elevationMask As New NumericUpDown With {.Maximum = 90}
    ''' <summary>
    ''' Range 0 to 100 percent.
    ''' </summary>
    Private ReadOnly targetRate As New NumericUpDown With {.Maximum = 100}
    Private ReadOnly gps As New CheckBox With {.Text = "GPS"}
    Private ReadOnly glonass As New CheckBox With {.Text = "GLONASS"}
    Private ReadOnly galileo As New CheckBox With {.Text = "Galileo"}
    Private ReadOnly beidou As New CheckBox With {.Text = "BeiDou"}
    Private ReadOnly qzss As New CheckBox With {.Text = "QZSS"}
    Private ReadOnly multipass As New CheckBox With {.Text = "Multipass processing"}
    Private ReadOnly report As New CheckBox With {.Text = "Save optimisation report"}
    ''' <summary>
    ''' Placed at x 250, right of the label and field column, which ends at 140 + 95 = 235.
    ''' </summary>
    Private ReadOnly snrMask As New SnrMaskControl With {.Location = New Point(250, 12), .Size = New Size(400, 300)}

    Public Shared Function LoadFromFile(path As String) As PreferencesData
        ' A missing file makes File.ReadAllText throw. JSON text "null" yields Nothing.
        Return JsonConvert.DeserializeObject(Of PreferencesData)(File.ReadAllText(path))
    End Function

    Public Shared Sub SaveToFile(p As PreferencesData, path As String)
        ' Overwrites any existing file at path.
        File.WriteAllText(path, JsonConvert.SerializeObject(p, Newtonsoft.Json.Formatting.Indented))
    End Sub

    Public Sub New()
        Text = "Preferences"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(662, 360)
        ' The combo only accepts these three exact strings; see LoadPreferences.
        filterType.Items.AddRange({"Forward", "Backward", "Combined"})
        ' The CType makes the tuple element type (String, Control), so the NumericUpDown rows fit
        ' the same array.
        Dim rows = {("Filter type", CType(filterType, Control)), ("Elevation mask (deg)", elevationMask), ("Target fixed rate (%)", targetRate)}
        For i = 0 To rows.Length - 1
            ' Rows sit 30 px apart: the third row (i = 2) has its field at y 72 and its label 3 px
            ' lower at y 75, so the texts line up.
            Controls.Add(New Label With {.Text = rows(i).Item1, .Location = New Point(12, 15 + i * 30), .AutoSize = True})
            rows(i).Item2.SetBounds(140, 12 + i * 30, 95, 21)
            Controls.Add(rows(i).Item2)
        Next
        Dim boxes = {gps, glonass, galileo, beidou, qzss, multipass, report}
        For i = 0 To boxes.Length - 1
            ' Check boxes start at y 110, below the last field, which ends at 72 + 21 = 93. They
            ' are 26 px apart, so the seventh (i = 6) lands at y 266.
            boxes(i).SetBounds(12, 110 + i * 26, 220, 22)
            Controls.Add(boxes(i))
        Next
        ' A button with a DialogResult closes the modal dialog with that result, with no Click
        ' handler needed.
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(494, 325)}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(575, 325)}
        Controls.AddRange({snrMask, ok, cancel})
        ' Enter acts as OK and Esc as Cancel.
        AcceptButton = ok
        CancelButton = cancel
        ' Shows the defaults of a new PreferencesData until a caller loads stored values.
        LoadPreferences(New PreferencesData())
    End Sub

    Public Sub LoadPreferences(p As PreferencesData)
        ' Matching is exact. A stored value that is not one of the three items leaves nothing
        ' selected, and Preferences then reports an empty FilterType.
        filterType.SelectedItem = p.FilterType
        ' A stored value outside 0 to 90 makes the Value setter throw ArgumentOutOfRangeException,
        ' leaving the controls after this line unchanged.
        elevationMask.Value = CDec(p.ElevationMask)
        targetRate.Value = CDec(p.TargetFixedRate)
        gps.Checked = p.GpsEnabled
        glonass.Checked = p.GlonassEnabled
        galileo.Checked = p.GalileoEnabled
        beidou.Checked = p.BeiDouEnabled
        qzss.Checked = p.QzssEnabled
        multipass.Checked = p.EnableMultipassProcessing
        report.Checked = p.EnableOptimisationReport
        ' Each band's mask travels as a string, in the same form GetSnrValuesAsString gives back.
        snrMask.SetSnrValuesFromStrings(p.SnrMaskL1, p.SnrMaskL2, p.SnrMaskL5)
    End Sub

    ''' <summary>
    ''' The settings as currently shown in the form.
    ''' </summary>
    Public ReadOnly Property Preferences As PreferencesData
        Get
            ' FilterType comes from Text, which is empty when no item is selected.
            Return New PreferencesData With {
                .FilterType = filterType.Text, .ElevationMask = elevationMask.Value, .TargetFixedRate = targetRate.Value,
                .SnrMaskL1 = snrMask.GetSnrValuesAsString(SnrMaskControl.FrequencyBand.L1),
                .SnrMaskL2 = snrMask.GetSnrValuesAsString(SnrMaskControl.FrequencyBand.L2),
                .SnrMaskL5 = snrMask.GetSnrValuesAsString(SnrMaskControl.FrequencyBand.L5),
                .GpsEnabled = gps.Checked, .GlonassEnabled = glonass.Checked, .GalileoEnabled = galileo.Checked,
                .BeiDouEnabled = beidou.Checked, .QzssEnabled = qzss.Checked,
                .EnableMultipassProcessing = multipass.Checked, .EnableOptimisationReport = report.Checked}
        End Get
    End Property
End Class
