' Plain dialogs of the licence gate (CheckLicence, ActivationLabel, HelpForm), built in code.
Public MustInherit Class LicenceDialog
    Inherits Form
    ''' <summary>
    ''' Controls stack top to bottom here, and the form's AutoSize grows the dialog to fit them.
    ''' </summary>
    Protected ReadOnly Body As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .Padding = New Padding(12)}
    ''' <summary>
    ''' Shared by every dialog; the 420 maximum width makes long messages wrap instead of widening
    ''' the form.
    ''' </summary>
    Protected ReadOnly ErrorLabel As New Label With {.AutoSize = True, .MaximumSize = New Size(420, 0), .ForeColor = Color.Firebrick}
    ''' <summary>
    ''' The button row is added to Body by the first AddButton, so it follows any text box and error
    ''' label.
    ''' </summary>
    Private ReadOnly bar As New FlowLayoutPanel With {.AutoSize = True, .Anchor = AnchorStyles.Right}

    Protected Sub New(title As String, message As String)
        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Body.Controls.Add(New Label With {.Text = message, .AutoSize = True, .MaximumSize = New Size(420, 0)})
        Controls.Add(Body)
    End Sub

    Protected Function NewTextBox() As TextBox
        Dim box As New TextBox With {.Width = 420}
        Body.Controls.Add(box)
        ' Places the error label directly under the text box.
        Body.Controls.Add(ErrorLabel)
        Return box
    End Function

    Protected Function AddButton(caption As String, result As DialogResult, Optional onClick As EventHandler = Nothing) As Button
        ' Any result other than None closes the dialog on click. None keeps it open so the handler
        ' decides, as with the Activate, Extend and Transfer buttons.
        Dim b As New Button With {.Text = caption, .AutoSize = True, .DialogResult = result}
        If onClick IsNot Nothing Then AddHandler b.Click, onClick
        If bar.Parent Is Nothing Then Body.Controls.Add(bar)
        bar.Controls.Add(b)
        Return b
    End Function

    ' Opens the activation dialog; a successful activation closes this one with OK.
    Protected Sub ActivateClick(sender As Object, e As EventArgs)
        ' Shows the default Activation instance and reads its shared flag, which records the
        ' outcome of the latest attempt made in it.
        Activation.ShowDialog()
        If Activation.WasActivationSuccessful Then DialogResult = DialogResult.OK
    End Sub
End Class

Public Class Activation
    Inherits LicenceDialog
    ''' <summary>
    ''' Shared, so the dialog that opened Activation can read the outcome after ShowDialog returns.
    ''' </summary>
    Public Shared Property WasActivationSuccessful As Boolean
    Private ReadOnly keyBox As TextBox

    Public Sub New()
        MyBase.New("Activate Software", "Enter your licence key to activate the software on this computer.")
        keyBox = NewTextBox()
        ' Enter triggers ActivateKey; the None result keeps the dialog open after a failure so the
        ' error can be shown.
        AcceptButton = AddButton("Activate", DialogResult.None, AddressOf ActivateKey)
        CancelButton = AddButton("Cancel", DialogResult.Cancel)
    End Sub

    Public Sub SetErrorMessage(message As String)
        ErrorLabel.Text = message
    End Sub

    Private Sub ActivateKey(sender As Object, e As EventArgs)
        Dim result As OperationResult
        Try
            ' An exception from the service becomes a failure result, so its message is shown in
            ' the dialog.
            result = New LicenceService().Activate(keyBox.Text)
        Catch ex As Exception
            Logging.Logger.Error(ex, "Activation failed")
            result = OperationResult.Failure(ex.Message)
        End Try
        WasActivationSuccessful = result.IsSuccess
        If result.IsSuccess Then
            SetErrorMessage("")
            ' Closing with OK here lets ActivateClick find WasActivationSuccessful set and close
            ' its own dialog.
            DialogResult = DialogResult.OK
        Else
            SetErrorMessage(result.ErrorMessage)
        End If
    End Sub
End Class

Public Class DeactivationForm
    Inherits LicenceDialog
    Public Sub New()
        MyBase.New("Software Deactivated", "The licence on this computer has been deactivated (transferred). Activate the software to use it on this computer again.")
        ' OK can come only through ActivateClick; Exit or the close box give Cancel.
        AddButton("Activate...", DialogResult.None, AddressOf ActivateClick)
        CancelButton = AddButton("Exit", DialogResult.Cancel)
    End Sub
End Class

' OK only after a valid trial extension code from support (the trial restarts); Cancel exits.
Public Class TrialExpired
    Inherits LicenceDialog
    Private ReadOnly codeBox As TextBox

    Public Sub New()
        MyBase.New("Trial Expired", "Your trial period has ended. Activate the software with your licence key, or enter the trial extension code you received from support.")
        ' The code box is followed by the error label that ExtendClick fills.
        codeBox = NewTextBox()
        AddButton("Extend Trial", DialogResult.None, AddressOf ExtendClick)
        AddButton("Activate...", DialogResult.None, AddressOf ActivateClick)
        CancelButton = AddButton("Exit", DialogResult.Cancel)
    End Sub

    Private Sub ExtendClick(sender As Object, e As EventArgs)
        Try
            ' An invalid code and a thrown exception both end at the same message below.
            If TimeChecker.ValidateTrialExtensionCode(codeBox.Text.Trim()) Then
                ' The trial is extended only after the code has validated.
                TimeChecker.ExtendTrial()
                DialogResult = DialogResult.OK
                Return
            End If
        Catch ex As Exception
            Logging.Logger.Warn(ex, "Trial extension refused")
        End Try
        ErrorLabel.Text = "The trial extension code is not valid."
    End Sub
End Class

' OK only after a successful activation; anything else exits.
Public Class LicenceExpired
    Inherits LicenceDialog
    Public Sub New()
        MyBase.New("Licence Expired", "Your licence or trial period has expired. Activate the software with a licence key to continue.")
        ' Unlike TrialExpired, this dialog offers no code entry, only activation or exit.
        AddButton("Activate...", DialogResult.None, AddressOf ActivateClick)
        CancelButton = AddButton("Exit", DialogResult.Cancel)
    End Sub
End Class

' Abort after the licence was transferred (the caller exits the program).
Public Class ConfirmDeactivation
    Inherits LicenceDialog
    Public Sub New()
        MyBase.New("Transfer Licence", "Transferring the licence deactivates the software on this computer so it can be activated on another one. The program closes afterwards. Continue?")
        ' With no text box, the error label is added here to show server refusals.
        Body.Controls.Add(ErrorLabel)
        AddButton("Transfer Licence", DialogResult.None, AddressOf DeactivateClick)
        CancelButton = AddButton("Cancel", DialogResult.Cancel)
    End Sub

    Private Sub DeactivateClick(sender As Object, e As EventArgs)
        Dim result As OperationResult
        Try
            result = New LicenceService().Deactivate()
        Catch ex As Exception
            Logging.Logger.Error(ex, "Deactivation failed")
            result = OperationResult.Failure(ex.Message)
        End Try
        If result.IsSuccess Then
            MessageBox.Show("The licence has been deactivated on this computer. The program will now close.", Text)
            ' Abort, not OK, tells the caller that the licence is gone and the program must close.
            ' On failure the dialog stays open with the server's message.
            DialogResult = DialogResult.Abort
        Else
            ErrorLabel.Text = result.ErrorMessage
        End If
    End Sub
End Class
