Imports System.Data.Common

Namespace Global.GalvaVik.Base.Configuration

    ''' <summary>
    ''' One named OLE DB connection of Web.config. Each property reads or writes its key of the
    ''' connection string; a key that the string does not hold reads as Nothing, and setting a
    ''' property to Nothing removes its key. Keys that no property covers are kept as they were.
    ''' </summary>
    Public Class DatabaseConnection

        Public Enum ServerType
            SqlServer
            MsAccess
            Oracle
        End Enum

        Private _connectionName As String
        Private _builder As New DbConnectionStringBuilder()

        Public Sub New(ByVal connectionName As String, ByVal connectionString As String)
            _connectionName = connectionName
            _builder.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' The server type of the Provider, or Nothing for a provider of no known type.
        ''' </summary>
        Private Function ServerTypeOfProvider() As Nullable(Of ServerType)
            Select Case UCase(Value("Provider"))
                Case "SQLOLEDB"
                    Return ServerType.SqlServer
                Case "MICROSOFT.JET.OLEDB.4.0"
                    Return ServerType.MsAccess
                Case "MSDAORA", "ORAOLEDB.ORACLE"
                    Return ServerType.Oracle
            End Select
            Return Nothing
        End Function

        Private Property Value(ByVal key As String) As String
            Get
                If _builder.ContainsKey(key) Then
                    Return CStr(_builder(key))
                End If
                Return Nothing
            End Get
            Set(ByVal newValue As String)
                If IsNothing(newValue) Then
                    _builder.Remove(key)
                Else
                    _builder(key) = newValue
                End If
            End Set
        End Property

        Public ReadOnly Property ConnectionName() As String
            Get
                Return _connectionName
            End Get
        End Property

        Public ReadOnly Property TypeOfServer() As ServerType
            Get
                Return ServerTypeOfProvider().Value
            End Get
        End Property

        ''' <summary>
        ''' Whether the Provider is SQL Server, Access or Oracle.
        ''' </summary>
        Friend ReadOnly Property HasKnownProvider() As Boolean
            Get
                Return ServerTypeOfProvider().HasValue
            End Get
        End Property

        ''' <summary>
        ''' The server, or for Access the database file.
        ''' </summary>
        Public Property DatabaseServer() As String
            Get
                Return Value("Data Source")
            End Get
            Set(ByVal newValue As String)
                Value("Data Source") = newValue
            End Set
        End Property

        Public Property DatabaseName() As String
            Get
                Return Value("Initial Catalog")
            End Get
            Set(ByVal newValue As String)
                Value("Initial Catalog") = newValue
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return Value("User ID")
            End Get
            Set(ByVal newValue As String)
                Value("User ID") = newValue
            End Set
        End Property

        Public Property Password() As String
            Get
                Return Value("Password")
            End Get
            Set(ByVal newValue As String)
                Value("Password") = newValue
            End Set
        End Property

        ''' <summary>
        ''' The password of an Access database file.
        ''' </summary>
        Public Property DatabasePassword() As String
            Get
                Return Value("Jet OLEDB:Database Password")
            End Get
            Set(ByVal newValue As String)
                Value("Jet OLEDB:Database Password") = newValue
            End Set
        End Property

        ''' <summary>
        ''' The workgroup information file (.mdw) of an Access database.
        ''' </summary>
        Public Property SystemDatabase() As String
            Get
                Return Value("Jet OLEDB:System Database")
            End Get
            Set(ByVal newValue As String)
                Value("Jet OLEDB:System Database") = newValue
            End Set
        End Property

        Public Property IntegratedSecurity() As Boolean
            Get
                Dim setting As String = UCase(Value("Integrated Security"))
                Return setting = "SSPI" OrElse setting = "TRUE"
            End Get
            Set(ByVal newValue As Boolean)
                Value("Integrated Security") = If(newValue, "SSPI", Nothing)
            End Set
        End Property

        ''' <summary>
        ''' The OLE DB connection string, with its Provider when includeProvider is True.
        ''' </summary>
        Public Function ToConnectionString(ByVal includeProvider As Boolean) As String
            If includeProvider Then
                Return _builder.ConnectionString
            End If
            Dim withoutProvider As New DbConnectionStringBuilder()
            withoutProvider.ConnectionString = _builder.ConnectionString
            withoutProvider.Remove("Provider")
            Return withoutProvider.ConnectionString
        End Function

    End Class

End Namespace
