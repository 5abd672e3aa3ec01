' Stand-in for netsh.exe: carries out the commands that ChangeFWSettingsWin7 and ChangeFWSettingsWinXP send,
' on the firewall state that the firewall stand-ins read from the registry stand-in.
Imports System.Text.RegularExpressions

Module Netsh

    Function Main(args As String()) As Integer
        Dim command = String.Join(" ", args)
        ' Only this rule command and the XP remoteadmin command are carried out; netsh itself
        ' accepts many more.
        Dim setRule = Regex.Match(command, "^advfirewall firewall set rule (group|name)=(.+) new enable=yes$", RegexOptions.IgnoreCase)
        If setRule.Success Then
            Dim updated = EnableRules(setRule.Groups(1).Value.ToLower() = "group", setRule.Groups(2).Value)
            If updated = 0 Then
                Console.WriteLine("No rules match the specified criteria.")
                Return 1
            End If
            Console.WriteLine("Updated " & updated & " rule(s).")
            Console.WriteLine("Ok.")
            Return 0
        ElseIf String.Equals(command, "firewall set service type=remoteadmin mode=enable", StringComparison.OrdinalIgnoreCase) Then
            Using key = Registry.LocalMachine.CreateSubKey(XPCurrentProfileKey() & "\RemoteAdminSettings")
                key.SetValue("Enabled", 1)
            End Using
            Console.WriteLine("Ok.")
            Return 0
        End If
        Console.WriteLine("The following command was not found: " & command & ".")
        Return 1
    End Function

End Module
