' Runs as a setup custom action that adapts a deployed web application to the virtual directory it
' was installed under. Install reads the Dir and Vdir context parameters. It then updates the IIS
' virtual directory settings, rewrites namespace-based paths in Web.config to the virtual
' directory name, and finally shows a dialog for any database connections found in that same file.
' Each step works on Web.config as the earlier steps left it.
Imports System
Imports System.Web
Imports System.Collections
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Resources
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' RunInstaller(True) lets installer tools and setup custom actions find and run this class.
''' </summary>
<System.ComponentModel.RunInstallerAttribute(True)> Public Class ApplicationInstaller
  Inherits System.Configuration.Install.Installer


  Public Sub New()
    MyBase.New()
  End Sub


  Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
    MyBase.Install(stateSaver)

    Dim baseNamespace As String
    Dim virDir As String = ""

    Dim targetFolder As String = ""

    ' Without Dir, targetFolder stays empty, so Web.config and bin resolve against the current
    ' directory.
    If Not IsNothing(Context.Parameters("Dir")) Then
      targetFolder = Context.Parameters("Dir")
    End If

    If Not IsNothing(Context.Parameters("Vdir")) Then
      virDir = Context.Parameters("Vdir")
    End If

    Dim webConfigFile As String = Path.Combine(targetFolder, "Web.config")

    Dim text As String = FileManager.ReadTextFile(webConfigFile)

    ' IIS settings are touched only when a nonempty Vdir was passed.
    If (virDir.Length > 0) Then
      Dim performImpersonation As Boolean = True
      Dim useWindowsAuth As Boolean = False
      Dim createFolder As Boolean = False

      ' Check to see if we're using Windows-based impersonation
      If (text.IndexOf("authentication mode=""Windows""") > 0) Then
        createFolder = True
      End If
      ' Windows authentication alone sets only createFolder; impersonate="true" also turns
      ' performImpersonation off.
      If (text.IndexOf("identity impersonate=""true""") > 0) Then
        createFolder = True
        performImpersonation = False
      End If

      ' Update the virtual directory settings
      Dim virPath As String = VirtualDirectoryManager.GetIISPath("localhost", "1", virDir)
      ' An existing virtual directory is updated; a missing one is left alone.
      If VirtualDirectoryManager.VirDirExists(virPath) Then
        Dim vdm As New VirtualDirectoryManager
        vdm.Update(virPath, targetFolder, True, Nothing, performImpersonation, useWindowsAuth, createFolder)
      End If
    End If

    ' Look for the resx files to determine the base namespace
    Dim resxFiles() As String
    Dim resxFile, resxFileName As String

    Dim binDirectory As String = Path.Combine(targetFolder, "bin")
    If Directory.Exists(binDirectory) Then
      resxFiles = Directory.GetFiles(binDirectory, "*.resx")

      For Each resxFile In resxFiles
        resxFileName = resxFile.Substring(resxFile.LastIndexOf(Path.DirectorySeparatorChar) + 1)
        ' The first qualifying file wins: "Shop.Strings.resx" gives "Shop", and later files are
        ' ignored once baseNamespace is set.
        If IsNothing(baseNamespace) AndAlso Not resxFileName.StartsWith("BaseClasses") Then
          baseNamespace = resxFileName.Substring(0, resxFileName.IndexOf("."))
        End If
      Next
    End If

    ' Change the default namespace if necessary
    If Not IsNothing(baseNamespace) AndAlso baseNamespace.Length > 0 Then
      If virDir.Length > 0 AndAlso baseNamespace <> virDir Then
        ' Every "name/" occurrence becomes "vdir/", so with namespace "Shop" and vdir "Store",
        ' "Shop/" turns into "Store/"; the file is rewritten only when a vdir is given and the
        ' names differ.
        text = text.Replace(baseNamespace & "/", virDir & "/")
        FileManager.WriteTextFile(webConfigFile, text, False)
      End If
    End If

    ' Get the database connection list from the web.config file
    Try
      ' This reads Web.config after the namespace rewrite, so it sees the rewritten text.
      Dim dbConnList As New DatabaseConnectionList(webConfigFile)
      If (dbConnList.GetConnectionList.Count > 0) Then
        Dim conDialog As New DatabaseConnectionsDialog(dbConnList)
        conDialog.ShowDialog()
      End If
    Catch ex As Exception
      ' The error is only shown, so Install still finishes normally.
      MessageBox.Show("Exception: " & ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Commit, Rollback and Uninstall only call the base installer.
  ''' </summary>
  Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
    MyBase.Commit(savedState)
  End Sub


  Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
    MyBase.Rollback(savedState)
  End Sub


  Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
    MyBase.Uninstall(savedState)
  End Sub

End Class
