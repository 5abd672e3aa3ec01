Imports System.Collections
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts each test on a fresh copy of the registry seed (stubs/registry), with the Windows version pinned (6.1, Windows 7,
''' unless the test names another, so no test reads the machine's kernel version), and shows SUAForm as the program
''' does. Mono reads MONO_REGISTRY_PATH and the OS version once and caches open registry keys, so those are reset here;
''' netsh.exe, built beside the tests, is put on PATH.
''' </summary>
Public Class Device
    Implements IDisposable

    Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
    Shared ReadOnly KeyHandler As Type = GetType(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
    Shared ReadOnly OSVersionField As FieldInfo = GetType(Environment).GetField("os", Hidden)
    ReadOnly realOS As OperatingSystem = Environment.OSVersion
    ReadOnly logStart As Long
    Public Form As SUAForm

    Shared Sub New()
        Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Sub New(Optional windowsVersion As String = "6.1")
        Dim copy = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        FileIO.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/registry"), copy)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", copy)
        KeyHandler.GetField("machine_store", Hidden).SetValue(Nothing, copy)
        For Each cache In {"key_to_handler", "dir_to_handler"}
            CType(KeyHandler.GetField(cache, Hidden).GetValue(Nothing), Hashtable).Clear()
        Next
        OSVersionField.SetValue(Nothing, New OperatingSystem(realOS.Platform, New Version(windowsVersion)))
        logStart = If(File.Exists(LogFile), New FileInfo(LogFile).Length, 0)
    End Sub

    Public Sub SetValue(key As String, name As String, value As Object)
        Registry.SetValue("HKEY_LOCAL_MACHINE\" & key, name, value)
    End Sub

    ''' <summary>Enables the seed's nine firewall rules, as the netsh stand-in does.</summary>
    Public Sub AllowEveryRule()
        For Each group In {"Windows Management Instrumentation (WMI)", "Remote Administration", "File and Printer Sharing"}
            EnableRules(True, group)
        Next
    End Sub

    Public Function GetValue(key As String, name As String) As Object
        Return Registry.GetValue("HKEY_LOCAL_MACHINE\" & key, name, Nothing)
    End Function

    ''' <summary>Shows the program's main form, My.Forms.SUAForm, which runs every check on Load.</summary>
    Public Function Start() As SUAForm
        Form = Global.SolmeVio.My.MyProject.Forms.SUAForm
        Form.Show()
        Return Form
    End Function

    Public Sub ClickLink()
        Dim link = Form.ShowDetailsLbl
        GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
    End Sub

    Public Sub Click(buttonText As String)
        Form.Controls.OfType(Of Button)().Single(Function(b) b.Text = buttonText).PerformClick()
    End Sub

    Public Shared ReadOnly Property LogWriter As Microsoft.VisualBasic.Logging.FileLogTraceListener
        Get
            Return Global.SolmeVio.My.MyProject.Application.Log.DefaultFileLogWriter
        End Get
    End Property

    Shared ReadOnly LogFile As String = Path.Combine(Path.GetDirectoryName(LogWriter.FullLogFileName), "SolmeVio.log")

    ''' <summary>What this test wrote to SolmeVio.log.</summary>
    Public Function Log() As String
        LogWriter.Flush()
        Using reader As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            reader.BaseStream.Seek(logStart, SeekOrigin.Begin)
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form?.Close()
        OSVersionField.SetValue(Nothing, realOS)
    End Sub
End Class
