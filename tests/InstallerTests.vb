Imports System.Configuration.Install
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

' Runs under Mono with MONO_REGISTRY_PATH set to a throwaway folder: each test empties its Software tree.
Public Class InstallerTests
    Implements IDisposable
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that owns the message loop, so it still fires
    ''' while a modal message box from Install is running its own loop.
    ''' </summary>
    Private ReadOnly boxCloser As New Timer With {.Interval = 200}
    ''' <summary>
    ''' Counts every form the timer closes; the missing-dir test expects exactly one.
    ''' </summary>
    Private boxesClosed As Integer

    ' Closes each message box that Install opens, so that Install goes on to throw.
    Public Sub New()
        ' Passing False means a missing Software key is not an error; starting empty is what lets
        ' InstalledKey find a single subkey at each level.
        Registry.LocalMachine.DeleteSubKeyTree("Software", False)
        AddHandler boxCloser.Tick, Sub()
                                       ' ToList copies OpenForms first, because closing a form
                                       ' removes it from that collection mid-loop.
                                       For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                                           form.Close()
                                           boxesClosed += 1
                                       Next
                                   End Sub
        boxCloser.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        boxCloser.Dispose()
    End Sub

    Private Shared Function NewInstaller(ParamArray parameters As String()) As CustomAction.Installer1
        Dim installer As New CustomAction.Installer1()
        installer.Context = New InstallContext()
        ' Parameters alternate name then value, so an odd count indexes past the end.
        For i = 0 To parameters.Length - 1 Step 2
            installer.Context.Parameters(parameters(i)) = parameters(i + 1)
        Next
        Return installer
    End Function

    ' The key Installer1 made: the one below Software, then the one below that.
    Private Shared Function InstalledKey() As RegistryKey
        Dim key = Registry.LocalMachine.OpenSubKey("Software")
        For level = 1 To 2
            ' Assert.Single fails the test unless exactly one subkey exists at this level.
            key = key.OpenSubKey(Assert.Single(key.GetSubKeyNames()))
        Next
        Return key
    End Function

    <Fact>
    Public Sub InstallWritesInstallRootAndFirstBoot()
        Dim installer = NewInstaller("name", "Test User", "dir", "/opt/Install Root/App")
        Dim state As New Hashtable()
        installer.Install(state)
        installer.Commit(state)

        Dim key = InstalledKey()
        Assert.Equal("/opt/Install Root/App", key.GetValue("InstallRoot"))
        Assert.Equal("True", key.GetValue("FirstBoot"))
    End Sub

    <Fact>
    Public Sub InstallWithoutDirShowsMessageAndThrows()
        ' With no dir parameter, Install raises one message box, which the timer closes, before
        ' throwing.
        Dim ex = Assert.Throws(Of InstallException)(Sub() NewInstaller("name", "Test User").Install(New Hashtable()))
        Assert.Equal(1, boxesClosed)
        Assert.Contains("(008,BBB,", ex.Message)
    End Sub
End Class
