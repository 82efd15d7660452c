Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.JaldaRel.FileSystem

    ''' <summary>
    ''' Keeps the times of store files while they are open, so that reading a store for a backup
    ''' leaves its times as they were, and hashes them to tell whether a file changed since.
    ''' </summary>
    Public NotInheritable Class FileTimeUtils

        Private Shared ReadOnly _fileTimes As New Dictionary(Of String, Date())(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Remembers the creation, last write and last access times of a file (once per file
        ''' until ClearFileTimes).
        ''' </summary>
        Public Shared Sub SaveFileTimes(ByVal path As String)
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return
            SyncLock _fileTimes
                If _fileTimes.ContainsKey(path) Then Return
                _fileTimes.Add(path, New Date() {File.GetCreationTimeUtc(path), File.GetLastWriteTimeUtc(path), File.GetLastAccessTimeUtc(path)})
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sets back the times saved for a file; a file with no saved times is left as it is.
        ''' </summary>
        Public Shared Sub RestoreFileTimes(ByVal path As String)
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return
            Dim times As Date() = Nothing
            SyncLock _fileTimes
                If Not _fileTimes.TryGetValue(path, times) Then Return
            End SyncLock
            File.SetCreationTimeUtc(path, times(0))
            File.SetLastWriteTimeUtc(path, times(1))
            File.SetLastAccessTimeUtc(path, times(2))
        End Sub

        Public Shared Sub ClearFileTimes()
            SyncLock _fileTimes
                _fileTimes.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' A hash of the file's last write time and size; "" for a missing file.
        ''' </summary>
        Public Shared Function GetFileTimeHash(ByVal path As String) As String
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return String.Empty
            Dim info As New FileInfo(path)
            Dim text As String = info.LastWriteTimeUtc.Ticks.ToString & "|" & info.Length.ToString
            Using md5 As MD5 = MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
            End Using
        End Function

    End Class

End Namespace
