''' <summary>
''' Shows Form1 as built on a fresh machine and checks that its title reports a trial with 13 or 14
''' days left, and that log import is enabled.
''' </summary>
Public Class StartTests
    Implements IClassFixture(Of StandInService)

    <Fact>
    Public Sub FreshMachineStartsInTrialWithDaysLeftInTitle()
        Ui.Run(Sub()
                   Dim f = My.MyProject.Forms.Form1
                   f.Show()
                   Assert.Matches("Version \d+\.\d+\.\d+ \(Trial 1[34] days remaining\)", f.Text)
                   Assert.True(f.ImportLogButton.Enabled)
               End Sub)
    End Sub
End Class
