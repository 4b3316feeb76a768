Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Drives the connections dialog that Install opens: each test builds a fresh site, hands
''' WindowDriver steps that act on the open dialog by control name, and checks either the controls
''' or the Web.config saved afterwards.
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Three entries have Providers of the known kinds; Local has no Provider key, so
    ''' DatabaseConnectionList drops it and the dialog should list three names in the file's order.
    ''' </summary>
    Private Const Connections As String =
        "<configuration><connectionStrings>" &
        "<add name=""Orders"" connectionString=""Provider=SQLOLEDB;Data Source=dbhost;Initial Catalog=Orders;Integrated Security=SSPI"" />" &
        "<add name=""Catalog"" connectionString=""Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/data/catalog.mdb;Jet OLEDB:Database Password=secret"" />" &
        "<add name=""Ledger"" connectionString=""Provider=MSDAORA;Data Source=ledger;User ID=scott;Password=tiger"" />" &
        "<add name=""Local"" connectionString=""Data Source=.;Initial Catalog=Local"" providerName=""System.Data.SqlClient"" />" &
        "</connectionStrings></configuration>"

    Private Shared Sub Choose(ByVal dialog As Form, ByVal connectionName As String)
        Control(Of ListBox)(dialog, "lbxConnections").SelectedItem = connectionName
    End Sub

    Private Shared Sub Click(ByVal dialog As Form, ByVal button As String)
        Control(Of Button)(dialog, button).PerformClick()
    End Sub

    Private Shared Function ConnectionStringOf(ByVal site As String, ByVal connectionName As String) As String
        ' Reads the saved file after Install, so the checks see what was written back, not what
        ' the dialog holds.
        Dim document As New Xml.XmlDocument()
        document.Load(Path.Combine(site, "Web.config"))
        Return CType(document.SelectSingleNode("//add[@name='" & connectionName & "']"), Xml.XmlElement).GetAttribute("connectionString")
    End Function

    <Fact>
    Public Sub ListsOleDbConnectionsAndFillsFieldsByKind()
        Dim site As String = CreateSite(Connections)

        Install(site, Nothing, New WindowDriver(
            Sub(dialog)
                Assert.Equal({"Orders", "Catalog", "Ledger"}, Control(Of ListBox)(dialog, "lbxConnections").Items.Cast(Of String)())
                ' Orders, first in the file, is expected to be selected on opening, with rbtnAuth1
                ' checked for its Integrated Security=SSPI.
                Assert.Equal("Orders", Control(Of TextBox)(dialog, "tbxDatabase").Text)
                Assert.Equal("dbhost", Control(Of TextBox)(dialog, "tbxServer").Text)
                Assert.True(Control(Of RadioButton)(dialog, "rbtnAuth1").Checked)

                Choose(dialog, "Catalog")
                Assert.Equal("/data/catalog.mdb", Control(Of TextBox)(dialog, "tbxServer").Text)
                Assert.True(Control(Of RadioButton)(dialog, "rbtnAuth2").Checked)
                Assert.Equal("secret", Control(Of TextBox)(dialog, "tbxPassword").Text)

                Choose(dialog, "Ledger")
                Assert.True(Control(Of RadioButton)(dialog, "rbtnAuth2").Checked)
                Assert.Equal("scott", Control(Of TextBox)(dialog, "tbxUser").Text)
                ' Without this click the dialog would stay open and WindowDriver would fail the
                ' test after twenty idle ticks.
                Click(dialog, "btnOK")
            End Sub))
    End Sub

    <Fact>
    Public Sub OkWritesSavedConnectionsBack()
        Dim site As String = CreateSite(Connections)

        Install(site, Nothing, New WindowDriver(
            Sub(dialog)
                Choose(dialog, "Ledger")
                Control(Of TextBox)(dialog, "tbxServer").Text = "ledger2"
                Control(Of RadioButton)(dialog, "rbtnAuth1").Checked = True
                Click(dialog, "btnOK")
            End Sub))

        ' Keys parsed from the old string come back lower-cased through DbConnectionStringBuilder
        ' while the key set afresh keeps its case; with rbtnAuth1 the user and password keys are
        ' gone.
        Assert.Equal("provider=MSDAORA;data source=ledger2;Integrated Security=SSPI", ConnectionStringOf(site, "Ledger"))
        ' Catalog keeps its written casing, which shows it was never passed to Update: going
        ' through the builder would have lower-cased provider and data source.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/data/catalog.mdb;Jet OLEDB:Database Password=secret", ConnectionStringOf(site, "Catalog"))
    End Sub

    <Fact>
    Public Sub MissingValueWarnsAndKeepsDialogOpen()
        Dim site As String = CreateSite(Connections)
        ' Two steps: the first ends in a refused OK that leaves the dialog open, so a later tick
        ' runs the second.
        Dim driver As New WindowDriver(
            Sub(dialog)
                Control(Of TextBox)(dialog, "tbxServer").Text = ""
                ' With the server empty, choosing another connection is expected to warn and keep
                ' Orders selected, so the empty field is not lost.
                Choose(dialog, "Ledger")
                Assert.Equal("Orders", Control(Of ListBox)(dialog, "lbxConnections").SelectedItem)
                Assert.Equal("", Control(Of TextBox)(dialog, "tbxServer").Text)
                Click(dialog, "btnOK")
            End Sub,
            Sub(dialog)
                Control(Of TextBox)(dialog, "tbxServer").Text = "dbhost2"
                Click(dialog, "btnOK")
            End Sub)

        Install(site, Nothing, driver)

        Assert.Equal({"Please enter values for both the Database and Server names.", "Please enter values for both the Database and Server names."}, driver.Messages)
        Assert.Contains("data source=dbhost2", ConnectionStringOf(site, "Orders"))
    End Sub

    <Fact>
    Public Sub ResetDropsSavedConnections()
        Dim site As String = CreateSite(Connections)

        Install(site, Nothing, New WindowDriver(
            Sub(dialog)
                Control(Of TextBox)(dialog, "tbxServer").Text = "dbhost2"
                Choose(dialog, "Catalog")
                Control(Of TextBox)(dialog, "tbxServer").Text = "/data/other.mdb"
                ' Orders was edited before the reset, and the last assertion expects that edit
                ' dropped too, not only the Catalog one on screen.
                Click(dialog, "btnReset")
                Assert.Equal("/data/catalog.mdb", Control(Of TextBox)(dialog, "tbxServer").Text)
                Click(dialog, "btnOK")
            End Sub))

        ' The original casing means Orders was not written back at all.
        Assert.Equal("Provider=SQLOLEDB;Data Source=dbhost;Initial Catalog=Orders;Integrated Security=SSPI", ConnectionStringOf(site, "Orders"))
    End Sub

    <Fact>
    Public Sub TestConnectionReportsWhetherTheDatabaseAnswers()
        Dim accessFile As String = Path.GetTempFileName()
        ' Port 0 lets the system pick a free port; stopping the listener leaves nothing listening
        ' there, so connecting to it is refused.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim closedPort As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim site As String = CreateSite(Connections.Replace("/data/catalog.mdb", accessFile).Replace("Data Source=dbhost", "Data Source=127.0.0.1," & closedPort))
        Dim driver As New WindowDriver(
            Sub(dialog)
                Choose(dialog, "Catalog")
                Click(dialog, "btnTestConnection")
                Choose(dialog, "Orders")
                Click(dialog, "btnTestConnection")
                Click(dialog, "btnOK")
            End Sub)

        Install(site, Nothing, driver)

        Assert.Equal(2, driver.Messages.Count)
        Assert.Equal("The database connection was verified successfully.", driver.Messages(0))
        Assert.StartsWith("Unable to connect to Orders database on 127.0.0.1," & closedPort & " server.", driver.Messages(1))
    End Sub

End Class
