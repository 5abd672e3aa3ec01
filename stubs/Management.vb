' Stand-in for WMI (System.Management), whose Mono version throws NotImplementedException. A namespace such as
' root\SecurityCenter2 is the registry stand-in's key HKLM\SOFTWARE\Microsoft\Wbem\root\SecurityCenter2; each
' instance of a class is a subkey of <namespace>\<class>, and its values are the instance's properties.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementException
        Inherits SystemException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementScope
        Public ReadOnly Property Path As String

        Public Sub New(path As String)
            Me.Path = path
        End Sub

        Public Sub Connect()
            Using key = OpenWbemKey(Path)
                If key Is Nothing Then Throw New ManagementException("Invalid namespace " & Path)
            End Using
        End Sub

        Friend Shared Function OpenWbemKey(path As String) As RegistryKey
            Return Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Wbem\" & path.Trim("\"c))
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly scopePath As String
        Private ReadOnly query As String

        Public Sub New(scopePath As String, query As String)
            Me.scopePath = scopePath
            Me.query = query
        End Sub

        ''' <summary>Answers "Select * From [class]" with every instance of that class.</summary>
        Public Function [Get]() As ManagementObjectCollection
            ' This stub answers only Select * From with one class name; any other WQL, such as a
            ' Where clause, throws ManagementException here, where WMI would run it.
            Dim className = Regex.Match(query, "^\s*select\s+\*\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase).Groups(1).Value
            If className = "" Then Throw New ManagementException("Invalid query " & query)
            Dim instances As New List(Of ManagementObject)
            Using classKey = ManagementScope.OpenWbemKey(scopePath & "\" & className)
                ' An unknown class gives an empty collection here, where WMI throws
                ' ManagementException (Invalid class).
                If classKey IsNot Nothing Then
                    For Each name In classKey.GetSubKeyNames()
                        Using instance = classKey.OpenSubKey(name)
                            instances.Add(New ManagementObject(instance))
                        End Using
                    Next
                End If
            End Using
            Return New ManagementObjectCollection(instances)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits ReadOnlyCollection(Of ManagementObject)

        Friend Sub New(instances As IList(Of ManagementObject))
            MyBase.New(instances)
        End Sub
    End Class

    Public Class ManagementObject
        Private ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(instance As RegistryKey)
            For Each name In instance.GetValueNames()
                properties(name) = instance.GetValue(name)
            Next
        End Sub

        Public Function GetPropertyValue(propertyName As String) As Object
            If Not properties.ContainsKey(propertyName) Then Throw New ManagementException("Not found: " & propertyName)
            Return properties(propertyName)
        End Function
    End Class

End Namespace
