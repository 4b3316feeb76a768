' Stand-in for the IIS metabase as System.DirectoryServices.DirectoryEntry reaches it, compiled in
' off Windows only, where there is no IIS and Mono's DirectoryEntry reaches LDAP alone. The metabase
' is kept as folders under the folder named by the environment variable IIS_METABASE:
' IIS://localhost/W3SVC/1/Root/Store is the folder localhost/W3SVC/1/Root/Store there, and committing
' writes each property set as a file of its name holding its value.
Imports System.Collections.Generic
Imports System.IO

Namespace Global.System.DirectoryServices

    Public Class DirectoryEntry

        Private _folder As String
        Private _changes As New Dictionary(Of String, String)

        Public Sub New(ByVal path As String)
            _folder = FolderOf(path)
        End Sub

        Private Shared Function FolderOf(ByVal path As String) As String
            Dim metabase As String = Environment.GetEnvironmentVariable("IIS_METABASE")
            If String.IsNullOrEmpty(metabase) Then
                Throw New InvalidOperationException("IIS_METABASE does not name the folder of the IIS metabase.")
            End If
            Return IO.Path.Combine(metabase, path.Substring("IIS://".Length))
        End Function

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return Directory.Exists(FolderOf(path))
        End Function

        Public Sub InvokeSet(ByVal propertyName As String, ByVal ParamArray args() As Object)
            _changes(propertyName) = String.Join(Environment.NewLine, args)
        End Sub

        Public Sub CommitChanges()
            For Each change As KeyValuePair(Of String, String) In _changes
                File.WriteAllText(IO.Path.Combine(_folder, change.Key), change.Value)
            Next
            _changes.Clear()
        End Sub

    End Class

End Namespace
