Imports System.IO

''' <summary>
''' Reads and writes whole text files.
''' </summary>
Public Class FileManager

    Public Shared Function ReadTextFile(ByVal path As String) As String
        Return File.ReadAllText(path)
    End Function

    ''' <summary>
    ''' Appends text to the file when append is True; otherwise replaces the file's text.
    ''' </summary>
    Public Shared Sub WriteTextFile(ByVal path As String, ByVal text As String, ByVal append As Boolean)
        Using writer As New StreamWriter(path, append)
            writer.Write(text)
        End Using
    End Sub

End Class
