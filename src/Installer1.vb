Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Configuration.Install

<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer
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

        On Error GoTo ErrExit

        Dim name As String = Context.Parameters("name")
        Dim installDir As String = Context.Parameters("dir")

        Dim keyRoot2 As RegistryKey = Nothing
        Dim val_firstboot As String = "True"

        Dim security2 As RegistrySecurity = Nothing
        Dim rule2 As RegistryAccessRule = Nothing

        Dim errstep As String = "001"
        Dim errstep2 As String = "000"
        Dim errmsg As String = "  "
        Dim root As String

        root = "Software" & "\" & REG_KEY_COMPANY & "\" & REG_KEY_APPNAME

        errstep = "002"
        rule2 = New RegistryAccessRule("Everyone", RegistryRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow)
        If rule2 Is Nothing Then
            Throw New InstallException("インストール中にエラーが発生しました(000)。")
        End If

        errstep = "003"
        keyRoot2 = Registry.LocalMachine.OpenSubKey(root, True)

        errstep = "004"
        If Not keyRoot2 Is Nothing Then
            errstep2 = "AAA"
            security2 = keyRoot2.GetAccessControl(AccessControlSections.All)
            security2.AddAccessRule(rule2)
            keyRoot2.SetAccessControl(security2)
        Else
            errstep2 = "BBB"
            security2 = New RegistrySecurity()
            security2.AddAccessRule(rule2)
            keyRoot2 = Registry.LocalMachine.CreateSubKey(root, RegistryKeyPermissionCheck.ReadWriteSubTree, security2)
        End If

        errstep = "007"
        If keyRoot2 Is Nothing Then
            Throw New InstallException("インストール中にエラーが発生しました(001)。")
        End If

        errstep = "008"
        errmsg = REG_VAL_INSTALLROOT & ":" & installDir & ":" & val_firstboot & ":" & CShort(1) & ":" & root
        keyRoot2.SetValue(REG_VAL_INSTALLROOT, installDir, RegistryValueKind.String)

        errstep = "009"
        errmsg = REG_VAL_FIRSTBOOT & ":" & val_firstboot & ":" & CShort(1) & ":" & root
        keyRoot2.SetValue(REG_VAL_FIRSTBOOT, val_firstboot, RegistryValueKind.String)

        errstep = "010"
        keyRoot2.Close()
        keyRoot2 = Nothing


        errstep = "011"
        If Not rule2 Is Nothing Then
            rule2 = Nothing
        End If
        If security2 Is Nothing Then
            Exit Sub
        Else
            security2 = Nothing
        End If
        Exit Sub
ErrExit:
        errmsg = Err.Description
        If Not keyRoot2 Is Nothing Then
            keyRoot2.Close()
            keyRoot2 = Nothing
        End If

        If Not rule2 Is Nothing Then
            rule2 = Nothing
        End If

        If Not security2 Is Nothing Then
            security2 = Nothing
        End If

        MsgBox("インストール中にエラーが発生しました。(" & errstep & "," & errstep2 & "," & errmsg & ")")
        Throw New InstallException("インストール中にエラーが発生しました。(" & errstep & "," & errstep2 & "," & errmsg & ")")

    End Sub

    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)
    End Sub

    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        MyBase.Rollback(savedState)
    End Sub

End Class
