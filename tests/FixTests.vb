Imports Microsoft.Win32

''' <summary>The fix buttons and the firewall rules they rest on.</summary>
Public Class FixTests
    Const UACKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\policies\system"
    Const LsaKey As String = "SYSTEM\CurrentControlSet\Control\Lsa"

    <Fact>
    Public Sub DisableUACWritesTheTokenPolicy()
        Using device As New Device()
            Dim form = device.Start()
            ' The fix buttons sit in the detail rows, which stay hidden until the Show Details
            ' link is clicked.
            device.ClickLink()
            device.Click("Disable UAC for Remote Connections")
            Assert.Equal(1, device.GetValue(UACKey, "LocalAccountTokenFilterPolicy"))
            Assert.Equal(form.SUAGreen, form.UACStatusText.BackColor)
            Assert.Equal("LocalAccountTokenFilterPolicy is present", form.UACStatusText.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("6.1")>
    <InlineData("6.3.9600")>
    Public Sub SetFirewallRulesRunsNetshAndAllowsEveryRule(windowsVersion As String)
        Using device As New Device(windowsVersion)
            Dim form = device.Start()
            device.ClickLink()
            device.Click("Set Firewall Rules")
            Assert.Equal(form.SUAGreen, form.FWStatusText.BackColor)
            Assert.DoesNotContain("Not Allowed", form.FWStatusText.Text)
            Assert.Contains("Remote Administration - Allowed", form.FWStatusText.Text)
            ' The seed has nine rules in three groups, so at least one netsh call matched four of
            ' them, and netsh's output reaches SolmeVio.log.
            Assert.Contains("Updated 4 rule(s).", device.Log())
        End Using
    End Sub

    <Fact>
    Public Sub SetFirewallRulesOnXPEnablesRemoteAdministration()
        Using device As New Device("5.1")
            Dim form = device.Start()
            ' The seed starts red on XP, so the green after the click comes from the fix.
            Assert.Equal(form.SUARed, form.FWStatusText.BackColor)
            device.ClickLink()
            device.Click("Set Firewall Rules")
            Assert.Equal(form.SUAGreen, form.FWStatusText.BackColor)
            Assert.Equal("Windows Firewall looks to be configured correctly.", form.FWStatusText.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("5.1", 0)>
    <InlineData("6.1", 1)>
    <InlineData("10.0.19045.0", 1)>
    Public Sub DisableSimpleFileSharingWritesForceGuestOnXPOnly(windowsVersion As String, forceGuest As Integer)
        Using device As New Device(windowsVersion)
            Dim form = device.Start()
            device.ClickLink()
            device.Click("Disable Simple File Sharing")
            ' Expected ForceGuest is 0 on 5.1 but 1 on 6.1 and 10.0, yet SFS turns green on all
            ' three; 10.0.19045.0 also tries a four-part version.
            Assert.Equal(forceGuest, device.GetValue(LsaKey, "ForceGuest"))
            Assert.Equal(form.SUAGreen, form.SFSStatusText.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub FixAllMakesTheDeviceReady()
        Using device As New Device()
            Dim form = device.Start()
            ' Fix All is clicked without opening the details, so it must be visible on load.
            device.Click("Fix All")
            Assert.Equal(form.SUAGreen, form.FixAllStatusText.BackColor)
            Assert.Equal("Everything looks good!  Try scanning this device from the Tallavel UI.", form.FixAllStatusText.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("no Remote Administration rule", True)>
    <InlineData("a disabled block rule", True)>
    <InlineData("a disabled WMI allow rule", False)>
    Public Sub FirewallRulesDecideTheColour(situation As String, green As Boolean)
        Using device As New Device()
            device.AllowEveryRule()
            Dim wmiIn = "v2.10|Action=Allow|Active=FALSE|Dir=In|Name=Windows Management Instrumentation (WMI-In)|EmbedCtxt=Windows Management Instrumentation (WMI)|"
            Select Case situation
                Case "no Remote Administration rule"
                    Using rules = Registry.LocalMachine.OpenSubKey(RULES_KEY, True)
                        For Each id In {"RemoteAdmin-In-TCP", "RemoteAdmin-RPCSS-In-TCP", "RemoteAdmin-NP-In-TCP"}
                            ' DeleteValue throws when the value is missing, so this case also
                            ' needs these three ids in the seed.
                            rules.DeleteValue(id)
                        Next
                    End Using
                Case "a disabled block rule"
                    ' The text holds Allow only once, so Replace gives Action=Block, which FwRule
                    ' reads as action 0, still with Active=FALSE.
                    device.SetValue(RULES_KEY, "WMI-WINMGMT-In-TCP", wmiIn.Replace("Allow", "Block"))
                Case "a disabled WMI allow rule"
                    ' Same id as the block case, but as a disabled allow rule in the WMI group; of
                    ' the three cases only this one is expected red.
                    device.SetValue(RULES_KEY, "WMI-WINMGMT-In-TCP", wmiIn)
            End Select
            Dim form = device.Start()
            Assert.Equal(If(green, form.SUAGreen, form.SUARed), form.FWStatusText.BackColor)
        End Using
    End Sub

End Class
