Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' Registers an installation with the setup runtime (RunInstaller) and, during Install, writes the
''' install directory and a first-boot flag under a company and application subkey of HKLM\Software,
''' granting Everyone full control of that key. Install uses unstructured error handling: errstep
''' and errstep2 record how far it got, and any failure closes the key, shows a message box and
''' rethrows as InstallException. Commit and Rollback only call the base class.
''' </summary>
<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer
    ''' <summary>
    ''' Joined with REG_KEY_APPNAME into the path Software\&lt;company&gt;\&lt;app&gt; under HKLM.
    ''' </summary>
    Private Const REG_KEY_COMPANY As String = "Geographic Information Research"
    Private Const REG_KEY_APPNAME As String = "SurveyPlan 7"

    Private Const REG_VAL_INSTALLROOT As String = "InstallRoot"
    Private Const REG_VAL_FIRSTBOOT As String = "FirstBoot"
    Private Const REG_VAL_LASTAPPVER As String = "LastAppVersion"

    Public Sub New()
        MyBase.New()

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        ' Errors raised by the Throw statements below also land at ErrExit, so they are rewrapped
        ' with step codes.
        On Error GoTo ErrExit

        Dim name As String = Context.Parameters("name")
        Dim installDir As String = Context.Parameters("dir")

        Dim keyRoot As RegistryKey = Nothing
        Dim val_firstboot As String = "True"

        Dim security As RegistrySecurity = Nothing
        Dim rule As RegistryAccessRule = Nothing

        ' The final message shows these as, e.g., "(008,AAA,...)", meaning the key already existed
        ' and writing InstallRoot failed.
        Dim errstep As String = "001"
        Dim errstep2 As String = "000"
        Dim errmsg As String = "  "
        Dim root As String

        root = "Software" & "\" & REG_KEY_COMPANY & "\" & REG_KEY_APPNAME

        errstep = "002"
        ' Without inheritance flags the rule covers only this key itself, not its subkeys.
        rule = New RegistryAccessRule("Everyone", RegistryRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow)
        If rule Is Nothing Then
            Throw New InstallException("インストール中にエラーが発生しました(000)。")
        End If

        errstep = "003"
        ' OpenSubKey returns Nothing when the key is absent, which selects the create branch
        ' below.
        keyRoot = Registry.LocalMachine.OpenSubKey(root, True)

        errstep = "004"
        If Not keyRoot Is Nothing Then
            errstep2 = "AAA"
            ' The existing ACL is read, extended and written back, so its earlier entries are
            ' kept.
            security = keyRoot.GetAccessControl(AccessControlSections.All)
            security.AddAccessRule(rule)
            keyRoot.SetAccessControl(security)
        Else
            errstep2 = "BBB"
            security = New RegistrySecurity()
            security.AddAccessRule(rule)
            ' The ACL holds only the Everyone rule and is applied as the key is created.
            keyRoot = Registry.LocalMachine.CreateSubKey(root, RegistryKeyPermissionCheck.ReadWriteSubTree, security)
        End If

        errstep = "007"
        If keyRoot Is Nothing Then
            Throw New InstallException("インストール中にエラーが発生しました(001)。")
        End If

        errstep = "008"
        errmsg = REG_VAL_INSTALLROOT & ":" & installDir & ":" & val_firstboot & ":" & RegistryValueKind.String & ":" & root
        ' The directory comes from the "dir" installer parameter.
        keyRoot.SetValue(REG_VAL_INSTALLROOT, installDir, RegistryValueKind.String)

        errstep = "009"
        errmsg = REG_VAL_FIRSTBOOT & ":" & val_firstboot & ":" & RegistryValueKind.String & ":" & root
        keyRoot.SetValue(REG_VAL_FIRSTBOOT, val_firstboot, RegistryValueKind.String)

        errstep = "010"
        keyRoot.Close()
        keyRoot = Nothing


        errstep = "011"
        If Not rule Is Nothing Then
            rule = Nothing
        End If
        If security Is Nothing Then
            Exit Sub
        Else
            security = Nothing
        End If
        Exit Sub
ErrExit:
        ' Err.Description replaces any detail stored in errmsg earlier.
        errmsg = Err.Description
        If Not keyRoot Is Nothing Then
            keyRoot.Close()
            keyRoot = Nothing
        End If

        If Not rule Is Nothing Then
            rule = Nothing
        End If

        If Not security Is Nothing Then
            security = Nothing
        End If

        ' The message box appears before the exception, so the user sees the step codes even if
        ' setup only reports a generic failure.
        MsgBox("インストール中にエラーが発生しました。(" & errstep & "," & errstep2 & "," & errmsg & ")")
        Throw New InstallException("インストール中にエラーが発生しました。(" & errstep & "," & errstep2 & "," & errmsg & ")")

    End Sub

    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)
    End Sub

    ''' <summary>
    ''' No registry cleanup is done here; the base class handles the rest of the rollback.
    ''' </summary>
    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        MyBase.Rollback(savedState)
    End Sub

End Class
