' Builds a scrollable Help Centre window showing licence status, software update status, resource
' links, log export and a collapsible third-party acknowledgements list. The constructor derives
' licence fields once, builds the UI, and, if no update result is on hand, starts a background
' check. When the check finishes, the whole scroll panel is thrown away and rebuilt from the
' stored state, keeping the scroll offset. Each Add*Card helper takes a top y and returns the y
' below what it added. BuildContent chains these and uses the final y as the scrollable height.
' The nested controls draw the rounded cards, hover cards and flat buttons.
Imports System.IO
Imports System.IO.Compression

Public Class HelpForm
    Inherits Form

    ' Off the UI thread so the form still shows in a "Checking for updates…"
    ' state while the check runs.
    Private _updateResult As UpdateCheckResult
    Private _updateState As UpdateCheckState
    ''' <summary>
    ''' Drives which variant AddUpdateCard draws. Checking shows a spinner message, Ready shows
    ''' either up to date or the changelog, and Failed shows a "Check Again" button.
    ''' AwaitUpdateCheck starts at Failed and only moves to Ready when the check task wins the race
    ''' against the timeout.
    ''' </summary>
    Private Enum UpdateCheckState
        Checking = 0
        Ready = 1
        Failed = 2
    End Enum

    ' -- Inputs (captured at construction) ---------------------------------
    ' Stored so RebuildContent can be invoked after the update check completes
    ' on the UI thread without re-deriving the licence/trial info each time.
    Private ReadOnly _currentVersion As Version
    ''' <summary>
    ''' Kept so HandleActivate's result and the eligibility rules can be computed without re-reading
    ''' licence storage. The constructor has already derived everything the cards display from it.
    ''' </summary>
    Private ReadOnly _licence As Licence

    ' -- Scroll container --------------------------------------------------
    ' The entire Help Centre is wrapped in a single panel with AutoScroll so
    ' all sections are reachable via the scroll wheel. The scrollbar is only
    ' rendered when content overflows, so it is invisible for most users.
    ' The panel is stored as a field so the content can be rebuilt.
    Private _scroll As Panel

    ' -- Attributions collapse state ---------------------------------------
    ' Keeps the expanded/collapsed state across RebuildContent() calls.
    Private _attributionsExpanded As Boolean

    ' -- Update check timeout and links ------------------------------------
    Private Const CheckTimeoutMs As Integer = 15000
    ''' <summary>
    ''' Fallback target for DownloadUrlFor when a version carries no usable absolute http/https
    ''' link. It also serves as the base for the "?v=" query.
    ''' </summary>
    Private Const DownloadUrl As String = "https://cdn.vendor.example/ppk-uav/download.html"

    ' -- Layout metrics ----------------------------------------------------
    Const HPad As Integer = 20
    ''' <summary>
    ''' Also reused as a general 40-pixel offset. Card widths are client width minus 40, which with
    ''' Left = HPad (20) leaves a 20-pixel margin on each side. It also sets the key-label left edge
    ''' in AddInfoRow and the gap above the renew button.
    ''' </summary>
    Const FooterBottomPad As Integer = 40
    Private Const ManualUrl As String = "https://cdn.vendor.example/ppk-uav/SoftwareManual-3.0.pdf"
    Private Const FaqUrl As String = "https://vendor.example/help/"
    Private Const ContactUrl As String = "https://vendor.example/contact/"

    ' -- Cached licence state --------------------------------------------
    Private ReadOnly _isTrial As Boolean
    ''' <summary>
    ''' The licence fields below are written only in the constructor. With no licence, or an expiry
    ''' string that fails to parse, they keep their defaults: False, DateTime.MinValue and 0.
    ''' AddLicenceCard then hides the expiry row and the renewal block.
    ''' </summary>
    Private ReadOnly _isPerpetualLimited As Boolean
    Private ReadOnly _licenceExpired As Boolean
    Private ReadOnly _licenceExpiringSoon As Boolean
    Private ReadOnly _expiryDate As DateTime
    Private ReadOnly _daysUntilExpiry As Integer
    Private ReadOnly _licenceTypeLabel As String
    Private ReadOnly _serialNumber As String
    Private ReadOnly _trialDaysRemaining As Integer
    ' Which update packages this licence is entitled to. Drives the update
    ' card's recommendation — download vs. pay for the 12-month extension,
    ' whether to offer a download at all, and copy tweaks for trials and
    ' limited (12-month) perpetual licences.
    Private ReadOnly _eligibility As UpdateEligibility

    ' ── Colour palette ────────────────────────────────────────────────────
    Private Shared ReadOnly ColBg                As Color = Color.FromArgb(245, 246, 250)
    ''' <summary>
    ''' ColBg is the page behind the cards and ColSurface the card interior. Labels inside cards set
    ''' BackColor to ColSurface explicitly so they blend with the painted card. RoundedCard and
    ''' ModernButton clear to the outer or parent colour so their rounded corners match what lies
    ''' behind them.
    ''' </summary>
    Private Shared ReadOnly ColSurface           As Color = Color.White
    Private Shared ReadOnly ColAccent            As Color = Color.FromArgb(243, 122, 47)
    Private Shared ReadOnly ColAccentDark        As Color = Color.FromArgb(200, 95, 25)
    Private Shared ReadOnly ColSuccess           As Color = Color.FromArgb(16, 124, 16)
    Private Shared ReadOnly ColWarning           As Color = Color.FromArgb(196, 130, 0)
    Private Shared ReadOnly ColDanger            As Color = Color.FromArgb(196, 43, 28)
    Private Shared ReadOnly ColText              As Color = Color.FromArgb(30, 30, 30)
    Private Shared ReadOnly ColMuted             As Color = Color.FromArgb(110, 110, 120)
    Private Shared ReadOnly ColBorder            As Color = Color.FromArgb(220, 222, 228)
    Private Shared ReadOnly ColCardHover         As Color = Color.FromArgb(235, 243, 255)

    ''' <summary>
    ''' Shared fonts are created once for all instances and reused by every rebuild. Controls point
    ''' at these objects rather than each owning a font.
    ''' </summary>
    Private Shared ReadOnly FntHeading       As New Font("Segoe UI", 13.0F, FontStyle.Bold)
    Private Shared ReadOnly FntSubHeading    As New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)
    Private Shared ReadOnly FntBody          As New Font("Segoe UI", 9.0F)
    Private Shared ReadOnly FntBodySmall     As New Font("Segoe UI", 8.0F)
    Private Shared ReadOnly FntBodySmallLink As New Font("Segoe UI", 8.0F, FontStyle.Underline)
    Private Shared ReadOnly FntVersion       As New Font("Segoe UI", 8.5F, FontStyle.Bold)
    Private Shared ReadOnly FntValue         As New Font("Segoe UI", 8.5F)
    Private Shared ReadOnly FntSectionLabel  As New Font("Segoe UI", 7.5F, FontStyle.Bold)
    Private Shared ReadOnly FntButton        As New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
    Private Shared ReadOnly FntChangelogVersion As New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
    Private Shared ReadOnly FntChangelogTag   As New Font("Segoe UI Semibold", 8.0F, FontStyle.Bold)
    Private Shared ReadOnly FntIcon9  As New Font("Segoe MDL2 Assets", 9.0F)
    Private Shared ReadOnly FntIcon11 As New Font("Segoe MDL2 Assets", 11.0F)
    Private Shared ReadOnly FntIcon13 As New Font("Segoe MDL2 Assets", 13.0F)
    Private Shared ReadOnly FntIcon14 As New Font("Segoe MDL2 Assets", 14.0F)

    ' ── Constructor ───────────────────────────────────────────────────────
    ' When no update result is available yet, the form checks for updates in
    ' the background and rebuilds itself once the check completes.

    Public Sub New(updateResult As UpdateCheckResult, currentVersion As Version, licence As Licence, Optional trialDaysRemaining As Integer = -1)
        ' A caller-supplied result is used directly. Otherwise UpdateChecker.CompletedResult() is
        ' consulted, and the form enters the Checking state only if that also yields Nothing.
        _updateResult = If(updateResult, UpdateChecker.CompletedResult())
        _updateState = If(_updateResult Is Nothing, UpdateCheckState.Checking, UpdateCheckState.Ready)
        _currentVersion = currentVersion
        _licence = licence
        _trialDaysRemaining = trialDaysRemaining

        ' Missing licence data is treated as a trial. No serial or expiry is set, so the trial
        ' branch of AddLicenceCard is the only one drawn.
        If licence Is Nothing OrElse licence.data Is Nothing Then
            _isTrial = True
            _licenceTypeLabel = "Trial"
        Else
            _isTrial = False
            _serialNumber = licence.data.serialNumber
            ' IIf evaluates both arguments and returns Object, hence the CStr. The spelling choice
            ' follows the global Form1.useUSSpelling flag.
            Dim licenceWord = CStr(IIf(Form1.useUSSpelling, "License", "Licence"))
            ' Type codes map to display labels: 3 and 4 are perpetual, 4 adds the 12-month support
            ' window, and 2 is demo. Any other value, including 1, is labelled as a trial.
            Select Case licence.data.licenceType
                Case 3 : _licenceTypeLabel = $"Perpetual {licenceWord}"
                Case 4 : _licenceTypeLabel = $"Perpetual {licenceWord} (includes 12 months of support and updates)"
                Case 2 : _licenceTypeLabel = $"Demo {licenceWord}"
                Case Else : _licenceTypeLabel = $"Trial {licenceWord}"
            End Select

            ' Only type 4 gets the "Support && Updates" caption and the extension prompt in the
            ' licence card.
            _isPerpetualLimited = (licence.data.licenceType = 4)

            ' The expected format is an ISO-style UTC stamp with milliseconds and a trailing Z,
            ' for example 2030-01-31T00:00:00.000Z. A string in any other shape throws in
            ' ParseExact. The empty Catch then leaves all expiry fields at their defaults, so no
            ' expiry is shown.
            If Not String.IsNullOrWhiteSpace(licence.data.expiryDate) Then
                Try
                    _expiryDate = DateTime.ParseExact(
                        licence.data.expiryDate,
                        "yyyy-MM-ddTHH:mm:ss.fffZ",
                        System.Globalization.CultureInfo.InvariantCulture,
                        Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)
                    ' CInt rounds to the nearest whole number, with ties going to even. For
                    ' example, 29.6 remaining days gives 30, which still counts as expiring soon
                    ' because the test is <= 30. After expiry the value goes negative, but it is
                    ' then shown only in the "expired" wording, which does not display the number.
                    _daysUntilExpiry = CInt((_expiryDate - DateTime.UtcNow).TotalDays)
                    _licenceExpired = (DateTime.UtcNow >= _expiryDate)
                    ' Expiring soon and expired are mutually exclusive. Expired is tested against
                    ' the exact instant, while the 30-day window uses the rounded day count.
                    _licenceExpiringSoon = Not _licenceExpired AndAlso _daysUntilExpiry <= 30
                Catch
                End Try
            End If
        End If

        ' Derived after the licence fields are resolved; a null licence
        ' correctly produces "not entitled" for everything.
        _eligibility = UpdateEligibility.ForLicence(licence, DateTime.UtcNow)

        ' BuildUI runs first so the form already shows the Checking layout. AwaitUpdateCheck then
        ' yields at its first Await and later replaces that layout.
        BuildUI()
        If _updateState = UpdateCheckState.Checking Then AwaitUpdateCheck()
    End Sub

    ' ── Background update check ──────────────────────────────────────────

    ''' <summary>
    ''' Runs the update check with a timeout and rebuilds the content with the
    ''' outcome, unless the form has been closed in the meantime.
    ''' </summary>
    Private Async Sub AwaitUpdateCheck()
        ' Defaults mean that a timeout or exception both end in Failed with no result. Only a
        ' check that finishes inside the timeout sets Ready.
        Dim result As UpdateCheckResult = Nothing
        Dim state As UpdateCheckState = UpdateCheckState.Failed
        Try
            Dim checker = New UpdateChecker(Me, Form1.productId)
            Dim checkTask = checker.GetResultAsync()
            ' This races the check against a 15000 ms delay. If the delay wins, the check task is
            ' left running and its eventual result is ignored.
            Dim finished As Task = Await Task.WhenAny(New Task() {checkTask, Task.Delay(CheckTimeoutMs)})
            If finished Is checkTask Then
                ' Awaiting the already-completed task surfaces any exception it stored, which the
                ' Catch below turns into the Failed state.
                result = Await checkTask
                state = UpdateCheckState.Ready
            End If
        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed to check for updates from the Help Centre")
        End Try

        ' The continuation resumes on the UI thread through the WinForms synchronization context.
        ' The form may have been closed while waiting, so state is applied and the panel rebuilt
        ' only if it is still alive.
        If Not IsDisposed AndAlso Not Disposing Then
            _updateResult = result
            _updateState = state
            SafeRebuildContent()
        End If
    End Sub

    ''' <summary>
    ''' Re-queries for updates even if the form was previously initialised in
    ''' the Ready or Failed state. Called from the Help Centre's "Check again"
    ''' button, so the user gets a refreshed status without closing and
    ''' re-opening the form.
    ''' </summary>
    Private Sub RetryUpdateCheck()
        ' Clearing the result and setting Checking before the rebuild makes the card show the
        ' "Checking for Updates…" state immediately. The new background check then replaces it.
        _updateResult = Nothing
        _updateState = UpdateCheckState.Checking
        SafeRebuildContent()
        ' This is an Async Sub, so the call returns at its first Await and the retry handler does
        ' not block the UI.
        AwaitUpdateCheck()
    End Sub

    ''' <summary>
    ''' Wrapper that swallows any unexpected exception during a UI rebuild.
    ''' This is used by the async background-check callback, which runs off
    ''' the original caller's stack; a rare disposal race (e.g. the form
    ''' closed mid-rebuild) should not propagate further.
    ''' </summary>
    Private Sub SafeRebuildContent()
        Try
            RebuildContent()
        Catch ex As Exception
            Logging.Logger.Error(ex, "Failed to refresh the Help Centre after the update check")
        End Try
    End Sub

    ''' <summary>
    ''' Set up the form and build the scrollable content.
    ''' </summary>
    Private Sub BuildUI()
        ' IIf returns Object, so CStr is needed for the title. The content itself is built
        ' separately by BuildContent, which RebuildContent re-runs without re-applying these form
        ' settings.
        Me.Icon          = My.Resources.favicon_1
        Me.Text          = CStr(IIf(Form1.useUSSpelling, "Help Center", "Help Centre"))
        Me.Size          = New Size(680, 760)
        Me.MinimumSize   = New Size(560, 580)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor     = ColBg
        Me.Font          = FntBody
        Me.FormBorderStyle = FormBorderStyle.Sizable

        BuildContent()
    End Sub

    ''' <summary>
    ''' Throw away all child controls and re-run the scrollable-container
    ''' construction. Preserves the current scroll position so pulling the
    ''' update result in a rebuild does not yank the view to the top.
    ''' </summary>
    Private Sub RebuildContent()
        ' AutoScrollPosition reads back as negative offsets but must be assigned positive ones. A
        ' view scrolled 300 pixels down reads (0, -300), is stored as (0, 300), and is restored by
        ' the assignment at the end.
        Dim previousScroll As Point = Point.Empty
        If _scroll IsNot Nothing Then
            previousScroll = New Point(-_scroll.AutoScrollPosition.X, -_scroll.AutoScrollPosition.Y)
        End If
        Me.SuspendLayout()
        If _scroll IsNot Nothing Then
            ' Disposing the old panel also disposes every card beneath it. The Resize handlers the
            ' cards attached to that panel go with it, so handlers do not pile up across rebuilds.
            Me.Controls.Remove(_scroll)
            _scroll.Dispose()
        End If
        Me.ResumeLayout(True)
        BuildContent()
        ' This runs after BuildContent has set AutoScrollMinSize. Without that extent the restored
        ' offset would be clamped to zero.
        _scroll.AutoScrollPosition = previousScroll
    End Sub

    ''' <summary>
    ''' Build the scroll container and populate it with cards.
    ''' </summary>
    Private Sub BuildContent()
        ' Dock Fill makes the panel track the form size. The cards size themselves from its
        ' ClientSize and re-fit through its Resize event.
        Dim scroll As Panel = New Panel With {
            .Dock       = DockStyle.Fill,
            .AutoScroll = True,
            .Padding    = New Padding(0)
        }
        Me.Controls.Add(scroll)

        _scroll = scroll

        ' Every helper returns the y just below what it added, so sections are stacked by adding
        ' fixed gaps between calls. Reordering calls here reorders the page.
        Dim y As Integer = 16
        y = AddLicenceCard(scroll, y)
        y = y + 14
        y = AddSectionLabel(scroll, y, "Software Updates")
        y = y + 8
        y = AddUpdateCard(scroll, y)
        y = y + 14
        y = AddSectionLabel(scroll, y, "Resources")
        y = y + 8
        y = AddResourceCard(scroll, y, ChrW(&HE736), "User Manual",
            "Full documentation covering installation, processing workflow, advanced settings and best practices.",
            ManualUrl, "Open PDF")
        y = y + 8
        y = AddResourceCard(scroll, y, ChrW(&HE9CE), "FAQs",
            "Browse frequently asked questions and find solutions to common issues.",
            FaqUrl, "Open FAQs")
        y = y + 8
        y = AddResourceCard(scroll, y, ChrW(&HE8F9), "Experiencing an Issue?",
            "We’re here to help. First, check the user manual to see if your question is covered. If you still need assistance, please reach out and include your software version, a detailed description of the issue, steps to reproduce it, and any relevant screenshots.",
            ContactUrl, "Contact Us", True)
        y = y + 8
        y = AddActionCard(scroll, y, ChrW(&HED25), "Export Log File",
            "Save a compressed copy of the application log to share with our support team when reporting an issue.",
            "Save Log…", AddressOf HandleExportLog)

        y = y + 16
        ' The footer returns a different bottom depending on whether the acknowledgements are
        ' expanded. Its toggle later rewrites AutoScrollMinSize using the same bottom plus
        ' FooterBottomPad as the line below.
        y = AddAttributionsFooter(scroll, y)
        y = y + FooterBottomPad

        ' AutoScrollMinSize governs the panel's scrollable extent. For a plain
        ' Panel (unlike Form) this is the only property needed — setting it to
        ' the total content height both tells the panel it is scrollable and
        ' configures the thumb proportion in one step.
        scroll.AutoScrollMinSize = New Size(0, y)
    End Sub

    ' ── Licence card ─────────────────────────────────────────────────────
    '
    ' A rounded card with a coloured status strip.

    Private Function AddLicenceCard(parent As Panel, y As Integer) As Integer
        ' Strip colour priority is trial (muted), then expired (danger), then expiring within 30
        ' days (warning), otherwise success. The same colour tints the header icon.
        Dim statusStripColor As Color
        If _isTrial Then
            statusStripColor = ColMuted
        ElseIf _licenceExpired Then
            statusStripColor = ColDanger
        ElseIf _licenceExpiringSoon Then
            statusStripColor = ColWarning
        Else
            statusStripColor = ColSuccess
        End If

        Dim card As RoundedCard = New RoundedCard(8, ColBg)
        card.Left      = HPad
        card.Top       = y
        card.BackColor = ColSurface
        ' The card takes its width from the scroll panel's current client width and follows later
        ' resizes. For example, a 640-pixel client gives a 600-pixel card starting at x = 20.
        card.Width = parent.ClientSize.Width - FooterBottomPad
        AddHandler parent.Resize, Sub() card.Width = parent.ClientSize.Width - FooterBottomPad
        card.SetStripColor(statusStripColor)

        ' innerY is a running offset inside the card. Each block advances it, and the final value
        ' becomes the card height, so the card always fits exactly what was added.
        Dim innerY As Integer = 12

        Dim headerIcon As Label = New Label With {
            .Text      = If(Not _isTrial, ChrW(&HE8F4), ChrW(&HE8D7)),
            .Font      = FntIcon13,
            .ForeColor = statusStripColor,
            .BackColor = ColSurface,
            .AutoSize  = False,
            .Left      = 16, .Top = innerY, .Width = 28, .Height = 28,
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' Example title: "Perpetual Licence (includes 12 months of support and updates)"
        Dim headerTitle As Label = New Label With {
            .Text      = If(Not _isTrial, _licenceTypeLabel, "Trial Licence"),
            .Font      = FntSubHeading,
            .ForeColor = ColText,
            .BackColor = ColSurface,
            .AutoSize  = False,
            .Left      = 50, .Top = innerY + 4, .Height = 22,
            .Width = card.Width - 66
        }
        AddHandler card.Resize, Sub() headerTitle.Width = card.Width - 66

        card.Controls.Add(headerIcon)
        card.Controls.Add(headerTitle)

        innerY = innerY + 32

        Dim separator As Panel = New Panel With {
            .Left = 16, .Top = innerY, .Height = 1,
            .BackColor = ColBorder,
            .Width = card.Width - 32
        }
        AddHandler card.Resize, Sub() separator.Width = card.Width - 32
        card.Controls.Add(separator)

        innerY = innerY + 10
        ' ToString(3) shows major.minor.build only, for example "v3.0.1".
        innerY = AddInfoRow(card, innerY, ChrW(&HE946), "Current Version", $"v{_currentVersion.ToString(3)}")

        If _isTrial Then
            Dim daysRemainingStr As String
            Dim daysStatusColor As Color = ColText
            ' A negative value means no day count was supplied (the constructor default is -1) and
            ' falls through to "Running in trial mode". For 0 to 7 days the text turns danger or
            ' warning, and "day" is singular only for exactly 1.
            If _trialDaysRemaining >= 0 Then
                If _trialDaysRemaining = 0 Then
                    daysRemainingStr = "Trial expires today"
                    daysStatusColor = ColDanger
                ElseIf _trialDaysRemaining <= 3 Then
                    daysRemainingStr = $"{_trialDaysRemaining} day{If(_trialDaysRemaining <> 1, "s", "")} remaining"
                    daysStatusColor = ColDanger
                ElseIf _trialDaysRemaining <= 7 Then
                    daysRemainingStr = $"{_trialDaysRemaining} day{If(_trialDaysRemaining <> 1, "s", "")} remaining"
                    daysStatusColor = ColWarning
                Else
                    daysRemainingStr = $"{_trialDaysRemaining} day{If(_trialDaysRemaining <> 1, "s", "")} remaining"
                End If
            Else
                daysRemainingStr = "Running in trial mode"
            End If
            innerY = AddInfoRow(card, innerY, ChrW(&HE946), "Trial Period", daysRemainingStr, daysStatusColor)
            innerY = innerY + 8

            Dim btn As ModernButton = New ModernButton(ColAccent, ColAccentDark) With {
                .Text = "Activate Software",
                .Font = FntButton, .ForeColor = Color.White,
                .Left = 16, .Top = innerY, .Width = 160, .Height = 34
            }
            ' Activation and the later "Update Licence" button share HandleActivate, which hides
            ' this form and opens the activation dialog.
            AddHandler btn.Click, AddressOf HandleActivate
            card.Controls.Add(btn)
            innerY = innerY + btn.Height + 4

        Else
            If Not String.IsNullOrWhiteSpace(_serialNumber) Then
                innerY = AddInfoRow(card, innerY, ChrW(&HE8EC), "Serial Number", _serialNumber)
            End If

            ' MinValue means there was no expiry string or it failed to parse, so the row is
            ' omitted rather than shown with a meaningless date.
            If _expiryDate <> DateTime.MinValue Then
                Dim expiryStr As String
                Dim expiryColor As Color
                If _licenceExpired Then
                    ' The stored UTC expiry is converted to local time only for display. For
                    ' example, an expiry 12 days away shows the date followed by "(12 days
                    ' remaining)" in warning colour.
                    expiryStr = $"{_expiryDate.ToLocalTime:dd MMM yyyy}  (expired)"
                    expiryColor = ColDanger
                ElseIf _licenceExpiringSoon Then
                    expiryStr = $"{_expiryDate.ToLocalTime:dd MMM yyyy}  ({_daysUntilExpiry} days remaining)"
                    expiryColor = ColWarning
                Else
                    expiryStr = $"{_expiryDate.ToLocalTime:dd MMM yyyy}"
                    expiryColor = ColText
                End If
                innerY = AddInfoRow(card, innerY, ChrW(&HE787),
                    CStr(IIf(_isPerpetualLimited, "Support && Updates", "Licence Expiry")), expiryStr, expiryColor)
            End If

            ' Update and Transfer are offered only while the licence is unexpired. The Transfer
            ' button sits at x = 164, just right of the 140-pixel Update button at x = 16.
            If Not _licenceExpired Then
                innerY = innerY + 8

                Dim btnUpdate As ModernButton = New ModernButton(ColAccent, ColAccentDark) With {
                    .Text = "Update Licence",
                    .Font = FntButton, .ForeColor = Color.White,
                    .Left = 16, .Top = innerY, .Width = 140, .Height = 34
                }
                AddHandler btnUpdate.Click, AddressOf HandleActivate
                card.Controls.Add(btnUpdate)

                Dim btnTransfer As ModernButton = New ModernButton(Color.FromArgb(225, 226, 230), Color.FromArgb(205, 206, 210)) With {
                    .Text = "Transfer Licence",
                    .Font = FntButton, .ForeColor = ColText,
                    .Left = 164, .Top = innerY, .Width = 140, .Height = 34
                }
                AddHandler btnTransfer.Click, AddressOf HandleTransfer
                card.Controls.Add(btnTransfer)

                innerY = innerY + btnTransfer.Height + 4
            End If
        End If

        ' The renewal block appears only for type-4 licences inside the 30-day window or past
        ' expiry. Its separator, icon and title switch between warning and danger colours on the
        ' same expired test.
        If _isPerpetualLimited Then
            If _licenceExpired OrElse _licenceExpiringSoon Then
                innerY = innerY + 6

                Dim sep2 As Panel = New Panel With {
                    .Left = 16, .Top = innerY, .Height = 1,
                    .BackColor = If(Not _licenceExpired, ColWarning, ColDanger),
                    .Width = card.Width - 32
                }
                AddHandler card.Resize, Sub() sep2.Width = card.Width - 32
                card.Controls.Add(sep2)
                innerY = innerY + 10

                Dim upgradeIcon As Label = New Label With {
                    .Text = If(Not _licenceExpired, ChrW(&HE7BA), ChrW(&HE814)), .Font = FntIcon11,
                    .ForeColor = If(Not _licenceExpired, ColWarning, ColDanger), .BackColor = ColSurface,
                    .AutoSize = False, .Left = 16, .Top = innerY, .Width = 24, .Height = 24,
                    .TextAlign = ContentAlignment.MiddleLeft
                }

                Dim upgradeTitle As Label = New Label With {
                    .Text =
                        If(Not _licenceExpired,
                            $"Your 12 months of support and updates expires in {_daysUntilExpiry} days",
                            "Your 12 months of support and updates has expired"),
                    .Font = FntButton,
                    .ForeColor = If(Not _licenceExpired, ColWarning, ColDanger),
                    .BackColor = ColSurface,
                    .AutoSize = False, .Left = 46, .Top = innerY + 3, .Height = HPad,
                    .Width = card.Width - 62
                }
                AddHandler card.Resize, Sub() upgradeTitle.Width = card.Width - 62

                card.Controls.Add(upgradeIcon)
                card.Controls.Add(upgradeTitle)
                innerY = innerY + 28

                Dim upgradeBody As String
                If _licenceExpired Then
                    upgradeBody = "Your software will continue to run normally. To receive new software updates and support for another 12 months, you can purchase a support and updates extension."
                Else
                    upgradeBody = "Your software will continue to run after expiry. Renew now to keep receiving new features, improvements, and bug fixes for another 12 months."
                End If

                Dim upgradeLabel As Label = New Label With {
                    .Text = upgradeBody, .Font = FntBodySmall,
                    .ForeColor = ColMuted, .BackColor = ColSurface,
                    .AutoSize = False, .Left = 16, .Top = innerY,
                    .Height = FooterBottomPad,
                    .Width = card.Width - 32
                }
                AddHandler card.Resize, Sub() upgradeLabel.Width = card.Width - 32
                card.Controls.Add(upgradeLabel)
                innerY = innerY + upgradeLabel.Height + 8

                Dim btnRenewExtension As ModernButton = New ModernButton(ColAccent, ColAccentDark) With {
                    .Text = "Extend Support & Updates",
                    .Font = FntButton, .ForeColor = Color.White,
                    .Left = 16, .Top = innerY, .Width = 260, .Height = 34
                }
                ' Renewal has no in-app purchase flow. It opens the contact page in the default
                ' browser.
                AddHandler btnRenewExtension.Click, Sub() Process.Start(ContactUrl)
                card.Controls.Add(btnRenewExtension)
                innerY = innerY + btnRenewExtension.Height + 10
            End If
        End If

        innerY = innerY + 12

        ' The card height equals the accumulated offset, which already includes the 12-pixel
        ' bottom padding added just above.
        card.Height = innerY
        parent.Controls.Add(card)
        Return y + card.Height
    End Function

    ''' <summary>
    ''' Info row: small icon, caption and value, inside a card. Returns
    ''' the y position immediately below the row.
    ''' </summary>
    Private Function AddInfoRow(card As Panel, innerY As Integer, icon As String, label As String, value As String, Optional valueColor As Color = Nothing) As Integer
        ' Color is a structure, so the optional default Nothing is Color.Empty. Either way an
        ' unspecified colour falls back to ColText.
        If valueColor = Nothing OrElse valueColor = Color.Empty Then valueColor = ColText

        Dim iconLabel As Label = New Label With {
            .Text = icon, .Font = FntIcon9, .ForeColor = ColMuted,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = 16, .Top = innerY, .Width = HPad, .Height = HPad,
            .TextAlign = ContentAlignment.MiddleLeft
        }

        Dim keyLabel As Label = New Label With {
            .Text = label, .Font = FntBodySmall, .ForeColor = ColMuted,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = FooterBottomPad, .Top = innerY + 2, .Width = 120, .Height = 18
        }

        Dim val As Label = New Label With {
            .Text = value, .Font = If(valueColor = ColDanger OrElse valueColor = ColWarning, FntVersion, FntValue),
            .ForeColor = valueColor,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = 162, .Top = innerY + 2, .Height = 18,
            .Width = card.Width - 178
        }
        AddHandler card.Resize, Sub() val.Width = card.Width - 178

        card.Controls.Add(iconLabel)
        card.Controls.Add(keyLabel)
        card.Controls.Add(val)
        ' Rows are a fixed 22 pixels apart regardless of font, so a value longer than its width is
        ' clipped rather than wrapped.
        Return innerY + 22
    End Function

    ''' <summary>
    ''' Section heading above a group of cards. Matches the typical caption
    ''' style in modern control panels.
    ''' </summary>
    Private Function AddSectionLabel(parent As Panel, y As Integer, text As String) As Integer
        Dim lbl As Label = New Label With {
            .Text = text.ToUpper(), .Font = FntSectionLabel, .ForeColor = ColMuted,
            .BackColor = ColBg, .AutoSize = False,
            .Left = HPad, .Top = y,
            .Width  = parent.ClientSize.Width - FooterBottomPad,
            .Height = 18
        }
        AddHandler parent.Resize, Sub() lbl.Width = parent.ClientSize.Width - FooterBottomPad
        parent.Controls.Add(lbl)
        Return y + lbl.Height
    End Function

    ''' <summary>
    ''' Software Updates card. Content varies with check state and availability:
    ''' checking spinner / up-to-date / update-with-changelog.
    ''' </summary>
    Private Function AddUpdateCard(parent As Panel, y As Integer) As Integer
        Dim isChecking As Boolean = (_updateState = UpdateCheckState.Checking)
        Dim isFailed As Boolean = (_updateState = UpdateCheckState.Failed)
        ' An update counts as available only in the Ready state with a result that reports one.
        ' Ready without an available update falls to the up-to-date branch.
        Dim isAvailable As Boolean = (_updateState = UpdateCheckState.Ready AndAlso _updateResult IsNot Nothing AndAlso _updateResult.UpdateAvailable)

        Dim statusColor As Color
        Dim statusIcon, statusText As String
        If isChecking Then
            statusColor = ColMuted
            statusIcon = ChrW(&HE895)
            statusText = "Checking for Updates…"
        ElseIf isFailed Then
            statusColor = ColWarning
            statusIcon = ChrW(&HE7BA)
            statusText = "Couldn't Check for Updates"
        ElseIf isAvailable Then
            statusColor = ColWarning
            statusIcon = ChrW(&HE777)
            ' The latest version's label is shown next to the current major.minor.build, for
            ' example "v3.1.0 (current: v3.0.1)".
            statusText = $"Update Available  –  v{_updateResult.LatestVersion.VersionLabel}  (current: v{_currentVersion.ToString(3)})"
        Else
            statusColor = ColSuccess
            statusIcon = ChrW(&HE930)
            statusText = "Software is Up to Date"
        End If

        Dim card As RoundedCard = New RoundedCard(8, ColBg)
        card.Left      = HPad
        card.Top       = y
        card.BackColor = ColSurface
        card.Width = parent.ClientSize.Width - FooterBottomPad
        AddHandler parent.Resize, Sub() card.Width = parent.ClientSize.Width - FooterBottomPad
        card.SetStripColor(statusColor)

        ' Status row: icon + text.
        Dim innerY As Integer = 8

        ' The status row is a sub-panel. The status label width follows the row, and the row width
        ' follows the card, so resizing cascades through both handlers.
        Dim statusRow As TransparentPanel = New TransparentPanel(ColSurface) With {
            .Left = 16, .Top = innerY + 8, .Height = 32,
            .Width = card.Width - 32
        }
        AddHandler card.Resize, Sub() statusRow.Width = card.Width - 32
        Dim statusIconLabel As Label = New Label With {
            .Text      = statusIcon,
            .Font      = FntIcon14,
            .ForeColor = statusColor,
            .BackColor = ColSurface,
            .AutoSize  = False,
            .Left      = 0, .Top = 2, .Width = 30, .Height = 30,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        Dim statusLabel As Label = New Label With {
            .Text = statusText, .Font = FntSubHeading, .ForeColor = ColText,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = 36, .Top = 6, .Height = 22,
            .Width = statusRow.Width - 36
        }
        AddHandler statusRow.Resize, Sub() statusLabel.Width = statusRow.Width - 36

        statusRow.Controls.Add(statusIconLabel)
        statusRow.Controls.Add(statusLabel)
        card.Controls.Add(statusRow)

        innerY = statusRow.Top + statusRow.Height + 6

        Dim separator As Panel = New Panel With {
            .Left = 16, .Top = innerY, .Height = 1,
            .BackColor = ColBorder,
            .Width = card.Width - 32
        }
        AddHandler card.Resize, Sub() separator.Width = card.Width - 32
        card.Controls.Add(separator)
        innerY = innerY + 10

        If isAvailable Then
            Dim rtb = New RichTextBox With {
                .Left = 16, .Top = innerY, .Height = 220,
                .ReadOnly = True, .BorderStyle = BorderStyle.None,
                .BackColor  = ColSurface, .Font = FntBody,
                .ScrollBars = RichTextBoxScrollBars.Vertical,
                .Width = card.Width - 32
            }
            AddHandler card.Resize, Sub() rtb.Width = card.Width - 32
            ' The changelog goes into a fixed 220-pixel, vertically scrolling RichTextBox. Long
            ' release notes scroll inside it instead of stretching the card.
            PopulateRtb(rtb, _updateResult.NewerVersions)
            card.Controls.Add(rtb)
            innerY = rtb.Top + rtb.Height + 12

            ' A download button is offered only when at least one of the
            ' listed versions is within the licence's entitlement. Otherwise
            ' there is nothing to download and the renewal guidance below
            ' leads instead.
            Dim downloadTarget As VersionInfo = _eligibility.NewestEligible(_updateResult.NewerVersions)
            Dim hasIneligible As Boolean = _eligibility.HasIneligible(_updateResult.NewerVersions)

            If downloadTarget IsNot Nothing Then
                ' Label the button with the exact version we will fetch,
                ' phrased as an upgrade: "Download Update vX.Y.Z". We target
                ' the newest version the licence entitles the user to, which
                ' is not necessarily NewerVersions.First() once later
                ' versions fall outside the entitlement window.
                Dim dlButton = New ModernButton(ColAccent, ColAccentDark) With {
                    .Text = $"Download Update v{downloadTarget.Version}",
                    .Font = FntButton, .ForeColor = Color.White,
                    .Left = 16, .Top = innerY,
                    .Width = Math.Max(160, TextRenderer.MeasureText($"Download Update v{downloadTarget.Version}", FntButton).Width + 36),
                    .Height = 34
                }
                ' The lambda captures downloadTarget, so the click opens the link for the version
                ' named on the button.
                AddHandler dlButton.Click, Sub() Process.Start(DownloadUrlFor(downloadTarget))
                card.Controls.Add(dlButton)
                innerY = dlButton.Top + dlButton.Height + 16
            End If

            ' When the licence does not cover every available version, spell
            ' out why the listed versions cannot be downloaded and how to get
            ' access, rather than showing a download they would not accept.
            If hasIneligible Then
                ' Form1.useUSSpelling picks the American vs British spelling
                ' so the copy matches the language used elsewhere in the
                ' product.
                Dim licenceWord As String = CStr(IIf(Form1.useUSSpelling, "license", "licence"))
                ' A lapsed type-4 licence gets extension wording and a "Extend Support & Updates"
                ' button. Every other ineligible case gets a generic upgrade message, with the
                ' licence word in proper case on the button.
                Dim isPerpetualLapsed = _licenceExpired AndAlso _isPerpetualLimited
                Dim infoIcon = New Label With {
                    .Text = ChrW(&HE8D7), .Font = FntIcon11, .ForeColor = ColMuted,
                    .BackColor = ColSurface, .AutoSize = False,
                    .Left = 16, .Top = innerY + 2, .Width = 22, .Height = 22,
                    .TextAlign = ContentAlignment.MiddleLeft
                }

                Dim notEntitledLabel = New Label With {
                    .Text = If(Not isPerpetualLapsed,
                        $"The versions marked above are not covered by your {licenceWord}. Contact us to upgrade.",
                    "A support and updates upgrade is required for the versions marked above. Contact us to extend your support and software upgrades for another 12 months."),
                    .Font = FntBodySmall,
                    .ForeColor = ColMuted, .BackColor = ColSurface, .AutoSize = False,
                    .Left = 44, .Top = innerY, .Height = 34,
                    .Width = card.Width - 60
                }
                AddHandler card.Resize, Sub() notEntitledLabel.Width = card.Width - 60

                Dim btnRenew = New ModernButton(ColAccent, ColAccentDark) With {
                    .Text = If(Not isPerpetualLapsed, $"Upgrade {StrConv(licenceWord, VbStrConv.ProperCase)}",
                                                 "Extend Support & Updates"),
                    .Font = FntButton, .ForeColor = Color.White,
                    .Left = 16, .Top = innerY + FooterBottomPad, .Width = 240, .Height = 34
                }
                AddHandler btnRenew.Click, Sub() Process.Start(ContactUrl)

                card.Controls.Add(infoIcon)
                card.Controls.Add(notEntitledLabel)
                card.Controls.Add(btnRenew)
                innerY = innerY + FooterBottomPad + btnRenew.Height + 16
            End If
        Else
            Dim messageText As String
            If isChecking Then
                messageText = "Looking for newer versions…"
            ElseIf isFailed Then
                ' The same message covers a timeout and a thrown exception, since AwaitUpdateCheck
                ' maps both to Failed.
                messageText = $"The update service could not be reached, so we can't tell whether a newer version is available."
            Else
                messageText = $"You are running the latest version  (v{_currentVersion.ToString(3)})."
            End If

            Dim infoLabel = New Label With {
                .Text =
                    messageText,
                .Font  = FntBody,
                .ForeColor = ColMuted, .BackColor = ColSurface, .AutoSize = False,
                .Left = 16, .Top = innerY, .Height = 36,
                .Width = card.Width - 32
            }
            AddHandler card.Resize, Sub() infoLabel.Width = card.Width - 32
            card.Controls.Add(infoLabel)
            innerY = infoLabel.Top + infoLabel.Height + 16

            If isFailed Then
                Dim btnRetry As ModernButton = New ModernButton(ColAccent, ColAccentDark) With {
                    .Text = "Check Again",
                    .Font = FntButton, .ForeColor = Color.White,
                    .Left = 16, .Top = innerY, .Width = 140, .Height = 34
                }
                ' BeginInvoke so the rebuild happens after the click handler
                ' has returned.
                AddHandler btnRetry.Click, Sub() BeginInvoke(New MethodInvoker(AddressOf RetryUpdateCheck))
                card.Controls.Add(btnRetry)
                innerY = btnRetry.Top + btnRetry.Height + 16
            End If
        End If

        ' As in the licence card, the card height is the accumulated innerY, so the card shrinks
        ' or grows with whichever branch was drawn.
        card.Height = innerY
        parent.Controls.Add(card)
        Return y + card.Height
    End Function

    ''' <summary>
    ''' Horizontal link-card pattern, for items that navigate the user to the
    ''' user manual, FAQs and contact page: an icon on the left, title and
    ''' description in the middle, action button on the right.
    ''' Returns the y below the card.
    ''' </summary>
    Private Function AddResourceCard(parent As Panel, y As Integer, icon As String, title As String, description As String, url As String, buttonText As String, Optional tallCard As Boolean = False) As Integer
        ' The tall variant adds 20 pixels to both the card and its description. It exists for the
        ' longer contact text, which needs extra lines at this width.
        Const CardHeightDefault As Integer = 72
        Const DescHeightDefault As Integer = 28
        Const CardHeightTall As Integer = 92
        Const DescHeightTall As Integer = 48
        Dim cardHeight As Integer = If(Not tallCard, CardHeightDefault, CardHeightTall)
        Dim descHeight As Integer = If(Not tallCard, DescHeightDefault, DescHeightTall)

        Dim card As HoverCard = New HoverCard(ColSurface, ColCardHover, ColBg)
        card.Left   = HPad
        card.Top    = y
        card.Height = cardHeight
        card.Width  = parent.ClientSize.Width - FooterBottomPad
        card.Cursor = Cursors.Hand
        AddHandler parent.Resize, Sub() card.Width = parent.ClientSize.Width - FooterBottomPad

        Dim iconLabel As Label = New Label With {
            .Text      = icon,
            .Font      = FntIcon14,
            .ForeColor = ColAccent,
            .BackColor = ColSurface,
            .AutoSize  = False,
            .Left      = 16, .Top = 18, .Width = 36, .Height = 36,
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim titleLabel As Label = New Label With {
            .Text = title, .Font = FntSubHeading, .ForeColor = ColText,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = 62, .Top = 14, .Width = 300, .Height = HPad
        }

        Dim descLabel As Label = New Label With {
            .Text = description, .Font = FntBodySmall, .ForeColor = ColMuted,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = 62, .Top = 34, .Height = descHeight,
            .Width = card.Width - 200
        }
        AddHandler card.Resize, Sub() descLabel.Width = card.Width - 200

        Dim btn As ModernButton = New ModernButton(ColAccent, ColAccentDark) With {
            .Text = buttonText,
            .Font = FntVersion, .ForeColor = Color.White,
            .Width = 110, .Height = 30,
            .Top = 21
        }
        ' The button is pinned 16 pixels from the card's right edge, and the Resize handler keeps
        ' it there as the card width changes.
        btn.Left = card.Width - btn.Width - 16
        AddHandler card.Resize, Sub() btn.Left = card.Width - btn.Width - 16

        AddHandler btn.Click, Sub() Process.Start(url)

        ' Clicks on the card background and on each label all open the same link, so the whole
        ' card behaves like one hyperlink. The button has its own handler above.
        Dim children = {CType(card, Control), iconLabel, titleLabel, descLabel}
        For Each child In children
            AddHandler child.Click, Sub() Process.Start(url)
        Next

        card.Controls.Add(iconLabel)
        card.Controls.Add(titleLabel)
        card.Controls.Add(descLabel)
        card.Controls.Add(btn)
        ' Only the icon and text labels are registered for hover recolouring. The button keeps its
        ' accent colours while the card is highlighted.
        card.RegisterChildren(New Control() {iconLabel, titleLabel, descLabel})
        parent.Controls.Add(card)

        Return y + card.Height
    End Function

    ' ── Attributions footer ──────────────────────────────────────────────

    Private Shared ReadOnly Attributions() As String = {
        "RTKLIB  ·  Copyright (C) 2007-2020 T. Takasu  ·  BSD 2-clause",
        "RNXCMP  ·  Copyright (c) 2007 Geospatial Information Authority of Japan",
        "      Hatanaka, Y. (2008), A Compression Format and Tools for GNSS",
        "      Observation Data, Bulletin of the Geospatial Information",
        "      Authority of Japan, 55, 21-30.",
        "ExifTool  ·  Copyright (c) Phil Harvey  ·  Artistic / GPL",
        "7-Zip  ·  Copyright (c) 1999-2016 Igor Pavlov  ·  LGPL",
        "DotSpatial  ·  Copyright © DotSpatial Team 2012-2022  ·  MIT",
        "Math.NET Numerics  ·  Copyright Math.NET Project  ·  MIT",
        "Newtonsoft.Json  ·  Copyright © James Newton-King 2008  ·  MIT",
        "NLog  ·  Copyright (c) 2004-2025 NLog Project  ·  BSD 3-clause",
        "RestSharp  ·  Copyright (c) .NET Foundation and contributors  ·  Apache 2.0",
        "Hashids.net  ·  Copyright (c) 2012 Markus Ullmark  ·  MIT",
        "Rebex Ed25519  ·  Copyright (c) Rebex CR s.r.o.",
        "Microsoft Application Insights  ·  © Microsoft Corporation  ·  MIT",
        "",
        "Reference data",
        "      EPSG Geodetic Parameter Dataset  ·  © IOGP",
        "      Antenna calibrations  ·  NOAA National Geodetic Survey",
        "      Geoid models  ·  Geoscience Australia, LINZ, NOAA/NGS,",
        "      Ordnance Survey, Kartverket, Lantmäteriet, GSI Japan, NGA"
    }

    ''' <summary>
    ''' The returned bottom and the toggle's later scroll-extent update both depend on
    ''' _attributionsExpanded. Because that field lives on the form, a rebuild redraws the list in
    ''' the same expanded or collapsed state.
    ''' </summary>
    Private Function AddAttributionsFooter(parent As Panel, y As Integer) As Integer
        ' One-line toggle that shows or hides the list.
        Dim toggle = New Label With {
            .Text = "Third-party software and acknowledgements",
            .Font = FntBodySmallLink, .ForeColor = ColMuted, .BackColor = ColBg,
            .AutoSize = True, .Left = HPad, .Top = y,
            .Cursor = Cursors.Hand
        }
        AddHandler toggle.MouseEnter, Sub() toggle.ForeColor = ColText
        AddHandler toggle.MouseLeave, Sub() toggle.ForeColor = ColMuted

        Dim attributionsList = New Label With {
            .Text     = String.Join(Environment.NewLine, Attributions),
            .Font     = FntBodySmall,
            .ForeColor = ColMuted,
            .BackColor = ColBg,
            .UseMnemonic = False,
            .AutoSize = True,
            .Left     = HPad,
            .Top      = y + toggle.Height + 8,
            .Visible  = _attributionsExpanded
        }

        ' Both heights are captured once here and reused by the toggle. The list's Top is 8 pixels
        ' below the toggle, so the expanded bottom is the list's top plus its height.
        Dim heightWhenCollapsed As Integer = y + toggle.Height

        Dim heightWhenExpanded As Integer = attributionsList.Top + attributionsList.Height
        AddHandler toggle.Click,
            Sub()
                _attributionsExpanded = Not _attributionsExpanded
                attributionsList.Visible = _attributionsExpanded
                ' Toggling changes only visibility and the scroll extent, with no rebuild. The
                ' extent is recomputed here because BuildContent set it once for the state at
                ' build time.
                parent.AutoScrollMinSize =
                    New Size(0,
                        If(_attributionsExpanded, heightWhenExpanded, heightWhenCollapsed) +
                        FooterBottomPad)
            End Sub

        parent.Controls.Add(toggle)
        parent.Controls.Add(attributionsList)

        Return If(_attributionsExpanded, heightWhenExpanded, heightWhenCollapsed)
    End Function

    ''' <summary>
    ''' Action card: icon + title + description + command button, inside a
    ''' clickable HoverCard.
    ''' </summary>
    Private Function AddActionCard(parent As Panel, y As Integer, icon As String, title As String, description As String, buttonText As String, action As Action) As Integer
        ' This mirrors the default AddResourceCard layout, but it runs a supplied Action instead
        ' of opening a link. Card, labels and button all invoke the same action.
        Const CardHeight   As Integer = 72
        Const DescHeight   As Integer = 28

        Dim card As HoverCard = New HoverCard(ColSurface, ColCardHover, ColBg)
        card.Left   = HPad
        card.Top    = y
        card.Height = CardHeight
        card.Width  = parent.ClientSize.Width - FooterBottomPad
        card.Cursor = Cursors.Hand
        AddHandler parent.Resize, Sub() card.Width = parent.ClientSize.Width - FooterBottomPad

        Dim iconLabel As Label = New Label With {
            .Text      = icon,
            .Font      = FntIcon14,
            .ForeColor = ColAccent,
            .BackColor = ColSurface,
            .AutoSize  = False,
            .Left      = 16, .Top = 18, .Width = 36, .Height = 36,
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim titleLabel As Label = New Label With {
            .Text = title, .Font = FntSubHeading, .ForeColor = ColText,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = 62, .Top = 14, .Width = 300, .Height = HPad
        }

        Dim descLabel As Label = New Label With {
            .Text = description, .Font = FntBodySmall, .ForeColor = ColMuted,
            .BackColor = ColSurface, .AutoSize = False,
            .Left = 62, .Top = 34, .Height = DescHeight,
            .Width = card.Width - 200
        }
        AddHandler card.Resize, Sub() descLabel.Width = card.Width - 200

        Dim btn As ModernButton = New ModernButton(ColAccent, ColAccentDark) With {
            .Text = buttonText,
            .Font = FntVersion, .ForeColor = Color.White,
            .Width = 110, .Height = 30,
            .Top = 21
        }
        btn.Left = card.Width - btn.Width - 16
        AddHandler card.Resize, Sub() btn.Left = card.Width - btn.Width - 16
        AddHandler btn.Click, Sub() action()

        Dim children = {CType(card, Control), iconLabel, titleLabel, descLabel}
        For Each child In children
            AddHandler child.Click, Sub() action()
        Next

        card.Controls.Add(iconLabel)
        card.Controls.Add(titleLabel)
        card.Controls.Add(descLabel)
        card.Controls.Add(btn)
        card.RegisterChildren(New Control() {iconLabel, titleLabel, descLabel})
        parent.Controls.Add(card)

        Return y + card.Height
    End Function

    ''' <summary>
    ''' Download link for a version. A usable absolute http/https link from
    ''' the server is used as is; otherwise the canonical download page is
    ''' opened with the version as a "v" query parameter (?v=&lt;version&gt;).
    ''' </summary>
    Private Shared Function DownloadUrlFor(version As VersionInfo) As String
        ' The resolution order is: a usable server link as-is, then the fallback page with
        ' "?v=<version>", then the bare fallback page when there is no version at all.
        If version Is Nothing Then Return DownloadUrl

        If Not String.IsNullOrWhiteSpace(version.DownloadUrl) Then
            Dim parsed As Uri = Nothing
            ' The link is trimmed before parsing. A relative path or a scheme other than
            ' http/https, such as ftp, fails this test, is logged as a warning, and falls through
            ' to the fallback page.
            If Uri.TryCreate(version.DownloadUrl.Trim(), UriKind.Absolute, parsed) _
                    AndAlso (parsed.Scheme = Uri.UriSchemeHttp OrElse parsed.Scheme = Uri.UriSchemeHttps) Then
                Return parsed.AbsoluteUri
            End If
            Logging.Logger.Warn($"Ignoring unusable download URL for version {version.Version}: {version.DownloadUrl}")
        End If

        If String.IsNullOrWhiteSpace(version.Version) Then Return DownloadUrl
        ' The version is trimmed and escaped. For example, " 3.1.0 " becomes "?v=3.1.0", and any
        ' reserved characters are percent-encoded.
        Return $"{DownloadUrl}?v={Uri.EscapeDataString(version.Version.Trim())}"
    End Function

    ''' <summary>
    ''' Populate the update-card RichTextBox with version sections.
    ''' </summary>
    Private Sub PopulateRtb(rtb As RichTextBox, versions As List(Of VersionInfo))
        rtb.CreateControl() ' Mono: a handle made after the mixed-font text throws in its kerning cache
        ' The text is formatted by setting SelectionFont and SelectionColor just before each
        ' AppendText, so that appended run takes that formatting. Changing the order would make
        ' text inherit the previous run's style.
        rtb.Clear()
        For Each info In versions
            rtb.SelectionFont  = FntChangelogVersion
            rtb.SelectionColor = ColText
            rtb.AppendText($"Version {info.VersionLabel}")

            rtb.SelectionFont  = FntBodySmall
            rtb.SelectionColor = ColMuted
            rtb.AppendText($"   ·   {info.ReleaseDate:dd MMM yyyy}")

            ' Versions outside the licence's entitlement get a warning tag on their heading line.
            ' The button and notice in AddUpdateCard rely on the same eligibility object, so the
            ' tag and those controls agree.
            If Not _eligibility.IsEligible(info) Then
                rtb.SelectionFont  = FntChangelogTag
                rtb.SelectionColor = ColWarning
                rtb.AppendText("   ·   SUPPORT AND UPDATE EXTENSION REQUIRED")
            End If

            rtb.AppendText(Environment.NewLine)

            rtb.SelectionColor = ColText
            rtb.SelectionFont  = FntBody
            If Not String.IsNullOrWhiteSpace(info.ReleaseNotes) Then
                ' Notes are split on any line-ending style, and blank lines are dropped. Each
                ' remaining line is trimmed and prefixed with a bullet, so "a\r\n\r\nb" becomes
                ' two bullets.
                Dim lines = info.ReleaseNotes.Split(
                    {vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each noteLine As String In lines
                    rtb.AppendText($"  {ChrW(&H2022)}  {noteLine.Trim()}{Environment.NewLine}")
                Next
            Else
                rtb.AppendText("  No release notes." & Environment.NewLine)
            End If

            rtb.AppendText(Environment.NewLine)
        Next

        ' The caret is moved back to the start so the box opens scrolled to its first version
        ' rather than the end of the appended text.
        rtb.SelectionStart = 0
        rtb.ScrollToCaret()
    End Sub

    ' ── Handlers ─────────────────────────────────────────────────────────

    Private Sub HandleActivate()
        ' This form is hidden while the modal activation dialog runs, then closed whatever the
        ' outcome. When activation succeeds, fresh licence info is pushed to the main form with a
        ' day count of -1.
        Me.Hide()

        Activation.ShowDialog()
        If Activation.WasActivationSuccessful Then
            Dim soft = New LicenceService
            Dim licenceInfo = soft.GetLicenceInfo
            If licenceInfo IsNot Nothing Then
                Form1.SetLicenceInfo(licenceInfo, -1)
            End If
        End If
        Close()
    End Sub

    Private Sub HandleTransfer()
        Me.Hide()
        ' An Abort result from the deactivation dialog ends the whole application. Any other
        ' result just closes this form.
        If ConfirmDeactivation.ShowDialog() = DialogResult.Abort Then Application.Exit()
        Close()
    End Sub

    ''' <summary>
    ''' Compress the currently running application's log file (logfile.txt in the
    ''' executable directory) into a user-selected zip archive for sharing with
    ''' support when reporting an issue.
    ''' </summary>
    Private Sub HandleExportLog()
        ' The log is looked for next to the executable, not in a per-user folder. A missing file
        ' is reported and nothing else happens.
        Dim logPath As String = Path.Combine(
            Path.GetDirectoryName(Application.ExecutablePath),
            "logfile.txt")

        If Not File.Exists(logPath) Then
            MessageBox.Show(
                "No log file was found. The application may not have written any log entries yet.",
                "Log File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Using saveDialog As New SaveFileDialog()
            saveDialog.Title    = "Save Log File"
            saveDialog.Filter   = "Zip archive (*.zip)|*.zip"
            ' The suggested file name carries a local timestamp, for example a yyyyMMdd-HHmmss
            ' suffix, so repeated exports do not collide by default.
            saveDialog.FileName = $"zaldelin-log-{DateTime.Now:yyyyMMdd-HHmmss}.zip"
            saveDialog.DefaultExt = "zip"

            If saveDialog.ShowDialog() <> DialogResult.OK Then Exit Sub

            Try
                ' ZipArchiveMode.Create opens the target as a new file and fails if one already
                ' exists. An existing file chosen in the dialog is therefore deleted first.
                If File.Exists(saveDialog.FileName) Then File.Delete(saveDialog.FileName)

                ' The log stays open for writing in other threads, so open it
                ' with read+write sharing rather than plain File.OpenRead,
                ' which excludes the NLog writer and throws an IOException.
                Using zip = ZipFile.Open(saveDialog.FileName, ZipArchiveMode.Create),
                      logStream = New FileStream(logPath, FileMode.Open,
                          FileAccess.Read, FileShare.ReadWrite),
                      entryStream As Stream = zip.CreateEntry(
                          "logfile.txt", CompressionLevel.Optimal).Open()
                    ' The Using block disposes the entry stream, then the log stream, then the
                    ' archive. The archive is finalised only on its disposal, so the success
                    ' message below appears after a complete zip is written.
                    logStream.CopyTo(entryStream)
                End Using

                Dim openFolder = MessageBox.Show(
                    $"Log file saved to:{Environment.NewLine}{saveDialog.FileName}{Environment.NewLine}{Environment.NewLine}Would you like to open the containing folder?",
                    "Log Exported", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                If openFolder = DialogResult.Yes Then
                    ' The explorer switch opens the folder with the saved file selected. The path
                    ' is quoted so that spaces in it survive.
                    Process.Start("explorer.exe", $"/select,""{saveDialog.FileName}""")
                End If
            Catch ex As Exception
                ' Any failure while deleting, creating or copying is shown to the user with the
                ' exception text and is not rethrown.
                MessageBox.Show(
                    $"Failed to export log file:{Environment.NewLine}{ex.Message}",
                    "Export Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

#Region " Custom controls "
    ''' <summary>
    ''' This panel paints a rounded card with an optional 4-pixel coloured strip along the top edge
    ''' and a 1-pixel border. Everything is drawn in OnPaint over a cleared background.
    ''' </summary>
    Private Class RoundedCard
        Inherits Panel

        Private ReadOnly _radius As Integer
        Private ReadOnly _outerColor As Color
        Private _stripColor As Color = Color.Transparent

        Public Sub New(radius As Integer, outerColor As Color)
            _radius     = radius
            _outerColor = outerColor
            DoubleBuffered = True
        End Sub

        ''' <summary>
        ''' This only stores the colour and does not invalidate. Callers set it before the card is
        ''' first shown.
        ''' </summary>
        Public Sub SetStripColor(c As Color)
            _stripColor = c
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The whole client area is cleared to the outer colour first, so the pixels outside
            ' the rounded corners match the page behind the card.
            g.Clear(_outerColor)

            Using b = New SolidBrush(BackColor)
                GraphicsExtensions.FillRoundedRectangle(g, b, 0, 0, Width - 1, Height - 1, _radius)
            End Using

            If _stripColor <> Color.Transparent Then
                Using sb = New SolidBrush(_stripColor)
                    Using path = GraphicsExtensions.BuildRoundedPath(0, 0, Width - 1, Height - 1, _radius)
                        ' Clipping to the rounded path keeps the square strip rectangle from
                        ' poking past the curved top corners.
                        g.SetClip(path)
                        g.FillRectangle(sb, 0, 0, Width, 4)
                        g.ResetClip()
                    End Using
                End Using
            End If

            ' The border is drawn last so it sits over both the fill and the strip edge.
            Using pen = New Pen(ColBorder, 1.0F)
                GraphicsExtensions.DrawRoundedRectangle(g, pen, 0, 0, Width - 1, Height - 1, _radius)
            End Using
        End Sub

        ''' <summary>
        ''' The empty override skips the default background erase. OnPaint covers every pixel
        ''' itself, and skipping the erase avoids flicker on the double-buffered surface.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' This is a double-buffered panel whose background is set to the card surface colour, so the
    ''' status row blends into the card behind it.
    ''' </summary>
    Private Class TransparentPanel
        Inherits Panel

        Public Sub New(bg As Color)
            BackColor      = bg
            DoubleBuffered = True
        End Sub
    End Class

    ''' <summary>
    ''' A flat, clickable row that switches its own background and that of its registered children
    ''' between normal and hover colours. It draws only a 1-pixel bottom divider.
    ''' </summary>
    Private Class HoverCard
        Inherits Panel

        Private ReadOnly _normal As Color
        Private ReadOnly _hover As Color
        Private _childControls() As Control = {}

        Public Sub New(normal As Color, hover As Color, outer As Color)
            _normal        = normal
            _hover         = hover
            BackColor      = normal
            DoubleBuffered = True
        End Sub

        ''' <summary>
        ''' This replaces rather than appends the list. Only these controls are recoloured on hover,
        ''' and anything left out keeps its own colour.
        ''' </summary>
        Public Sub RegisterChildren(controls() As Control)
            _childControls = controls
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Using pen = New Pen(ColBorder, 1.0F)
                e.Graphics.DrawLine(pen, 0, Height - 1, Width, Height - 1)
            End Using
        End Sub

        Private Sub SetAllBackColors(c As Color)
            BackColor = c
            For Each child In _childControls
                child.BackColor = c
            Next
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            SetAllBackColors(_hover)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            ' Moving onto a child label raises MouseLeave on the card even though the pointer is
            ' still inside it. Comparing the screen mouse position, converted to client
            ' coordinates, against the bounds keeps the highlight in that case.
            If Not ClientRectangle.Contains(PointToClient(MousePosition)) Then
                SetAllBackColors(_normal)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A flat button that paints its own rounded 5-pixel face and centred text, and swaps between
    ''' two colours on hover.
    ''' </summary>
    Private Class ModernButton
        Inherits Button

        Private ReadOnly _normal As Color
        Private ReadOnly _hover As Color

        Public Sub New(normal As Color, hover As Color)
            _normal        = normal
            _hover         = hover
            FlatStyle      = FlatStyle.Flat
            FlatAppearance.BorderSize            = 0
            ' Transparent flat-style hover and press colours stop the built-in flat rendering from
            ' tinting the button. The look comes entirely from the BackColor swap and the custom
            ' OnPaint.
            FlatAppearance.MouseOverBackColor    = Color.Transparent
            FlatAppearance.MouseDownBackColor    = Color.Transparent
            BackColor      = normal
            Cursor         = Cursors.Hand
            DoubleBuffered = True
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            BackColor = _hover
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            BackColor = _normal
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' Clearing to the parent's background makes the corners outside the rounded face match
            ' whatever the button sits on. When there is no parent yet, white is used.
            Dim parentBg = If(Parent IsNot Nothing, Parent.BackColor, Color.White)
            g.Clear(parentBg)

            Using b = New SolidBrush(BackColor)
                GraphicsExtensions.FillRoundedRectangle(g, b, 0, 0, Width - 1, Height - 1, 5)
            End Using

            Using fmt = New StringFormat() With {
                .Alignment     = StringAlignment.Center,
                .LineAlignment = StringAlignment.Center
            }

            Using tb = New SolidBrush(ForeColor)
                ' Text is drawn centred in the full client rectangle with the button's own Font
                ' and ForeColor, which the cards set to the button font and white or dark text.
                g.DrawString(Text, Font, tb, New RectangleF(0, 0, Width, Height), fmt)
            End Using
            End Using
        End Sub

        ''' <summary>
        ''' As in RoundedCard, the default background erase is skipped because OnPaint clears and
        ''' repaints the entire surface.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        End Sub
    End Class
#End Region

End Class
