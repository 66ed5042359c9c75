' Stands in for the installer host (Windows Installer or InstallUtil): hands each
' /key=value argument to Installer1 as a context parameter, then installs and commits,
' or rolls back when the install fails.
Imports System.Configuration.Install

Module Program
    Function Main(args As String()) As Integer
        Dim installer As New CustomAction.Installer1()
        installer.Context = New InstallContext()
        For Each arg In args
            Dim pair = arg.Substring(1).Split({"="c}, 2)
            installer.Context.Parameters(pair(0)) = pair(1)
        Next
        Dim state As New Hashtable()
        Try
            installer.Install(state)
            installer.Commit(state)
        Catch ex As InstallException
            installer.Rollback(state)
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine("The install completed.")
        Return 0
    End Function
End Module
