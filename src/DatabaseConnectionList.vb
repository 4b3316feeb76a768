Imports System.Collections.Generic
Imports System.Xml

Namespace Global.GalvaVik.Base.Configuration

    ''' <summary>
    ''' The OLE DB connections of a Web.config file: each &lt;add name="..." connectionString="..."/&gt;
    ''' of &lt;configuration&gt;&lt;connectionStrings&gt; whose Provider is SQL Server, Access or Oracle,
    ''' in the file's order.
    ''' </summary>
    Public Class DatabaseConnectionList

        Private Const EntriesPath As String = "/configuration/connectionStrings/add"

        Private _webConfigFile As String
        Private _connections As New List(Of DatabaseConnection)

        Public Sub New(ByVal webConfigFile As String)
            _webConfigFile = webConfigFile
            For Each entry As XmlElement In Load().SelectNodes(EntriesPath)
                Dim connection As New DatabaseConnection(entry.GetAttribute("name"), entry.GetAttribute("connectionString"))
                If connection.HasKnownProvider Then
                    _connections.Add(connection)
                End If
            Next
        End Sub

        Private Function Load() As XmlDocument
            Dim document As New XmlDocument()
            document.PreserveWhitespace = True
            document.Load(_webConfigFile)
            Return document
        End Function

        Public Function GetConnectionList() As List(Of DatabaseConnection)
            Return _connections
        End Function

        Public ReadOnly Property Item(ByVal connectionName As String) As DatabaseConnection
            Get
                Return _connections.Find(Function(connection) connection.ConnectionName = connectionName)
            End Get
        End Property

        ''' <summary>
        ''' Writes the connection's string, with its Provider, into its entry and saves the file.
        ''' </summary>
        Public Sub Update(ByVal connection As DatabaseConnection)
            Dim document As XmlDocument = Load()
            For Each entry As XmlElement In document.SelectNodes(EntriesPath)
                If entry.GetAttribute("name") = connection.ConnectionName Then
                    entry.SetAttribute("connectionString", connection.ToConnectionString(True))
                End If
            Next
            document.Save(_webConfigFile)
        End Sub

    End Class

End Namespace
