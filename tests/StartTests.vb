''' <summary>Start, status on load, details, log, crash handler and DomainPrompt.</summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsTheSeedDeviceAsNotReadyForScanning()
        Using device As New Device()
            ' This is the seed as copied by Device, with Windows pinned at 6.1 and no value
            ' changed.
            Dim form = device.Start()
            Assert.Equal("SolmeVio - Beta v1.1.1", form.Text)
            Assert.NotNull(form.Icon)
            Assert.Equal(form.SUARed, form.UACStatusText.BackColor)
            Assert.Equal(form.SUARed, form.FWStatusText.BackColor)
            Assert.Contains("Windows Management Instrumentation (wmi) - Not Allowed", form.FWStatusText.Text)
            Assert.Contains("Remote Administration - Not Allowed", form.FWStatusText.Text)
            Assert.Equal(form.SUAGreen, form.SFSStatusText.BackColor)
            Assert.Equal(form.SUARed, form.FixAllStatusText.BackColor)
            ' UACStatusText belongs to the detail rows, hidden until the Show Details link is
            ' clicked.
            Assert.False(form.UACStatusText.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub StoppedFirewallServiceGivesYellow()
        Using device As New Device()
            ' MpsSvc is the Windows Firewall service; the ServiceController stub reads this Status
            ' value, and a stopped service gives yellow instead of a rule check.
            device.SetValue("SYSTEM\CurrentControlSet\Services\MpsSvc", "Status", "Stopped")
            Dim form = device.Start()
            Assert.Equal(form.SUAYellow, form.FWStatusText.BackColor)
            Assert.StartsWith("Cannot check Windows Firewall Settings because the service is not running.", form.FWStatusText.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ShowDetailsLinkTogglesTheDetailRows()
        Using device As New Device()
            Dim form = device.Start()
            ' Each click toggles the same link, so two clicks bring back the state seen after
            ' load.
            device.ClickLink()
            Assert.True(form.DisableUAC.Visible)
            Assert.Equal("Hide Details", form.ShowDetailsLbl.Text)
            device.ClickLink()
            Assert.False(form.DisableUAC.Visible)
            Assert.Equal("Show Details", form.ShowDetailsLbl.Text)
        End Using
    End Sub

    <Fact>
    Public Sub EveryStepGoesToSolmeVioLog()
        Using device As New Device()
            device.Start()
            ' Part of the logging finishes after Start returns; the loop pumps messages with
            ' DoEvents until the stat URL line appears or 20 seconds pass, and the assertions then
            ' run either way.
            Dim deadline = Date.Now.AddSeconds(20)
            Do Until device.Log().Contains("calling the stat URL.") OrElse Date.Now > deadline
                Application.DoEvents()
            Loop
            Dim log = device.Log()
            Assert.Contains("SolmeVio v1.1.1.0", log)
            Assert.Contains("UAC: Registry key not found our incorrect value.", log)
            ' The stat URL call is expected to fail in the test run, and that failure is logged
            ' rather than thrown.
            Assert.Contains("There was an error calling the stat URL.", log)
            Assert.Contains("Finished loading form.", log)
        End Using
    End Sub

    <Fact>
    Public Sub UnhandledExceptionShowsItsMessageAndIsLogged()
        Using device As New Device()
            device.Start()
            Dim boxShown = False
            ' A WinForms Timer ticks on the UI thread, so it runs while the crash message box
            ' holds its modal loop; it closes every modal form it finds and records that one was
            ' shown.
            Dim closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Modal).ToList()
                                            boxShown = True
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            Dim app = Global.SolmeVio.My.MyProject.Application
            ' OnUnhandledException is protected, so it is reached by reflection; False for
            ' exitApplication keeps the application running so the test can read the log
            ' afterwards.
            app.GetType().GetMethod("OnUnhandledException", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app, {New ApplicationServices.UnhandledExceptionEventArgs(False, New InvalidOperationException("boom"))})
            closer.Stop()
            Assert.True(boxShown)
            Assert.Contains("An application crash ocurred", device.Log())
            Assert.Contains("System.InvalidOperationException: boom", device.Log())
        End Using
    End Sub

    <Fact>
    Public Sub DomainPromptOpensWithItsNotice()
        ' There is no Device here: the form comes straight from My.Forms, no registry copy or
        ' version pin is set up, and it is closed by hand.
        Dim prompt = Global.SolmeVio.My.MyProject.Forms.DomainPrompt
        prompt.Show()
        Assert.Equal("There's a better way!", prompt.Text)
        Assert.NotNull(prompt.Icon)
        Assert.StartsWith("It looks like this device is on an Active Directory Domain." & vbCrLf, prompt.DomainMessage.Text)
        Assert.EndsWith("22635-use-group-policy-to-enforce-windows-firewall-configuration", prompt.DomainMessage.Text)
        prompt.Close()
    End Sub

End Class
