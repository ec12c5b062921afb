Imports System.Collections
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Runs clsInstaller.Install as InstallUtil calls it, on Mono's file-backed registry in a folder of
''' the tests' own.
''' </summary>
Public Class InstallerTests
    Const MSDDP = "SOFTWARE\Microsoft\MSDDP"
    Const SMSWiZ = "SOFTWARE\SMSWiZ"

    ''' <summary>
    ''' A folder named after the process id keeps the registry files of separate test runs apart.
    ''' </summary>
    Shared ReadOnly Store As String = Path.Combine(Path.GetTempPath(), "clsInstaller-tests-" & Process.GetCurrentProcess().Id)

    Shared Sub New()
        ' Set in the shared constructor so it is in place before any test reaches Registry.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Store)
    End Sub

    Public Sub New()
        ' xunit builds a new instance for each test, so every test starts with both keys absent;
        ' False stops a missing key from throwing.
        Registry.LocalMachine.DeleteSubKeyTree(MSDDP, False)
        Registry.LocalMachine.DeleteSubKeyTree(SMSWiZ, False)
    End Sub

    Private Shared Sub Install()
        ' Call is needed because a VB statement can't begin with New; the empty Hashtable is the
        ' install state.
        Call New clsInstaller.clsInstaller().Install(New Hashtable())
    End Sub

    Private Shared Function Record(Key As String) As Object
        ' CreateSubKey opens or creates the key, so a key without a record gives Nothing rather
        ' than failing.
        Return Registry.LocalMachine.CreateSubKey(Key).GetValue("sysref")
    End Function

    <Fact>
    Public Sub InstallWritesTheSameRecordIntoBothKeys()
        Install()
        Assert.False(String.IsNullOrEmpty(Record(MSDDP)))
        Assert.Equal(Record(MSDDP), Record(SMSWiZ))
    End Sub

    <Fact>
    Public Sub SecondInstallChangesNothing()
        Install()
        Dim First = Record(MSDDP)
        ' A record written again would hold a later time.
        Threading.Thread.Sleep(1100)
        Install()
        Assert.Equal(First, Record(MSDDP))
        Assert.Equal(First, Record(SMSWiZ))
    End Sub

    <Theory>
    <InlineData(MSDDP, SMSWiZ)>
    <InlineData(SMSWiZ, MSDDP)>
    Public Sub ARecordInOneKeyKeepsTheOtherEmpty(Held As String, Empty As String)
        ' A record already in one key is kept as it is, and the other key gets none.
        Registry.LocalMachine.CreateSubKey(Held).SetValue("sysref", "earlier record")
        Install()
        Assert.Equal("earlier record", Record(Held))
        Assert.Null(Record(Empty))
    End Sub

    <Fact>
    Public Sub AFailedInstallShowsItsMessage()
        ' A file where the SMSWiZ key's folder belongs makes reading the registry fail.
        Dim Blocker = Path.Combine(Directory.CreateDirectory(Path.Combine(Store, "LocalMachine", "software")).FullName, "smswiz")
        File.WriteAllText(Blocker, "")
        Dim Shown As String = Nothing
        ' Install blocks on a modal message box; this Windows Forms timer ticks on the loop that
        ' box pumps, so its handler can read the text and close it.
        Dim Closer As New Timer With {.Interval = 100}
        AddHandler Closer.Tick, Sub()
                                    ' Ticks that come before the box opens do nothing.
                                    If Application.OpenForms.Count = 0 Then Return
                                    Dim Box = Application.OpenForms(0)
                                    ' Mono's message box keeps its text in this field.
                                    Shown = Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)
                                    Box.Close()
                                End Sub
        Try
            Closer.Start()
            Install()
        Finally
            Closer.Dispose()
            ' The blocking file is removed even on failure, so later tests can read the registry
            ' again.
            File.Delete(Blocker)
        End Try
        ' If no box ever opened, Shown stays Nothing and this fails.
        Assert.Equal("Failed to install program", Shown)
    End Sub
End Class
