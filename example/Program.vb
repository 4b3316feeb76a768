Imports System.Configuration.Install

''' <summary>
''' Does the installer host's part, as Windows Installer or InstallUtil would: hands the custom
''' action the site folder as "Dir" and the IIS virtual directory as "Vdir", then runs Install and
''' Commit, or Rollback when Install fails.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: ExampleHost.exe <site folder> [virtual directory]")
            Return 2
        End If

        Dim installer As New Global.ApplicationInstaller.GalvaVik.Installer.ApplicationInstaller()
        installer.Context = New InstallContext()
        installer.Context.Parameters("Dir") = args(0)
        If args.Length > 1 Then
            installer.Context.Parameters("Vdir") = args(1)
        End If

        Dim state As New Hashtable()
        Try
            installer.Install(state)
        Catch
            installer.Rollback(state)
            Throw
        End Try
        installer.Commit(state)
        Return 0
    End Function

End Module
