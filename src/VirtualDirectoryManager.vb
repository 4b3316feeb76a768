Imports System.DirectoryServices
Imports System.IO

''' <summary>
''' Reads and changes the settings of an IIS virtual directory through the IIS metabase (ADSI).
''' </summary>
Public Class VirtualDirectoryManager

    Private Const AuthAnonymous As Integer = 1
    Private Const AuthNTLM As Integer = 4

    ''' <summary>
    ''' The metabase path of a virtual directory: ("localhost", "1", "Store") gives
    ''' "IIS://localhost/W3SVC/1/Root/Store".
    ''' </summary>
    Public Shared Function GetIISPath(ByVal server As String, ByVal siteId As String, ByVal virDir As String) As String
        Return "IIS://" & server & "/W3SVC/" & siteId & "/Root/" & virDir
    End Function

    Public Shared Function VirDirExists(ByVal path As String) As Boolean
        Return DirectoryEntry.Exists(path)
    End Function

    ''' <summary>
    ''' Points the virtual directory at physicalPath and sets its authentication; createFolder
    ''' creates physicalPath when it is missing.
    ''' </summary>
    Public Sub Update(ByVal path As String, ByVal physicalPath As String, ByVal enableAnonymous As Boolean, ByVal anonymousUserName As String, ByVal performImpersonation As Boolean, ByVal useWindowsAuth As Boolean, ByVal createFolder As Boolean)
        If createFolder AndAlso Not Directory.Exists(physicalPath) Then
            Directory.CreateDirectory(physicalPath)
        End If

        Dim authFlags As Integer = 0
        If enableAnonymous Then
            authFlags = authFlags Or AuthAnonymous
        End If
        If useWindowsAuth Then
            authFlags = authFlags Or AuthNTLM
        End If

        Dim entry As New DirectoryEntry(path)
        entry.InvokeSet("Path", physicalPath)
        entry.InvokeSet("AuthFlags", authFlags)
        If Not IsNothing(anonymousUserName) Then
            entry.InvokeSet("AnonymousUserName", anonymousUserName)
        End If
        entry.InvokeSet("UNCAuthenticationPassthrough", performImpersonation)
        entry.CommitChanges()
    End Sub

End Class
