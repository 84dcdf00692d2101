''' <summary>
''' Dialog that lists candidate flights with checkboxes and reports the choice through DialogResult:
''' OK means process the ticked flights together, No means keep only the imported flight. List items
''' are added in the same order as the candidates, so a checked index maps straight back to its
''' candidate in SelectedLogFiles. The buttons and the Enter and Escape keys only set DialogResult,
''' which closes the form when it is shown with ShowDialog; the caller then reads SelectedLogFiles.
''' </summary>
Public Class MultiFlightPrompt
    Inherits Form

    Private ReadOnly _candidateList As CheckedListBox
    Private ReadOnly _candidates As List(Of FlightCandidate)

    Public Class FlightCandidate
        Public Property LogFile As String
        Public Property FolderName As String
        Public Property EventCount As Integer
        Public Property FlightTime As Date?
        Public Property FlightTimeUtc As Date?
        Public Property PreSelected As Boolean
        ''' <summary>
        ''' Only picks which folder is named in the explanation text.
        ''' </summary>
        Public Property IsUserSelection As Boolean
    End Class

    Public ReadOnly Property SelectedLogFiles As List(Of String)
        Get
            ' Indices come back in list order, which matches the candidate order; OK with nothing
            ' ticked gives an empty list.
            Return _candidateList.CheckedIndices.Cast(Of Integer)().Select(Function(i) _candidates(i).LogFile).ToList()
        End Get
    End Property

    Public Sub New(candidates As List(Of FlightCandidate))
        _candidates = candidates

        Text = "Multi-Flight Mission"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(620, 372)

        ' Falls back to the first candidate when none is marked as the user's; an empty candidate
        ' list throws here.
        Dim clickedFolder = If(_candidates.FirstOrDefault(Function(c) c.IsUserSelection), _candidates(0)).FolderName

        Dim intro As New Label With {
            .Text = "Other flights were found next to the flight you imported that look like parts of the same mission.",
            .Location = New Point(12, 12),
            .Size = New Size(596, 16)
        }
        Controls.Add(intro)

        Dim explanation As New Label With {
            .Text = $"Tick the flights to include, then click ""Process Flights Together"" to process them as one mission " &
                    $"(each flight is optimised individually). Or click ""Just This Flight"" to ignore the others and continue with {clickedFolder} only.",
            .Location = New Point(12, 36),
            .Size = New Size(596, 46)
        }
        Controls.Add(explanation)

        ' CheckOnClick ticks a row on the first click; IntegralHeight off keeps the exact
        ' 210-pixel height.
        _candidateList = New CheckedListBox With {
            .Location = New Point(12, 84),
            .Size = New Size(596, 210),
            .CheckOnClick = True,
            .IntegralHeight = False,
            .HorizontalScrollbar = True
        }

        For Each c In _candidates
            Dim timeText = If(c.FlightTime.HasValue, c.FlightTime.Value.ToString("yyyy-MM-dd HH:mm"), "time unknown")
            Dim itemText = $"{c.FolderName}   |   {timeText}   |   {c.EventCount} events   |   {System.IO.Path.GetFileName(c.LogFile)}"
            ' PreSelected sets the initial tick of each row.
            _candidateList.Items.Add(itemText, c.PreSelected)
        Next
        Controls.Add(_candidateList)

        Dim btnTogether As New RoundedButton With {
            .Text = "Process Flights Together",
            .BackColor = Color.FromArgb(243, 122, 47),
            .BorderColor = Color.Black,
            .BorderRadius = 5,
            .BorderSize = 0,
            .Font = New Font("Segoe UI", 9.0!),
            .ForeColor = Color.White,
            .Cursor = Cursors.Hand,
            .Location = New Point(250, 317),
            .Size = New Size(220, 32)
        }
        AddHandler btnTogether.Click, AddressOf btnTogether_Clicked
        Controls.Add(btnTogether)

        Dim btnSingle As New RoundedButton With {
            .Text = "Just This Flight",
            .BackColor = Color.Gray,
            .BorderColor = Color.Black,
            .BorderRadius = 5,
            .BorderSize = 0,
            .Font = New Font("Segoe UI", 9.0!),
            .ForeColor = Color.White,
            .Cursor = Cursors.Hand,
            .Location = New Point(482, 317),
            .Size = New Size(126, 32)
        }
        AddHandler btnSingle.Click, AddressOf btnSingle_Clicked
        Controls.Add(btnSingle)

        ' KeyPreview lets the form see Enter and Escape before the focused control does.
        KeyPreview = True
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Enter gives OK and Escape gives No, matching the two buttons; closing from the title bar
        ' gives Cancel instead.
        If e.KeyCode = Keys.Enter Then
            DialogResult = DialogResult.OK
        ElseIf e.KeyCode = Keys.Escape Then
            DialogResult = DialogResult.No
        End If
    End Sub

    Private Sub btnTogether_Clicked()
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnSingle_Clicked()
        DialogResult = DialogResult.No
    End Sub


End Class
