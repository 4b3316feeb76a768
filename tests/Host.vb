Imports System.Collections.Generic
Imports System.Configuration.Install
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ApplicationInstaller.GalvaVik.Installer
Imports Xunit

' One dialog and one IIS_METABASE at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the installer host's part for a test: a site folder with its Web.config and bin/*.resx
''' files, and Install run on it with Dir and Vdir.
''' </summary>
Friend Module Host

    Public Function CreateSite(ByVal webConfig As String, ByVal ParamArray resxFiles() As String) As String
        Dim site As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        File.WriteAllText(Path.Combine(site, "Web.config"), webConfig)
        For Each resxFile As String In resxFiles
            File.WriteAllText(Path.Combine(site, "bin", resxFile), "<root />")
        Next
        Return site
    End Function

    Public Function WebConfigOf(ByVal site As String) As String
        Return File.ReadAllText(Path.Combine(site, "Web.config"))
    End Function

    ''' <summary>
    ''' Runs Install on the site, with the driver answering the windows it opens.
    ''' </summary>
    Public Sub Install(ByVal site As String, ByVal vdir As String, Optional ByVal driver As WindowDriver = Nothing)
        ' With no IIS_METABASE of its own, a test runs on an empty metabase, which has no virtual directory.
        If Environment.GetEnvironmentVariable("IIS_METABASE") Is Nothing Then
            Environment.SetEnvironmentVariable("IIS_METABASE", Path.GetTempPath())
        End If
        Dim installer As New Global.ApplicationInstaller.GalvaVik.Installer.ApplicationInstaller()
        installer.Context = New InstallContext()
        installer.Context.Parameters("Dir") = site
        If vdir IsNot Nothing Then
            installer.Context.Parameters("Vdir") = vdir
        End If
        If driver Is Nothing Then
            driver = New WindowDriver()
        End If
        Using driver
            installer.Install(New Hashtable())
        End Using
    End Sub

    Public Function Control(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

End Module

''' <summary>
''' Answers the windows of Install from Windows Forms timers, which tick inside their modal loops:
''' one closes each message box and keeps its text in Messages, the other gives the dialog the steps
''' in turn. Under Mono a timer does not tick again while its own Tick runs, so a message box that a
''' step opens is closed by the other timer. A step that fails, or a dialog still open when the
''' steps are done, closes every window, so that no test waits on one; Dispose then fails the test.
''' </summary>
Friend Class WindowDriver
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly _steps As New Queue(Of Action(Of Form))
    Private ReadOnly _boxTimer As New Timer()
    Private ReadOnly _stepTimer As New Timer()
    Private _failure As Exception
    Private _idleTicks As Integer

    Public Sub New(ByVal ParamArray steps() As Action(Of Form))
        For Each stepToRun As Action(Of Form) In steps
            _steps.Enqueue(stepToRun)
        Next
        _boxTimer.Interval = 50
        AddHandler _boxTimer.Tick, AddressOf CloseMessageBoxes
        _boxTimer.Start()
        _stepTimer.Interval = 50
        AddHandler _stepTimer.Tick, AddressOf RunStep
        _stepTimer.Start()
    End Sub

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If form.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)))
                form.Close()
            End If
        Next
    End Sub

    Private Sub RunStep(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As Form = Application.OpenForms.OfType(Of DatabaseConnectionsDialog)().FirstOrDefault()
        If dialog Is Nothing Then
            Return
        End If
        If _steps.Count = 0 Then
            _idleTicks += 1
            If _idleTicks > 20 Then
                Fail(New InvalidOperationException("The dialog stayed open after the last step."))
            End If
            Return
        End If
        Try
            _steps.Dequeue()(dialog)
        Catch ex As Exception
            Fail(ex)
        End Try
    End Sub

    Private Sub Fail(ByVal ex As Exception)
        _failure = ex
        _steps.Clear()
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _boxTimer.Dispose()
        _stepTimer.Dispose()
        If _failure IsNot Nothing Then
            Throw New Exception("The dialog failed: " & _failure.Message, _failure)
        End If
        Assert.Empty(_steps)
    End Sub

End Class
