Imports System.IO
Imports Xunit

Public Class InstallTests

    Private Const ShopConfig As String = "<configuration><appSettings><add key=""ErrorPage"" value=""/Shop/Error.aspx"" /></appSettings></configuration>"

    <Fact>
    Public Sub RenamesBaseNamespaceFromResxToVirtualDirectory()
        ' Shop, the first part of the resx name, is expected to be replaced by the virtual
        ' directory, turning /Shop/Error.aspx into /Store/Error.aspx.
        Dim site As String = CreateSite(ShopConfig, "Shop.Strings.resx")

        Install(site, "Store")

        Assert.Contains("value=""/Store/Error.aspx""", WebConfigOf(site))
    End Sub

    <Fact>
    Public Sub BaseClassesResxGivesNoNamespace()
        ' A resx named from BaseClasses yields no name to replace, so Web.config stays unchanged.
        Dim site As String = CreateSite(ShopConfig, "BaseClasses.Shop.resx")

        Install(site, "Store")

        Assert.Equal(ShopConfig, WebConfigOf(site))
    End Sub

    <Fact>
    Public Sub NoVirtualDirectoryGivesNoRename()
        Dim site As String = CreateSite(ShopConfig, "Shop.Strings.resx")

        ' Without Vdir nothing is renamed, even with a usable resx.
        Install(site, Nothing)

        Assert.Equal(ShopConfig, WebConfigOf(site))
    End Sub

    <Fact>
    Public Sub ErrorReadingConnectionsIsShownAsException()
        ' Unclosed XML makes reading the connections fail; the test expects Install to report it
        ' in one message box and return rather than throw.
        Dim site As String = CreateSite("<configuration><connectionStrings>")
        Dim driver As New WindowDriver()

        Install(site, "Store", driver)

        Assert.Single(driver.Messages)
        Assert.StartsWith("Exception: ", driver.Messages(0))
    End Sub

End Class

Public Class VirtualDirectoryTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own metabase folder, since xUnit builds the class anew per test; Dispose
    ''' clears the variable so Host.Install falls back to the temp folder.
    ''' </summary>
    Private ReadOnly _metabase As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly _store As String = Path.Combine(_metabase, "localhost", "W3SVC", "1", "Root", "Store")
    Private ReadOnly _site As String = CreateSite("<configuration><system.web><authentication mode=""Windows"" /></system.web></configuration>")

    Public Sub New()
        Environment.SetEnvironmentVariable("IIS_METABASE", _metabase)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("IIS_METABASE", Nothing)
    End Sub

    <Fact>
    Public Sub UpdatesExistingVirtualDirectory()
        Directory.CreateDirectory(_store)

        Install(_site, "Store")

        ' Committing writes each property as a file of its name; AuthFlags 1 is the anonymous flag
        ' alone.
        Assert.Equal(_site, File.ReadAllText(Path.Combine(_store, "Path")))
        Assert.Equal("1", File.ReadAllText(Path.Combine(_store, "AuthFlags")))
    End Sub

    <Fact>
    Public Sub LeavesAbsentVirtualDirectoryAlone()
        Install(_site, "Store")

        Assert.False(Directory.Exists(_store))
    End Sub

End Class
