''' <summary>Domain membership and third-party firewalls.</summary>
Public Class DomainAndThirdPartyTests
    ''' <summary>
    ''' {0} is the WMI namespace; the doubled braces are String.Format's escape for literal braces.
    ''' The Management stub reads this key as one FirewallProduct instance.
    ''' </summary>
    Const Products As String = "SOFTWARE\Microsoft\Wbem\root\{0}\FirewallProduct\{{D68DDC3A-831F-4fae-9E44-DA132C1ACF46}}"

    <Fact>
    Public Sub DomainMemberIsSentToTheHowTo()
        Using device As New Device()
            ' The Active Directory stub reads this value, so GetComputerDomain returns
            ' corp.example instead of throwing.
            device.SetValue("SYSTEM\CurrentControlSet\Services\Tcpip\Parameters", "Domain", "corp.example")
            Dim form = device.Start()
            Assert.Equal(form.SUAYellow, form.FixAllStatusText.BackColor)
            Assert.StartsWith("It looks like this device is joined to an Active Directory domain.", form.FixAllStatusText.Text)
            Assert.Equal("Show me the How-To", form.FixAll.Text)
            Assert.Contains("Device appears to be a member of domain corp.example", device.Log())
        End Using
    End Sub

    <Theory>
    <InlineData(266240, True)>
    <InlineData(262144, False)>
    Public Sub EnabledThirdPartyFirewallTurnsAGreenFirewallYellow(productState As Integer, yellow As Boolean)
        Using device As New Device()
            ' With every seed rule enabled, only the third-party product can turn the firewall
            ' status from green to yellow.
            device.AllowEveryRule()
            device.SetValue(String.Format(Products, "SecurityCenter2"), "displayName", "Contoso Firewall")
            ' 266240 and 262144 differ only by 4096 (0x1000), so that bit alone decides the
            ' expected colour and message.
            device.SetValue(String.Format(Products, "SecurityCenter2"), "productState", productState)
            Dim form = device.Start()
            Assert.Equal(If(yellow, form.SUAYellow, form.SUAGreen), form.FWStatusText.BackColor)
            Assert.Equal(yellow, form.FWStatusText.Text.StartsWith("Detected Contoso Firewall running."))
        End Using
    End Sub

    <Fact>
    Public Sub XPReadsTheSecurityCenterNamespace()
        Using device As New Device("5.1")
            device.SetValue(XPCurrentProfileKey() & "\RemoteAdminSettings", "Enabled", 1)
            ' On 5.1 the product comes from root\SecurityCenter, with enabled in place of
            ' productState.
            device.SetValue(String.Format(Products, "SecurityCenter"), "displayName", "Contoso Firewall")
            device.SetValue(String.Format(Products, "SecurityCenter"), "enabled", "True")
            Dim form = device.Start()
            Assert.Equal(form.SUAYellow, form.FWStatusText.BackColor)
            Assert.StartsWith("Detected Contoso Firewall running.", form.FWStatusText.Text)
        End Using
    End Sub

End Class
