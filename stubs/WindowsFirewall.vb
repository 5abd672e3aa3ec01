' Stand-ins for the Windows Firewall COM objects HNetCfg.FwPolicy2 (Vista/7/8) and HNetCfg.FwMgr (XP), which
' CreateObject finds here by their ProgId, and the firewall state they and the netsh stand-in share. The state
' is kept in the registry stand-in, under HKLM\SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy:
'   CurrentProfileTypes   the current profiles, as FwPolicy2's bit mask (1 domain, 2 private, 4 public)
'   DomainProfile, StandardProfile (private), PublicProfile   each with EnableFirewall, and on XP a
'                         RemoteAdminSettings key (Enabled, RemoteAddresses, IpVersion)
'   FirewallRules         one value per rule: "v2.10|Action=Allow|Active=FALSE|Dir=In|Name=...|EmbedCtxt=<group>|"
Imports System.Runtime.InteropServices

Public Module FirewallState
    Const POLICY_KEY As String = "SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy"
    Public Const RULES_KEY As String = POLICY_KEY & "\FirewallRules"

    ''' <summary>Reads a value of a key under HKLM and closes the key, so that what another process wrote is seen.</summary>
    Public Function ReadValue(key As String, name As String, defaultValue As Object) As Object
        Using opened = Registry.LocalMachine.OpenSubKey(key)
            Return If(opened Is Nothing, defaultValue, opened.GetValue(name, defaultValue))
        End Using
    End Function

    Public Function ProfileKey(profileType As Integer) As String
        Select Case profileType
            Case 1
                Return POLICY_KEY & "\DomainProfile"
            Case 2
                Return POLICY_KEY & "\StandardProfile"
            Case Else
                Return POLICY_KEY & "\PublicProfile"
        End Select
    End Function

    Public Function CurrentProfileTypes() As Integer
        Return CInt(ReadValue(POLICY_KEY, "CurrentProfileTypes", 0))
    End Function

    ''' <summary>XP has one current profile: the domain profile on the domain's network, else the standard one.</summary>
    Public Function XPCurrentProfileKey() As String
        Return ProfileKey(If((CurrentProfileTypes() And 1) <> 0, 1, 2))
    End Function

    Public Function Rules() As List(Of FwRule)
        Dim found As New List(Of FwRule)
        Using key = Registry.LocalMachine.OpenSubKey(RULES_KEY)
            For Each id In key.GetValueNames()
                found.Add(New FwRule(CStr(key.GetValue(id))))
            Next
        End Using
        Return found
    End Function

    ''' <summary>Enables every rule whose group (or name) is the given text, in any case. Returns how many matched.</summary>
    Public Function EnableRules(byGroup As Boolean, text As String) As Integer
        Dim matched = 0
        Using key = Registry.LocalMachine.OpenSubKey(RULES_KEY, True)
            For Each id In key.GetValueNames()
                Dim data = CStr(key.GetValue(id))
                Dim rule As New FwRule(data)
                If String.Equals(If(byGroup, rule.Grouping, rule.Name), text, StringComparison.OrdinalIgnoreCase) Then
                    matched += 1
                    key.SetValue(id, data.Replace("|Active=FALSE|", "|Active=TRUE|"))
                End If
            Next
        End Using
        Return matched
    End Function
End Module

Public Class FwRule
    Private ReadOnly fields As New Dictionary(Of String, String)

    Public Sub New(data As String)
        For Each field In data.Split("|"c)
            Dim pair = field.Split({"="c}, 2)
            If pair.Length = 2 Then fields(pair(0)) = pair(1)
        Next
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return fields("Name")
        End Get
    End Property

    Public ReadOnly Property Grouping As String
        Get
            Return If(fields.ContainsKey("EmbedCtxt"), fields("EmbedCtxt"), "")
        End Get
    End Property

    ''' <summary>NET_FW_ACTION_ALLOW (1) or NET_FW_ACTION_BLOCK (0).</summary>
    Public ReadOnly Property Action As Integer
        Get
            Return If(fields("Action") = "Allow", 1, 0)
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean
        Get
            Return fields("Active") = "TRUE"
        End Get
    End Property
End Class

<ProgId("HNetCfg.FwPolicy2")>
Public Class FwPolicy2
    Public ReadOnly Property CurrentProfileTypes As Integer
        Get
            Return FirewallState.CurrentProfileTypes()
        End Get
    End Property

    Public ReadOnly Property FirewallEnabled(profileType As Integer) As Boolean
        Get
            Return CInt(ReadValue(ProfileKey(profileType), "EnableFirewall", 0)) <> 0
        End Get
    End Property

    Public ReadOnly Property Rules As List(Of FwRule)
        Get
            Return FirewallState.Rules()
        End Get
    End Property
End Class

<ProgId("HNetCfg.FwMgr")>
Public Class FwMgr
    Public ReadOnly Property LocalPolicy As New FwLocalPolicy
End Class

Public Class FwLocalPolicy
    Public ReadOnly Property CurrentProfile As New FwProfile(XPCurrentProfileKey())
End Class

Public Class FwProfile
    Public ReadOnly Property FirewallEnabled As Boolean
    Public ReadOnly Property RemoteAdminSettings As FwRemoteAdminSettings

    Public Sub New(key As String)
        FirewallEnabled = CInt(ReadValue(key, "EnableFirewall", 0)) <> 0
        RemoteAdminSettings = New FwRemoteAdminSettings(key & "\RemoteAdminSettings")
    End Sub
End Class

Public Class FwRemoteAdminSettings
    Public ReadOnly Property Enabled As Boolean
    ''' <summary>NET_FW_IP_VERSION_ANY (2) unless the registry says otherwise.</summary>
    Public ReadOnly Property IpVersion As Integer
    Public ReadOnly Property RemoteAddresses As String

    Public Sub New(key As String)
        Enabled = CInt(ReadValue(key, "Enabled", 0)) <> 0
        IpVersion = CInt(ReadValue(key, "IpVersion", 2))
        RemoteAddresses = CStr(ReadValue(key, "RemoteAddresses", "*"))
    End Sub

    ''' <summary>NET_FW_SCOPE_ALL (0) for "*", NET_FW_SCOPE_LOCAL_SUBNET (1) for "LocalSubnet", else custom (2).</summary>
    Public ReadOnly Property Scope As Integer
        Get
            Select Case RemoteAddresses
                Case "*"
                    Return 0
                Case "LocalSubnet"
                    Return 1
                Case Else
                    Return 2
            End Select
        End Get
    End Property
End Class
