' Keeps a most-recent-first list of up to five file paths and stores it as an indented JSON string
' array under the user's roaming application data folder. The list in memory loads lazily on the
' first add or read, so callers need no setup call. Each add moves the path to the front, trims
' the tail and rewrites the whole file. Load and save errors are swallowed: an unreadable file
' gives an empty list, and a failed write leaves the list in memory as it was.
Imports System.IO
Imports System.Collections.Specialized
Imports Newtonsoft.Json

Module RecentFilesManager

    Private Const MaxRecentFiles As Integer = 5
    ' Keep the recent files inside the FloThot folder, e.g. C:\Users\XXXX\AppData\Roaming\FloThot\recentfiles.json
    Private ReadOnly recentFilePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FloThot", "recentfiles.json"
    )
    ''' <summary>
    ''' Stays Nothing until the first EnsureRecentFiles call; every path through LoadRecentFiles
    ''' then assigns it.
    ''' </summary>
    Private recentFiles As StringCollection

    Private Sub EnsureRecentFiles()
        If recentFiles Is Nothing Then LoadRecentFiles()
    End Sub

    Public Sub AddRecentFile(filePath As String)
        EnsureRecentFiles()

        ' Matching is case-sensitive, so paths that differ only in letter case are kept as
        ' separate entries.
        If recentFiles.Contains(filePath) Then recentFiles.Remove(filePath)

        recentFiles.Insert(0, filePath) ' Most recent at the top

        ' With five entries, a new path makes six and the oldest is dropped; re-adding a listed
        ' path keeps the count.
        While recentFiles.Count > MaxRecentFiles
            recentFiles.RemoveAt(recentFiles.Count - 1)
        End While

        SaveRecentFiles()
    End Sub


    Public Function GetRecentFiles() As List(Of String)
        EnsureRecentFiles()
        Return recentFiles.Cast(Of String).ToList()
    End Function

    Private Sub LoadRecentFiles()
        Try
            ' Ensure directory exists
            Dim dirPath As String = Path.GetDirectoryName(recentFilePath)
            If Not Directory.Exists(dirPath) Then
                Directory.CreateDirectory(dirPath)
            End If

            If File.Exists(recentFilePath) Then
                Dim json As String = File.ReadAllText(recentFilePath)
                ' A file holding only null gives Nothing here, the loop below throws, and the
                ' catch leaves an empty list.
                Dim loaded = JsonConvert.DeserializeObject(Of List(Of String))(json)
                ' Convert list to StringCollection
                recentFiles = New StringCollection()
                For Each s In loaded
                    recentFiles.Add(s)
                Next
            Else
                ' If no file, initialize empty collection
                recentFiles = New StringCollection()
            End If
        Catch
            ' On any error, start with an empty collection
            recentFiles = New StringCollection()
        End Try
    End Sub

    Private Sub SaveRecentFiles()
        Try
            Dim dirPath As String = Path.GetDirectoryName(recentFilePath)
            If Not Directory.Exists(dirPath) Then
                Directory.CreateDirectory(dirPath)
            End If

            ' Convert StringCollection to List(Of String)
            Dim toSave As New List(Of String)
            For Each s As String In recentFiles
                toSave.Add(s)
            Next
            Dim json As String = JsonConvert.SerializeObject(toSave, Formatting.Indented)
            File.WriteAllText(recentFilePath, json)
        Catch ex As Exception
            ' Ignore errors silently
        End Try
    End Sub
End Module
