' Stand-in for Active Directory (System.DirectoryServices.ActiveDirectory), whose Mono version throws
' NotImplementedException. The device's domain is the registry stand-in's
' HKLM\SYSTEM\CurrentControlSet\Services\Tcpip\Parameters value Domain; without one the device is in no domain.
Namespace System.DirectoryServices.ActiveDirectory

    Public Class ActiveDirectoryObjectNotFoundException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Domain
        Private ReadOnly name As String

        Private Sub New(name As String)
            Me.name = name
        End Sub

        Public Shared Function GetComputerDomain() As Domain
            Dim name = CStr(ReadValue("SYSTEM\CurrentControlSet\Services\Tcpip\Parameters", "Domain", Nothing))
            If String.IsNullOrEmpty(name) Then
                Throw New ActiveDirectoryObjectNotFoundException("The computer is not joined to a domain.")
            End If
            Return New Domain(name)
        End Function

        Public Overrides Function ToString() As String
            Return name
        End Function
    End Class

End Namespace
