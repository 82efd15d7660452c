Imports System.IO
Imports System.Data.SQLite

Namespace Global.JaldaRel.Database

    ''' <summary>
    ''' The local SQLite database of the backup: store pairs (tblSync), folder pairs
    ''' (tblFolderPairs), folders with their hashes (tblFolders), item pairs (tblItems) and the
    ''' stores' paths, file-time hashes and error counts (tblStores). The file lives in the
    ''' product's application-data folder and is created with its tables on first use.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public NotInheritable Class FTDbProvider

#Region "Private members"

        ''' <summary>
        ''' tblItems is filled by position (see FTApplySyncChanges.ProcessNewPairs), so its column
        ''' order is fixed: columns 1 to 5 describe the left item, 6 to 10 the right one.
        ''' </summary>
        Private Const Schema As String =
            "CREATE TABLE IF NOT EXISTS tblSync (ID INTEGER PRIMARY KEY, Guid1 TEXT, Guid2 TEXT, SyncType INTEGER, LastSyncTime INTEGER);" &
            "CREATE TABLE IF NOT EXISTS tblFolders (ID INTEGER PRIMARY KEY, EntryID1 TEXT, EntryID2 TEXT, SyncID INTEGER, Active INTEGER, Hash1 TEXT, Hash2 TEXT);" &
            "CREATE TABLE IF NOT EXISTS tblItems (ID INTEGER PRIMARY KEY, EntryID1 TEXT, Subject1 TEXT, CompanyName1 TEXT, LastModificationTime1 INTEGER, Reserved1 TEXT, " &
            "EntryID2 TEXT, Subject2 TEXT, CompanyName2 TEXT, LastModificationTime2 INTEGER, Reserved2 TEXT, FolderID INTEGER, UnRead INTEGER);" &
            "CREATE TABLE IF NOT EXISTS tblFolderPairs (ID INTEGER PRIMARY KEY, Guid1 TEXT, Guid2 TEXT, EntryID1 TEXT, EntryID2 TEXT, SyncID INTEGER);" &
            "CREATE TABLE IF NOT EXISTS tblStores (ID INTEGER PRIMARY KEY, Guid TEXT, Path TEXT, Hash TEXT, ErrorCount INTEGER);"

        Private Shared ReadOnly _lock As New Object
        Private Shared _createdFor As String

        ''' <summary>
        ''' The product short name that names the application-data folder; FTStoreAgent sets it.
        ''' </summary>
        Friend Shared ProductShortName As String = "Ost2"

#End Region

#Region "Connection"

        ''' <summary>
        ''' %APPDATA%\braveBex\&lt;product&gt;\&lt;product&gt;.db
        ''' </summary>
        Friend Shared ReadOnly Property DatabasePath() As String
            Get
                Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex")
                folder = Path.Combine(folder, ProductShortName)
                Return Path.Combine(folder, ProductShortName & ".db")
            End Get
        End Property

        ''' <summary>
        ''' Returns a new, closed connection to the database; the caller opens and disposes it.
        ''' The file and its tables are created on the first call for that file.
        ''' </summary>
        Public Shared Function GetSQLConnection() As SQLiteConnection
            Dim dbPath As String = DatabasePath
            Dim connectionString As String = "Data Source=" & dbPath & ";Default Timeout=30"

            SyncLock _lock
                If _createdFor <> dbPath OrElse Not File.Exists(dbPath) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(dbPath))
                    Using connection As New SQLiteConnection(connectionString)
                        connection.Open()
                        Using command As SQLiteCommand = connection.CreateCommand()
                            command.CommandText = Schema
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    _createdFor = dbPath
                End If
            End SyncLock

            Return New SQLiteConnection(connectionString)
        End Function

        ''' <summary>
        ''' A database value as text: Nothing and DBNull give "".
        ''' </summary>
        Public Shared Function GetString(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
            Return CStr(value)
        End Function

#End Region

#Region "Folders"

        ''' <summary>
        ''' Reads the hashes stored for a tblFolders row; both stay as passed when there is none.
        ''' </summary>
        Public Shared Sub GetFoldersHash(ByVal folderID As Long, ByRef leftHash As String, ByRef rightHash As String)
            Using connection As SQLiteConnection = GetSQLConnection()
                connection.Open()
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = "SELECT Hash1, Hash2 FROM tblFolders WHERE ID = @id"
                    command.Parameters.AddWithValue("@id", folderID)
                    Using reader As SQLiteDataReader = command.ExecuteReader()
                        If reader.Read() Then
                            leftHash = GetString(reader.GetValue(0))
                            rightHash = GetString(reader.GetValue(1))
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Stores both hashes of a tblFolders row. An open connection (possibly inside the
        ''' caller's transaction) is used as it is; with Nothing a connection of its own is used.
        ''' </summary>
        Public Shared Sub UpdateFolderHash(ByVal folderID As Integer, ByVal leftHash As String, ByVal rightHash As String,
                                           ByVal connection As SQLiteConnection)
            Dim ownConnection As SQLiteConnection = Nothing
            If connection Is Nothing Then
                ownConnection = GetSQLConnection()
                ownConnection.Open()
                connection = ownConnection
            End If
            Try
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = "UPDATE tblFolders SET Hash1 = @hash1, Hash2 = @hash2 WHERE ID = @id"
                    command.Parameters.AddWithValue("@hash1", leftHash)
                    command.Parameters.AddWithValue("@hash2", rightHash)
                    command.Parameters.AddWithValue("@id", folderID)
                    command.ExecuteNonQuery()
                End Using
            Finally
                If ownConnection IsNot Nothing Then ownConnection.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' The right folder paired with a left folder of the store pair, or Nothing.
        ''' </summary>
        Public Shared Function GetRightFolderEntryID(ByVal leftEntryID As String, ByVal leftGuid As Guid, ByVal rightGuid As Guid) As String
            Return ReadValue("SELECT EntryID2 FROM tblFolderPairs WHERE EntryID1 = @entryID AND Guid1 = @guid1 AND Guid2 = @guid2 ORDER BY ID DESC",
                             leftEntryID, leftGuid, rightGuid)
        End Function

        ''' <summary>
        ''' The left folder paired with a right folder of the store pair, or Nothing.
        ''' </summary>
        Public Shared Function GetLeftFolderEntryID(ByVal rightEntryID As String, ByVal srcGuid As Guid, ByVal destGuid As Guid) As String
            Return ReadValue("SELECT EntryID1 FROM tblFolderPairs WHERE EntryID2 = @entryID AND Guid1 = @guid1 AND Guid2 = @guid2 ORDER BY ID DESC",
                             rightEntryID, srcGuid, destGuid)
        End Function

        ''' <summary>
        ''' Records a folder pair of the store pair. With swap the first entry ID belongs to the
        ''' right store.
        ''' </summary>
        Public Shared Sub AddFoldersMetadata(ByVal leftEntryID As String, ByVal rightEntryID As String, ByVal leftGuid As Guid,
                                             ByVal rightGuid As Guid, ByVal syncID As Long, ByVal swap As Boolean)
            If swap Then
                Dim entryID As String = leftEntryID
                leftEntryID = rightEntryID
                rightEntryID = entryID
            End If

            Using connection As SQLiteConnection = GetSQLConnection()
                connection.Open()
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = "INSERT INTO tblFolderPairs (Guid1, Guid2, EntryID1, EntryID2, SyncID) VALUES (@guid1, @guid2, @entryID1, @entryID2, @syncID)"
                    command.Parameters.AddWithValue("@guid1", leftGuid.ToString)
                    command.Parameters.AddWithValue("@guid2", rightGuid.ToString)
                    command.Parameters.AddWithValue("@entryID1", leftEntryID)
                    command.Parameters.AddWithValue("@entryID2", rightEntryID)
                    command.Parameters.AddWithValue("@syncID", syncID)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Drops the folder pairs of the store pair in which the entry ID stands on either side.
        ''' </summary>
        Public Shared Sub RemoveFolderMetadata(ByVal entryID As String, ByVal leftGuid As Guid, ByVal rightGuid As Guid,
                                               ByVal syncID As Long, ByVal swap As Boolean)
            Using connection As SQLiteConnection = GetSQLConnection()
                connection.Open()
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = "DELETE FROM tblFolderPairs WHERE (EntryID1 = @entryID OR EntryID2 = @entryID) AND Guid1 = @guid1 AND Guid2 = @guid2"
                    command.Parameters.AddWithValue("@entryID", entryID)
                    command.Parameters.AddWithValue("@guid1", If(swap, rightGuid, leftGuid).ToString)
                    command.Parameters.AddWithValue("@guid2", If(swap, leftGuid, rightGuid).ToString)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region "Stores"

        ''' <summary>
        ''' The tblSync ID of the newest pair in which the store is the left (or, with left False,
        ''' the right) store; 0 when there is none.
        ''' </summary>
        Public Shared Function GetSyncID(ByVal storeGuid As Guid, ByVal left As Boolean) As Integer
            Dim value As Object = ReadScalar(If(left, "SELECT MAX(ID) FROM tblSync WHERE Guid1 = @key", "SELECT MAX(ID) FROM tblSync WHERE Guid2 = @key"), storeGuid.ToString)
            Return If(value Is Nothing, 0, CInt(value))
        End Function

        Public Shared Sub SetStorePath(ByVal storeGuid As Guid, ByVal path As String)
            WriteStoreValue("Guid", storeGuid.ToString, "Path", path)
        End Sub

        ''' <summary>
        ''' How many runs in a row the store has failed, as last recorded.
        ''' </summary>
        Public Shared Function GetPstErrorCount(ByVal storeGuid As Guid) As Integer
            Dim value As Object = ReadScalar("SELECT ErrorCount FROM tblStores WHERE Guid = @key", storeGuid.ToString)
            Return If(value Is Nothing, 0, CInt(value))
        End Function

        Friend Shared Sub SetPstErrorCount(ByVal storeGuid As Guid, ByVal errorCount As Integer)
            WriteStoreValue("Guid", storeGuid.ToString, "ErrorCount", errorCount)
        End Sub

        ''' <summary>
        ''' Stores the file-time hash of a store file, keyed by its path.
        ''' </summary>
        Public Shared Sub SetStoreHash(ByVal storePath As String, ByVal hash As String)
            WriteStoreValue("Path", storePath, "Hash", hash)
        End Sub

        ''' <summary>
        ''' The file-time hash stored for a store file, or "" when there is none.
        ''' </summary>
        Friend Shared Function GetStoreHash(ByVal storePath As String) As String
            Return GetString(ReadScalar("SELECT Hash FROM tblStores WHERE Path = @key AND Hash IS NOT NULL", storePath))
        End Function

        ''' <summary>
        ''' The path last recorded for the store paired as right store with the given left store,
        ''' or Nothing.
        ''' </summary>
        Friend Shared Function GetPairedStorePath(ByVal leftGuid As Guid) As String
            Return CStr(ReadScalar("SELECT s.Path FROM tblSync y JOIN tblStores s ON s.Guid = y.Guid2 WHERE y.Guid1 = @key AND s.Path IS NOT NULL ORDER BY y.ID DESC", leftGuid.ToString))
        End Function

        ''' <summary>
        ''' The recorded pairs as (left store path, right store path), for pairs whose both paths
        ''' are known.
        ''' </summary>
        Friend Shared Function GetStorePairPaths() As List(Of KeyValuePair(Of String, String))
            Dim pairs As New List(Of KeyValuePair(Of String, String))
            Using connection As SQLiteConnection = GetSQLConnection()
                connection.Open()
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = "SELECT l.Path, r.Path FROM tblSync y JOIN tblStores l ON l.Guid = y.Guid1 JOIN tblStores r ON r.Guid = y.Guid2 " &
                                          "WHERE l.Path IS NOT NULL AND r.Path IS NOT NULL"
                    Using reader As SQLiteDataReader = command.ExecuteReader()
                        While reader.Read()
                            pairs.Add(New KeyValuePair(Of String, String)(reader.GetString(0), reader.GetString(1)))
                        End While
                    End Using
                End Using
            End Using
            Return pairs
        End Function

#End Region

#Region "Helpers"

        ''' <summary>
        ''' The first value that sql gives with @key set to key, or Nothing (also for DBNull).
        ''' </summary>
        Private Shared Function ReadScalar(ByVal sql As String, ByVal key As String) As Object
            Using connection As SQLiteConnection = GetSQLConnection()
                connection.Open()
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = sql
                    command.Parameters.AddWithValue("@key", key)
                    Dim value As Object = command.ExecuteScalar()
                    If IsDBNull(value) Then Return Nothing
                    Return value
                End Using
            End Using
        End Function

        Private Shared Function ReadValue(ByVal sql As String, ByVal entryID As String, ByVal guid1 As Guid, ByVal guid2 As Guid) As String
            Using connection As SQLiteConnection = GetSQLConnection()
                connection.Open()
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = sql
                    command.Parameters.AddWithValue("@entryID", entryID)
                    command.Parameters.AddWithValue("@guid1", guid1.ToString)
                    command.Parameters.AddWithValue("@guid2", guid2.ToString)
                    Dim value As Object = command.ExecuteScalar()
                    If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
                    Return CStr(value)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Sets one column of the tblStores rows whose key column holds the key, adding a row
        ''' when there is none. Column names come from this class only.
        ''' </summary>
        Private Shared Sub WriteStoreValue(ByVal keyColumn As String, ByVal key As String, ByVal column As String, ByVal value As Object)
            Using connection As SQLiteConnection = GetSQLConnection()
                connection.Open()
                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = "UPDATE tblStores SET " & column & " = @value WHERE " & keyColumn & " = @key"
                    command.Parameters.AddWithValue("@value", value)
                    command.Parameters.AddWithValue("@key", key)
                    If command.ExecuteNonQuery() = 0 Then
                        command.CommandText = "INSERT INTO tblStores (" & keyColumn & ", " & column & ") VALUES (@key, @value)"
                        command.ExecuteNonQuery()
                    End If
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
