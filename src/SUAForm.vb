' Checks and changes three Windows settings that decide whether this machine can be scanned
' remotely: the LocalAccountTokenFilterPolicy registry value, the Windows Firewall rules for WMI,
' Remote Administration and ICMP echo, and the ForceGuest value behind Simple File Sharing. Each
' check method fills a status text box and sets its background to one of the three form colours,
' and FixAllStatus then reads those colours back to build the summary box. The string from
' WindowsVersion picks the XP or newer branch in nearly every check and change method. The Fix
' buttons apply changes through the registry or netsh and then rerun FixAllStatus so every box is
' refreshed. On a domain-joined machine the Fix All button is relabelled and then opens a how-to
' page instead of changing anything.
Imports System.Runtime.InteropServices.Marshal
Imports System.Net
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports System.Management


Public Class SUAForm

    ''' <summary>
    ''' These colours are also state: FixAllStatus and FWStatus compare status box BackColor values
    ''' against them with =, so a box must be set to exactly these fields for the summary to count
    ''' it as green, red or yellow.
    ''' </summary>
    Public ReadOnly SUAGreen As Color = ColorTranslator.FromHtml("#8CC63F")
    Public ReadOnly SUARed As Color = ColorTranslator.FromHtml("#E65C5C")
    Public ReadOnly SUAYellow As Color = ColorTranslator.FromHtml("#FAF898")

    Const WMI_PRIMARY As Integer = 135
    Const WMI_SECONDARY As Integer = 445
    Const WMI_UDP As Integer = 137

    'From COM Interfaces INetFrameWorkFwRule.cs
    Const NET_FW_SCOPE_ALL As Integer = 0
    ''' <summary>
    ''' The scope, IP-version and action values below are matched against the COM firewall objects'
    ''' properties in FWStatusWin7 and FWStatusWinXP; the _NAME strings are what FWStatusWinXP
    ''' writes to the log for each matched value.
    ''' </summary>
    Const NET_FW_SCOPE_ALL_NAME As String = "All subnets"
    Const NET_FW_SCOPE_LOCAL_SUBNET As Integer = 1
    Const NET_FW_SCOPE_LOCAL_SUBNET_NAME As String = "Local subnet only"
    Const NET_FW_SCOPE_CUSTOM As Integer = 2
    Const NET_FW_SCOPE_CUSTOM_NAME As String = "Custom Scope (see RemoteAddresses)"

    Const NET_FW_RULE_DIR_IN As Integer = 1
    Const NET_FW_RULE_DIR_OUT As Integer = 2

    Const NET_FW_ACTION_BLOCK As Integer = 0
    Const NET_FW_ACTION_ALLOW As Integer = 1

    Const NET_FW_PROFILE_DOMAIN As Integer = 0
    Const NET_FW_PROFILE_DOMAIN_NAME As String = "Domain"
    Const NET_FW_PROFILE_STANDARD As Integer = 1
    Const NET_FW_PROFILE_STANDARD_NAME As String = "Standard"
    ''' <summary>
    ''' These PROFILE2 values are single bits, tested with And against the CurrentProfileTypes mask
    ''' in FWStatusWin7; for example a mask of 6 means both the private (2) and public (4) profiles
    ''' are current.
    ''' </summary>
    Const NET_FW_PROFILE2_DOMAIN As Integer = 1
    Const NET_FW_PROFILE2_PRIVATE As Integer = 2
    Const NET_FW_PROFILE2_PUBLIC As Integer = 4

    Const NET_FW_IP_VERSION_V4 As Integer = 0
    Const NET_FW_IP_VERSION_V4_NAME As String = "IPv4"
    Const NET_FW_IP_VERSION_V6 As Integer = 1
    Const NET_FW_IP_VERSION_V6_NAME As String = "IPv6"
    Const NET_FW_IP_VERSION_ANY As Integer = 2
    Const NET_FW_IP_VERSION_ANY_NAME As String = "ANY"

    Const NET_FW_IP_PROTOCOL_TCP As Integer = 6
    Const NET_FW_IP_PROTOCOL_TCP_NAME As String = "TCP"
    Const NET_FW_IP_PROTOCOL_UDP As Integer = 17
    Const NET_FW_IP_PROTOCOL_UDP_NAME As String = "UDP"

    'Strings for adjusting the machine. Values looked up from A or PC
    Const UAC_KEY_HIVE As String = "HKEY_LOCAL_MACHINE\"
    ''' <summary>
    ''' The hive and path are kept apart because My.Computer.Registry.SetValue needs the full name
    ''' (hive plus path) while LocalMachine.OpenSubKey in UACStatus takes the path alone.
    ''' </summary>
    Const UAC_KEY_PATH As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\policies\system"
    Const UAC_KEY_NAME As String = "LocalAccountTokenFilterPolicy"
    ''' <summary>
    ''' Joined with + into the full key name that both SFSStatus and SetSFS pass to
    ''' My.Computer.Registry.
    ''' </summary>
    Const SFS_KEY_HIVE As String = "HKEY_LOCAL_MACHINE\"
    Const SFS_KEY_PATH As String = "SYSTEM\CurrentControlSet\Control\Lsa"
    Const SFS_KEY_NAME As String = "ForceGuest"

    'Shows the host name and IP address of this device
    Private Sub GetIPAddress()
        Dim HostName As String = System.Net.Dns.GetHostName
        ' Shows only the first address the resolver returns for this host name, whatever its
        ' address family.
        Dim IPAddress As String = System.Net.Dns.GetHostEntry(HostName).AddressList(0).ToString
        FixAllStatusText.Text = "Host name is " & HostName & " and IP Address is " & IPAddress
    End Sub

    'Writes input line to event log with a timestamp prepended
    Sub LogWithTime(ByVal line)
        ' The parameter has no declared type, so the + concatenation relies on late binding; every
        ' entry is prefixed with the current date and time as a string.
        My.Application.Log.WriteEntry(CStr(Date.Now) + " - " + line)
    End Sub

    'Checks if device is a member of a logon domain
    Private Sub ShowDomainBox()
        'If in domain, show the message and open the GPO How-To
        Dim message As String = "It looks like this device is on an Active Directory Domain." & Environment.NewLine & _
        "While this tool can still adjust the settings for this machine, there's a more efficient method." & Environment.NewLine & _
        "Check out this how-to describing the steps to set up a Group Policy Object to make these changes across all of your devices." & Environment.NewLine & _
        "http://community.example/how_to/show/22635-use-group-policy-to-enforce-windows-firewall-configuration"
        ' Uses the MessageBox overload that takes a help path and keyword, so the dialog's Help
        ' button points at the same how-to page.
        MessageBox.Show(message, "There's a better way!", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "http://community.example/how_to/show/22635-use-group-policy-to-enforce-windows-firewall-configuration", "keyword")
        LogWithTime("Device is in a domain.  Prompting with domain info box.")
    End Sub

    ''' <summary>
    ''' Collapses the form to 245 pixels and hides the per-setting buttons and boxes; the label text
    ''' set here is what ShowDetailsLbl_LinkClicked reads to decide which way to toggle.
    ''' </summary>
    Private Sub HideDetails()
        LogWithTime("Hiding details section")
        UACStatusText.Hide()
        DisableUAC.Hide()
        SetFirewall.Hide()
        FWStatusText.Hide()
        DisableSFS.Hide()
        SFSStatusText.Hide()
        Me.ShowDetailsLbl.Text = "Show Details"
        Me.Height = 245
    End Sub

    ''' <summary>
    ''' Mirror of HideDetails: shows the per-setting controls, grows the form to 455 pixels and
    ''' flips the label text so the next click hides them again.
    ''' </summary>
    Private Sub ShowDetails()
        LogWithTime("Showing Details section")
        UACStatusText.Show()
        DisableUAC.Show()
        SetFirewall.Show()
        FWStatusText.Show()
        DisableSFS.Show()
        SFSStatusText.Show()
        Me.ShowDetailsLbl.Text = "Hide Details"
        Me.Height = 455
    End Sub

    'Checks the device's OS and returns a string as to which version of Windows it's running
    Private Function WindowsVersion() As String
        ' Stays empty when no branch matches; callers only test Contains("WinXP"), "Win7" or
        ' "Win8", so an empty result skips every version-specific branch.
        Dim osName As String = ""
        ' My.Computer.Info.OSVersion is a dotted string; parsing it into a Version gives Major and
        ' Minor for the comparisons below.
        Dim osVersion As New Version(My.Computer.Info.OSVersion)
        'Finds OS version of the device running the application. 5.* is WinXP, 6.0 is Vista/Server 2008, 6.1 is Win7, 6.2 and later is Win8
        If osVersion.Major = 5 Then
            osName = "WinXP"
        ElseIf osVersion.Major = 6 And osVersion.Minor <= 1 Then
            ' Major 6 with Minor 0 or 1 lands here, so 6.0 is also reported as "Win7"; for example
            ' 6.1 gives "Win7" and 5.1 gives "WinXP".
            osName = "Win7"
        ElseIf osVersion >= New Version(6, 2) Then
            ' Any version from 6.2 upward, such as 10.0, compares greater or equal and is reported
            ' as "Win8".
            osName = "Win8"
        End If
        Return osName
    End Function

    Private Function InDomain() As Boolean
        Try 'Finding a domain works or throws an error
            ' GetComputerDomain throws when the machine is not joined to a domain, so reaching the
            ' next line is the proof of membership.
            Dim Domain = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain.ToString
            LogWithTime("Device appears to be a member of domain " & Domain)
            Return True   'Return True, Exit Function
        Catch ex As Exception
            LogWithTime("Device is not connect to a domain.")
            Return False  'Return False, Exit Function
        End Try
    End Function

    Private Function FirewallServiceRunning() As Boolean
        'Finding Firewall or throwing an error
        Dim Services() = ServiceProcess.ServiceController.GetServices()
        For Each Service As ServiceProcess.ServiceController In Services
            If Service.DisplayName.Contains("Windows Firewall") Then

                ' Status is an enum and is matched through its name; a matching service in any
                ' other state (for example a pending state) is passed over and the scan continues.
                If Service.Status.ToString.Contains("Stopped") Then
                    LogWithTime("Firewall Service " & Service.DisplayName.ToString & " is Stopped. Returning False.")
                    Return False   'Return False, Exit Function
                ElseIf Service.Status.ToString.Contains("Running") Then
                    LogWithTime("Firewall Service " & Service.DisplayName.ToString & " is Running. Returning True.")
                    Return True    'Return True, Exit Function
                End If

            End If
        Next

        'If we get to this part of the function, we don't know the answer
        'Try to continue and make changes, worst case is an unnecessary Windows Firewall rule is allowed for these ports
        LogWithTime("Couldn't find the Windows Firewall service.  Returning False")
        ' Reached when no matching service is found or none is Stopped or Running; FWStatus then
        ' shows the yellow "service not running" message.
        Return False
    End Function

    ''' <summary>
    ''' Returns the display name of the first registered firewall product found enabled, or "None"
    ''' when the first product with a recognised state is disabled, when no product has a recognised
    ''' state, or when the WMI query fails.
    ''' </summary>
    Private Function ThirdPartyFirewall() As String
        Dim WMIName As String

        'Checking WindowsVersion to determine which WMI name to query
        If WindowsVersion.Contains("WinXP") Then
            ' XP exposes the Security Center classes under SecurityCenter, later versions under
            ' SecurityCenter2, and their FirewallProduct classes report state differently (see
            ' below).
            WMIName = "SecurityCenter"
        Else
            WMIName = "SecurityCenter2"
        End If

        LogWithTime("Attempting to query \root\" & WMIName & " for third party firewall.")
        Try
            Dim mgScope As New ManagementScope("\root\" & WMIName)
            ' Connect is called explicitly so that a missing namespace throws inside this Try and
            ' the function falls back to "None".
            mgScope.Connect()

            'WMI query to get list of Antivirus and/or Firewall products registered with the Windows Security Center
            Dim mgQuery As New Management.ManagementObjectSearcher(mgScope.Path.ToString, "Select * From FirewallProduct")
            Dim mgCollection As Management.ManagementObjectCollection = mgQuery.Get
            For Each mgObject As Management.ManagementObject In mgCollection

                Dim mgProduct As String = mgObject.GetPropertyValue("DisplayName").ToString

                'XP's WMI namespace \root\SecurityCenter has a different format than Win7's \root\SecurityCenter2
                If WMIName.Contains("SecurityCenter2") Then
                    ' ProductState is turned into a hex string and its second and third characters
                    ' are read; for example 266256 becomes "41010", whose Mid(2, 2) is "10", so
                    ' that product is reported as enabled.
                    Dim mgProductState As String = Hex(mgObject.GetPropertyValue("ProductState").ToString)
                    ' "10" and "11" count as enabled, "00" and "01" as disabled; any other pair
                    ' matches neither branch and the loop moves to the next product.
                    If Mid(mgProductState, 2, 2) = "10" Or Mid(mgProductState, 2, 2) = "11" Then
                        LogWithTime("Third party firewall found and enabled.  Returning " & mgProduct)
                        Return mgProduct
                    ElseIf Mid(mgProductState, 2, 2) = "00" Or Mid(mgProductState, 2, 2) = "01" Then
                        LogWithTime("Third party firewall " & mgProduct & " found but disabled. Returning None.")
                        Return "None"
                    End If

                Else
                    ' The XP class has a boolean enabled property; its string form is matched
                    ' against "True" and "False".
                    If mgObject.GetPropertyValue("enabled").ToString.Contains("True") Then
                        LogWithTime("Third party firewall found and enabled. Returning " & mgProduct)
                        Return mgProduct
                    ElseIf mgObject.GetPropertyValue("enabled").ToString.Contains("False") Then
                        LogWithTime("Third party firewall " & mgProduct & " found but disabled. Returning None.")
                        Return "None"
                    End If
                End If
            Next
        Catch ex As Exception
            LogWithTime("Unable to query WMI for a third party firewall.")
            Return "None"
        End Try

        ' Reached when the query returns no products or none has a recognised state.
        Return "None"
    End Function

    Private Sub ThirdPartyFWCheck()

        ' Any result containing "None" counts as no third-party firewall; otherwise the firewall
        ' status box is turned yellow, which FixAllStatus then reports as the mixed state.
        If Not ThirdPartyFirewall.Contains("None") Then
            ' The product name shown comes from a second call to ThirdPartyFirewall, which runs
            ' the WMI query again.
            FWStatusText.Text = "Detected " & ThirdPartyFirewall() & " running."
            FWStatusText.Text &= Environment.NewLine & "Check out this URL for information on which ports to open."
            FWStatusText.Text &= Environment.NewLine & "http://community.example/help/Configuring_AV_Firewall"
            FWStatusText.BackColor = SUAYellow
        End If

    End Sub

    ''' <summary>
    ''' Sends one asynchronous GET to a fixed address and only logs the outcome; nothing in the form
    ''' depends on the response.
    ''' </summary>
    Private Sub StatCall()
        Dim statClient As New System.Net.WebClient
        Dim URL As New Uri("http://link.example/183yXXQ")
        statClient.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
        ' The handler is attached before the download starts so the completion event always
        ' reaches StatCallConfirm.
        AddHandler statClient.DownloadStringCompleted, AddressOf StatCallConfirm
        LogWithTime("Calling " & URL.ToString & " for stat logging.")
        statClient.DownloadStringAsync(URL)
    End Sub

    Private Sub StatCallConfirm(ByVal Sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)
        ' Success is logged only when the request was neither cancelled nor failed; the downloaded
        ' text itself is ignored.
        If Not e.Cancelled And e.Error Is Nothing Then
            LogWithTime("Stat call complete ")
        Else
            LogWithTime("There was an error calling the stat URL.")
        End If
    End Sub

    ''' <summary>
    ''' Reruns all three checks and then derives the summary from the BackColor each check left on
    ''' its box, so those three calls must come first.
    ''' </summary>
    Private Sub FixAllStatus()
        UACStatus()
        FWStatus()
        SFSStatus()
        LogWithTime("Getting values of each settings check:")
        LogWithTime("UACStatusText: " & UACStatusText.BackColor.ToString & " FWStatusText: " & FWStatusText.BackColor.ToString & " SFSStatusText: " & SFSStatusText.BackColor.ToString)

        ' Domain membership overrides the colour summary; the button text set here is also the
        ' flag FixAll_Click reads to open the how-to instead of making changes.
        If InDomain() Then
            FixAllStatusText.Text = "It looks like this device is joined to an Active Directory domain."
            FixAllStatusText.Text &= Environment.NewLine & "This tool is able to adjust the settings, but there is a more efficient way!"
            FixAllStatusText.Text &= Environment.NewLine
            FixAllStatusText.Text &= Environment.NewLine & "Click the button to the left for more information."
            FixAllStatusText.Text &= Environment.NewLine & "Or click Show Details below to make the changes the hard way."

            FixAllStatusText.BackColor = SUAYellow
            FixAll.Text = "Show me the How-To"

        Else
            ' Resets the summary and button so that a previous domain or red state does not linger
            ' when the checks are rerun.
            FixAllStatusText.Text = ""
            FixAllStatusText.BackColor = Color.White
            FixAll.Text = "Fix All"

            ' Red wins: a single red box makes the summary red even if the other boxes are yellow
            ' or white.
            If UACStatusText.BackColor = SUARed Or FWStatusText.BackColor = SUARed Or SFSStatusText.BackColor = SUARed Then
                FixAllStatusText.Text = "There's at least one setting that would prevent Tallavel from scanning this device."
                FixAllStatusText.Text &= Environment.NewLine
                FixAllStatusText.Text &= Environment.NewLine & "Click Fix All to make all necessary changes, or click Show Details to only adjust the individual settings."
                FixAllStatusText.BackColor = SUARed
            ElseIf UACStatusText.BackColor = SUAGreen And FWStatusText.BackColor = SUAGreen And SFSStatusText.BackColor = SUAGreen Then
                FixAllStatusText.Text = "Everything looks good!  Try scanning this device from the Tallavel UI."
                FixAllStatusText.BackColor = SUAGreen
            Else
                ' Any other mix, such as a yellow firewall box or a white box left by an
                ' unrecognised Windows version, falls through to yellow.
                FixAllStatusText.Text = "Something is preventing us from checking all settings successfully.  Click Show Details for more information."
                FixAllStatusText.BackColor = SUAYellow
            End If
        End If

    End Sub

    ''' <summary>
    ''' Green means the LocalAccountTokenFilterPolicy value equals 1 or the OS is XP; a missing
    ''' value or any other number gives red.
    ''' </summary>
    Private Sub UACStatus()
        Dim UACKey As RegistryKey
        LogWithTime("UAC: Checking UAC status by looking for Registry Key - HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\policies\system\LocalAccountTokenFilterPolicy")

        ' Clearing first means a stale colour from an earlier run cannot survive if the branches
        ' below throw.
        UACStatusText.Text = ""
        UACStatusText.BackColor = Color.White

        If WindowsVersion().Contains("WinXP") Then
            LogWithTime("UAC - Windows XP Detected - UAC changes not necessary.")
            UACStatusText.Text = "This setting is only necessary on Windows Vista/7/8/2008/2012."
            UACStatusText.Text &= Environment.NewLine & "It doesn't look like you're running one of those versions, so all good here!"
            UACStatusText.BackColor = SUAGreen

        Else

            ' The comparison below is true when the value is absent or not equal to 1; for example
            ' a stored 0 makes the box red, and a stored 1 makes it green.
            UACKey = My.Computer.Registry.LocalMachine.OpenSubKey(UAC_KEY_PATH, True)
            'Checking if key exists, nothing exists, exist but value isn't 1
            If UACKey.GetValue(UAC_KEY_NAME) Is Nothing Or (Not (UACKey.GetValue(UAC_KEY_NAME) = 1)) Then
                LogWithTime("UAC: Registry key not found our incorrect value. Trying to update UACStatusText to RED.")
                UACStatusText.Text = "LocalAccountTokenFilterPolicy is missing or incorrect value"
                UACStatusText.BackColor = SUARed

            Else
                LogWithTime("UAC: Registry key found. Trying to update UACStatusText to GREEN.")
                UACStatusText.Text = "LocalAccountTokenFilterPolicy is present"
                UACStatusText.BackColor = SUAGreen
            End If
            ' The key handle is closed on both branches once the value has been read.
            UACKey.Close()

        End If
    End Sub

    'Adjusts UAC remote settings for device
    Private Sub SetUAC()
        ' Writes the value 1 under the policies\system key on every non-XP system; XP only gets a
        ' log line.
        LogWithTime("UAC: Attempting to create UAC Registry key - HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\policies\system\LocalAccountTokenFilterPolicy with value of 1")

        If WindowsVersion().Contains("WinXP") Then
            LogWithTime("UAC: Version detected as Windows XP.  Not making any changes.")
        Else

            'Creating UAC registry key
            Try
                ' SetValue with an Integer stores a DWORD and creates the key if it is absent;
                ' failures are logged rather than shown to the user.
                My.Computer.Registry.SetValue(UAC_KEY_HIVE & UAC_KEY_PATH, UAC_KEY_NAME, 1)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Error, "UAC: Error when attempting to set UAC registry key.")
            End Try
        End If

    End Sub

    'Checks network firewall to determine if Windows Management Instrumentation traffic is allowed
    Private Sub FWStatus()
        ' Reset so that text appended by FWStatusWin7 or FWStatusWinXP starts from an empty box.
        FWStatusText.Text = ""
        FWStatusText.BackColor = Color.White

        ' When the firewall service is not known to be running the rules are not read at all, and
        ' the box stays yellow.
        If Not FirewallServiceRunning() Then
            FWStatusText.Text = "Cannot check Windows Firewall Settings because the service is not running."
            FWStatusText.Text &= Environment.NewLine & "If this is intended then the scan should work."
            FWStatusText.Text &= Environment.NewLine & "If not then please start the Windows Firewall Service and run this tool again."

            FWStatusText.BackColor = SUAYellow
            Exit Sub

        ElseIf WindowsVersion.Contains("WinXP") Then
            ' XP uses the older HNetCfg.FwMgr interface, later versions the FwPolicy2 rules list;
            ' an empty version string runs neither and leaves the box white.
            FWStatusWinXP()

        ElseIf WindowsVersion.Contains("Win7") Or WindowsVersion.Contains("Win8") Then
            FWStatusWin7()

        End If

        ' A green result can still be downgraded to yellow if Security Center reports an enabled
        ' third-party firewall.
        If FWStatusText.BackColor = SUAGreen Then ThirdPartyFWCheck()

    End Sub

    ''' <summary>
    ''' Reads the FwPolicy2 rule list and decides green or red from the WMI, Remote Administration
    ''' and ICMP echo rules, but only when a current profile has the firewall on.
    ''' </summary>
    Private Sub FWStatusWin7()
        LogWithTime("FW: Checking firewall status using Windows 7 method.")
        Dim FwPolicy
        Dim CurrentProfiles
        Dim WMI
        Dim ICMP
        Dim RA
        Dim RARPCEP
        Dim CPD
        Dim Rules
        Dim Rule
        Dim Name

        FwPolicy = CreateObject("HNetCfg.FwPolicy2")
        CurrentProfiles = FwPolicy.CurrentProfileTypes
        ' WMI, ICMP and RA start True and are only cleared by a matching allow rule that is
        ' disabled, so a rule that is missing entirely still counts as allowed.
        WMI = True
        ICMP = True
        RA = True
        ' RARPCEP records whether any Remote Administration rule exists at all; when none does, RA
        ' is left out of the final decision.
        RARPCEP = False
        ' CPD becomes True if at least one current profile has the firewall enabled.
        CPD = False

        ' Each profile bit is tested against the current-profiles mask, and only then is that
        ' profile's FirewallEnabled read.
        If (CurrentProfiles And NET_FW_PROFILE2_DOMAIN) Then
            If FwPolicy.FirewallEnabled(NET_FW_PROFILE2_DOMAIN) = True Then
                CPD = True
                LogWithTime("FW: Domain profile is active")
            End If
        End If

        If (CurrentProfiles And NET_FW_PROFILE2_PRIVATE) Then
            If FwPolicy.FirewallEnabled(NET_FW_PROFILE2_PRIVATE) = True Then
                CPD = True
                LogWithTime("FW: Private profile is active")
            End If
        End If

        If (CurrentProfiles And NET_FW_PROFILE2_PUBLIC) Then
            If FwPolicy.FirewallEnabled(NET_FW_PROFILE2_PUBLIC) = True Then
                CPD = True
                LogWithTime("FW: Public profile is active")
            End If
        End If

        ' With no enabled current profile nothing can block the scan, so the box goes green and
        ' the rule list is never read.
        If Not CPD Then
            LogWithTime("FW: No Firewall profiles enabled.  Not checking rules")

            FWStatusText.Text = "No Firewall profiles are enabled.  The scan should be successful."
            FWStatusText.BackColor = SUAGreen
            Exit Sub
        End If

        Rules = FwPolicy.Rules

        ' Several rules can share a name; any one of them that is an allow rule and disabled
        ' clears the flag for its group.
        For Each Rule In Rules
            Name = Rule.Name
            'The value "ICMP" is specifically set for the specific file and print sharing rule
            If Name = "File and Printer Sharing (Echo Request - ICMPv4-In)" Then
                ' A rule counts against the check only when it is an allow rule that is disabled.
                ' Enabled is compared with the string "False" through late binding.
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    ICMP = False
                End If
            ElseIf Name = "Windows Management Instrumentation (ASync-In)" Then
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    WMI = False
                End If
            ElseIf Name = "Windows Management Instrumentation (WMI-Out)" Then
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    WMI = False
                End If
            ElseIf Name = "Windows Management Instrumentation (WMI-In)" Then
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    WMI = False
                End If
            ElseIf Name = "Windows Management Instrumentation (DCOM-In)" Then
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    WMI = False
                End If
            ElseIf Name = "Remote Administration (NP-In)" Then
                RARPCEP = True
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    RA = False
                End If
            ElseIf Name = "Remote Administration (RPC-EPMAP)" Then
                RARPCEP = True
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    RA = False
                End If
            ElseIf Name = "Remote Administration (RPC)" Then
                RARPCEP = True
                If Rule.Action = NET_FW_ACTION_ALLOW And Rule.Enabled = "False" Then
                    RA = False
                End If
            End If
        Next

        If WMI Then
            LogWithTime("FW: WMI Rule found.")
            FWStatusText.Text &= "Windows Management Instrumentation (wmi) - Allowed"
        Else
            LogWithTime("FW: WMI Rule missing.")
            FWStatusText.Text &= "Windows Management Instrumentation (wmi) - Not Allowed"
        End If

        If RARPCEP Then
            If RA Then
                LogWithTime("FW: Remote Administration rule found.")
                FWStatusText.Text &= Environment.NewLine & "Remote Administration - Allowed"
            Else
                LogWithTime("FW: Remote Administration rule missing.")
                FWStatusText.Text &= Environment.NewLine & "Remote Administration - Not Allowed"
            End If
        Else
            LogWithTime("FW: Remote Administration rule not found, so not checking it.")
        End If

        If ICMP Then
            LogWithTime("FW: ICMP Rule found.")
            FWStatusText.Text &= Environment.NewLine & "File and Printer Sharing (Echo Request - ICMPv4-In) - Allowed"
        Else
            LogWithTime("FW: ICMP Rule missing.")
            FWStatusText.Text &= Environment.NewLine & "File and Printer Sharing (Echo Request - ICMPv4-In) - Not Allowed"
        End If

        ' Green needs WMI and ICMP, plus RA only when a Remote Administration rule exists; for
        ' example WMI and ICMP True with no RA rules gives green, while the same with one disabled
        ' RA rule gives red.
        If Not RARPCEP And (WMI And ICMP) Then
            LogWithTime("FW: Updating FWStatusText as GREEN.")
            FWStatusText.BackColor = SUAGreen
        ElseIf RARPCEP And (WMI And ICMP And RA) Then
            LogWithTime("FW: Updating FWStatusText as GREEN.")
            FWStatusText.BackColor = SUAGreen
        Else
            LogWithTime("FW: Updating FWStatusText as RED.")
            FWStatusText.BackColor = SUARed
        End If
    End Sub

    ''' <summary>
    ''' On XP only the current profile's Remote Administration setting is checked: red when the
    ''' firewall is on and that setting is disabled, green otherwise.
    ''' </summary>
    Private Sub FWStatusWinXP()
        LogWithTime("FW: Checking firewall status using WinXP method.")
        Dim fwMgr
        Dim fwStatusString
        Dim RemoteAdminAllowed = True
        Dim fwProfile

        fwMgr = CreateObject("HNetCfg.FwMgr")
        ' The XP API exposes a single current profile, so only that one is inspected.
        fwProfile = fwMgr.LocalPolicy.CurrentProfile

        fwStatusString = ""

        ' With the firewall off, RemoteAdminAllowed stays True and the box goes green.
        If fwProfile.FirewallEnabled Then
            If Not fwProfile.RemoteAdminSettings.Enabled Then
                RemoteAdminAllowed = False
            End If
        End If

        If Not RemoteAdminAllowed Then
            LogWithTime("FW: Remote Administration Rule missing. Updating FWStatusText as RED.")
            FWStatusText.Text &= "Windows Firewall is enabled and Remote Administration rule is currently blocked."
            FWStatusText.BackColor = SUARed
        Else
            LogWithTime("FW: Remote Administration Rule found. Updating FWStatusText as GREEN.")
            FWStatusText.Text &= "Windows Firewall looks to be configured correctly."
            FWStatusText.BackColor = SUAGreen

            ' The IP version, scope and remote addresses are only gathered for the log; they never
            ' change the colour.
            Select Case fwProfile.RemoteAdminSettings.IpVersion
                Case NET_FW_IP_VERSION_V4
                    fwStatusString &= "Remote Administration IP Version: " & NET_FW_IP_VERSION_V4_NAME & vbNewLine
                Case NET_FW_IP_VERSION_V6
                    fwStatusString &= "Remote Administration IP Version: " & NET_FW_IP_VERSION_V6_NAME & vbNewLine
                Case NET_FW_IP_VERSION_ANY
                    fwStatusString &= "Remote Administration IP Version: " & NET_FW_IP_VERSION_ANY_NAME & vbNewLine
            End Select

            Select Case fwProfile.RemoteAdminSettings.Scope
                Case NET_FW_SCOPE_ALL
                    fwStatusString &= "Remote Administration Scope: " & NET_FW_SCOPE_ALL_NAME & Environment.NewLine
                Case NET_FW_SCOPE_LOCAL_SUBNET
                    fwStatusString &= "Remote Administration Scope: " & NET_FW_SCOPE_LOCAL_SUBNET_NAME & Environment.NewLine
                Case NET_FW_SCOPE_CUSTOM
                    fwStatusString &= "Remote Administration Scope: " & NET_FW_SCOPE_CUSTOM_NAME & Environment.NewLine
            End Select

            fwStatusString &= "Remote Administration RemoteAddresses: " & fwProfile.RemoteAdminSettings.RemoteAddresses & vbNewLine
            LogWithTime("FW: Firewall settings:" & fwStatusString)
            ' This note goes only to the log; the box still reads green.
            LogWithTime("FW: NOTE - Due to issues with WinXP settings reporting issues, it is possible that a GPO is specifying one machine/subnet and it is not reflected here. Have user run rsop.msc for more info")

        End If

    End Sub

    ''' <summary>
    ''' An empty version string matches neither branch, so no change is made.
    ''' </summary>
    Private Sub ChangeFWSettings()
        If WindowsVersion().Contains("WinXP") Then
            ChangeFWSettingsWinXP()
        ElseIf WindowsVersion().Contains("Win7") Or WindowsVersion().Contains("Win8") Then
            ChangeFWSettingsWin7()
        End If
    End Sub

    ''' <summary>
    ''' Runs netsh four times in a fixed order on one reused Process object: the WMI group, the
    ''' Remote Administration group, then the ICMPv4 and ICMPv6 echo rules; each run is drained to
    ''' completion before the next starts.
    ''' </summary>
    Private Sub ChangeFWSettingsWin7()
        'Create a Process Object and the ProcessStartInfo object
        'Define the command to run
        LogWithTime("FW: Attempting to change FW settings using Win7 method")
        Dim fwProcess As New Process()
        Dim processInfo As New ProcessStartInfo()

        'Program is FW related and has permissions to update and collects the stdout for logging
        'The Program is netsh
        'Command line options 
        'The menu coming from advfirewall        Command line selection
        'advfirewall firewall                    firewall
        'advfirewall firewall                    set rule group="windows management instrumentation (wmi)" new enable=yes
        'advfirewall firewall                    set rule name="File and Printer Sharing (Echo Request - ICMPv4-In)" new enable=yes
        'advfirewall firewall                    set rule name="File and Printer Sharing (Echo Request - ICMPv6-In)" new enable=yes
        'advfirewall firewall                    set rule group="remote administration" new enable=yes

        processInfo.Arguments = " advfirewall firewall set rule group=""windows management instrumentation (wmi)"" new enable=yes"
        ' The group name is quoted with doubled quotes because it contains spaces.
        processInfo.FileName = "netsh.exe"

        'Redirect stdout to process object so that it's not written to screen (Inline)
        processInfo.RedirectStandardOutput = True
        processInfo.RedirectStandardInput = True
        ' UseShellExecute must be False for the standard output redirection to be allowed.
        processInfo.UseShellExecute = False
        fwProcess.StartInfo = processInfo
        LogWithTime("FW: Running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)

        Try
            fwProcess.Start()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "FW: Error when running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)
        End Try

        'Write the command output to the log
        Dim fwErrors As String = ""
        ' ReadToEnd blocks until netsh closes its output, so this loop is what waits for each
        ' command to finish before the same object is started again.
        While fwProcess.HasExited = False
            LogWithTime(Environment.NewLine & fwProcess.StandardOutput.ReadToEnd())
        End While

        'Allow remote administration
        processInfo.Arguments = " advfirewall firewall set rule group=""remote administration"" new enable=yes"
        processInfo.FileName = "netsh.exe"
        ' The same ProcessStartInfo instance is reassigned with new arguments, so only Arguments
        ' changes between runs.
        fwProcess.StartInfo = processInfo
        LogWithTime("FW: Running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)

        Try
            fwProcess.Start()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "FW: Error when running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)
        End Try

        While fwProcess.HasExited = False
            LogWithTime(Environment.NewLine & fwProcess.StandardOutput.ReadToEnd())
        End While

        'Setting the rule to enable ICMPv4 allows devices to ping each other.
        processInfo.Arguments = " advfirewall firewall set rule name=""File and Printer Sharing (Echo Request - ICMPv4-In)"" new enable=yes"
        processInfo.FileName = "netsh.exe"
        fwProcess.StartInfo = processInfo
        LogWithTime("FW: Running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)

        Try
            fwProcess.Start()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "FW: Error when running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)
        End Try

        ' ICMPv4 and ICMPv6 are separate named rules, so each needs its own netsh call.
        While fwProcess.HasExited = False
            LogWithTime(Environment.NewLine & fwProcess.StandardOutput.ReadToEnd())
        End While

        'Setting the rule to enable ICMPv6 allows devices to ping each other.
        processInfo.Arguments = " advfirewall firewall set rule name=""File and Printer Sharing (Echo Request - ICMPv6-In)"" new enable=yes"
        processInfo.FileName = "netsh.exe"
        fwProcess.StartInfo = processInfo
        LogWithTime("FW: Running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)

        Try
            fwProcess.Start()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "FW: Error when running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)
        End Try

        While fwProcess.HasExited = False
            LogWithTime(Environment.NewLine & fwProcess.StandardOutput.ReadToEnd())
        End While

        'Write the output to the textBox
        FWStatusText.Text &= fwErrors
        ' Disposed only after the last of the four runs, since the object is reused across all of
        ' them.
        fwProcess.Dispose()

    End Sub

    ''' <summary>
    ''' Enables the Remote Administration service exception through the older netsh firewall context
    ''' that XP uses.
    ''' </summary>
    Private Sub ChangeFWSettingsWinXP()
        'Create a Process Object and the ProcessStartInfo object
        'Define the command to run
        LogWithTime("FW: Attempting to change FW settings using WinXP method")
        Dim fwProcess As New Process()
        Dim processInfo As New ProcessStartInfo()

        processInfo.Arguments = " firewall set service type=remoteadmin mode=enable"
        processInfo.FileName = "netsh.exe"

        'Redirect stdout to process object so that it's not written to screen (Inline)
        processInfo.RedirectStandardOutput = True
        processInfo.RedirectStandardInput = True
        processInfo.UseShellExecute = False
        fwProcess.StartInfo = processInfo
        LogWithTime("FW: Running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)

        Try
            fwProcess.Start()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "FW: Error when running command - " & processInfo.FileName.ToString & processInfo.Arguments.ToString)
        End Try

        'Write the command output to the log
        While fwProcess.HasExited = False
            ' Blocks on ReadToEnd until netsh closes its output, then logs everything it printed.
            LogWithTime(Environment.NewLine & fwProcess.StandardOutput.ReadToEnd())
        End While
        fwProcess.Dispose()
    End Sub

    'Checks user's registry to detect if SFS is enabled
    Private Sub SFSStatus()
        ' Green means ForceGuest reads 0 or the OS is not XP; any non-zero reading gives red.
        LogWithTime("SFS: Checking Simple File Sharing status by looking for Registry Key - HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Lsa\ForceGuest with value of 0")
        SFSStatusText.Text = ""
        SFSStatusText.BackColor = Color.White

        ' The setting only matters on XP, so every other version is reported green without reading
        ' the registry.
        If Not WindowsVersion().Contains("WinXP") Then
            LogWithTime("SFS: Detected version is not Windows XP.  No changes necessary.")
            SFSStatusText.Text = "This setting is only necessary on Windows XP/2003."
            SFSStatusText.Text &= Environment.NewLine & "It doesn't look like you're running one of those versions, so all good here!"
            SFSStatusText.BackColor = SUAGreen

        ElseIf My.Computer.Registry.GetValue(SFS_KEY_HIVE + SFS_KEY_PATH, SFS_KEY_NAME, 1) Then
            ' GetValue is called with a default of 1, so when the ForceGuest value is absent the
            ' default is read, the test is true and the box goes red; a stored 0 is false and
            ' gives green.
            LogWithTime("SFS: Registry key has incorrect value. Trying to update SFSStatusText to RED.")
            SFSStatusText.Text &= "Simple File Sharing is enabled"
            SFSStatusText.BackColor = SUARed

        Else
            LogWithTime("SFS: Registry key found. Trying to update SFSStatusText to GREEN.")
            SFSStatusText.Text &= "Simple File Sharing is disabled"
            SFSStatusText.BackColor = SUAGreen
        End If

    End Sub

    'Disable Simple File Sharing by setting the registry key
    Private Sub SetSFS()

        If Not WindowsVersion().Contains("WinXP") Then
            LogWithTime("SFS: Detected OS is not Windows XP.  Not making any changes.")
        Else

            Try
                ' Writes 0 to turn Simple File Sharing off; a failure is logged, and the recheck
                ' below shows whatever value is actually stored.
                My.Computer.Registry.SetValue(SFS_KEY_HIVE + SFS_KEY_PATH, SFS_KEY_NAME, 0)
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Error, "SFS: Error when attempting to set Simple File Sharing registry key.")
            End Try

            ' Refreshes the SFS box right away; the click handlers call FixAllStatus afterwards,
            ' which checks it again.
            SFSStatus()
        End If

    End Sub

    'Click this button to adjust all settings at once
    Private Sub FixAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FixAll.Click
        LogWithTime("Button Click: Fix All")

        ' The button text set by FixAllStatus is the mode switch: in a domain the click only opens
        ' the how-to page and changes nothing.
        If FixAll.Text = "Show me the How-To" Then
            LogWithTime("Opening GPO how-to since this device is a domain member.")
            System.Diagnostics.Process.Start("http://community.example/how_to/show/22635-use-group-policy-to-enforce-windows-firewall-configuration")
            Exit Sub
        End If

        ' Applies all three changes in turn; each one logs its own errors, so a failing step does
        ' not stop the next.
        SetUAC()
        ChangeFWSettings()
        SetSFS()
        ' Rechecks everything so the boxes and summary show the real state after the changes.
        FixAllStatus()

    End Sub

    Private Sub DisableUAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisableUAC.Click
        LogWithTime("Button Click: Fix UAC")
        ' Each detail button applies one change and then refreshes all three boxes and the
        ' summary, not just its own.
        SetUAC()
        FixAllStatus()

    End Sub

    'Call the change settings
    Private Sub SetFirewall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetFirewall.Click
        LogWithTime("Button Click: Fix Firewall")
        ' The firewall change itself picks the XP or newer method from the OS version.
        ChangeFWSettings()
        FixAllStatus()

    End Sub

    Private Sub DisableSFS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisableSFS.Click
        LogWithTime("Button Click: Fix Simple File Sharing")
        ' SetSFS already refreshes its own box; FixAllStatus also recomputes the summary.
        SetSFS()
        FixAllStatus()

    End Sub


    'Runs once -  stat call, initial checks and updates the status
    Private Sub SUAForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Custom location for the log file and the name of the log file

        Try
            ' The log location is set before the first LogWithTime so that every entry goes to the
            ' file in the user's home folder; on failure only a message box is shown and logging
            ' goes on with the default writer settings.
            My.Application.Log.DefaultFileLogWriter.CustomLocation = "C:\" & Environment.GetEnvironmentVariable("HOMEPATH")
            My.Application.Log.DefaultFileLogWriter.BaseFileName = "SolmeVio"
        Catch ex As Exception
            MessageBox.Show("Unable to save log to C:\" & Environment.GetEnvironmentVariable("HOMEPATH") & "\SolmeVio.log")
        End Try

        ' Writes a start marker and the application version to the log.
        LogWithTime("---------------Application Started at " & CStr(Date.Now) & "---------------")
        LogWithTime("SolmeVio v" & My.Application.Info.Version.ToString)

        Try
            ' The request is asynchronous and wrapped in Try so that a failure to start it cannot
            ' stop the form from loading.
            StatCall()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, " - Error calling stat URL.")
        End Try
        ' The initial checks run before the details are hidden, so the boxes are already filled
        ' when the user expands them.
        FixAllStatus()
        ' Starts collapsed; this also sets the label to "Show Details", which the link handler
        ' relies on.
        HideDetails()
        LogWithTime("Finished loading form.")

    End Sub

    Private Sub ShowDetailsLbl_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles ShowDetailsLbl.LinkClicked
        ' The label text is the only record of whether the details are shown, so it must match the
        ' strings set by HideDetails and ShowDetails.
        If ShowDetailsLbl.Text = "Show Details" Then
            ShowDetails()
        Else
            HideDetails()
        End If
    End Sub

End Class
