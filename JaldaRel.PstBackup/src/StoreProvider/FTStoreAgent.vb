Imports System.Collections.Specialized
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Redemption
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Texts

Namespace Global.JaldaRel.StoreProvider

    ''' <summary>
    ''' Opens the source stores of a backup run from the Outlook profile and pairs each with its
    ''' backup PST in the destination folder, creating the PSTs that are missing.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class FTStoreAgent : Implements IDisposable

#Region "Private members"

        Private ReadOnly _syncErrors As FTSyncErrors
        Private ReadOnly _savePassword As Boolean
        Private ReadOnly _skipPassworded As Boolean
        Private ReadOnly _allFiltersOff As Boolean
        Private ReadOnly _whereFilter As String
        Private _profileSession As RDOSession

#End Region

#Region "Constructor"

        Public Sub New(ByVal syncErrors As FTSyncErrors, ByVal savePassword As Boolean, ByVal skipPassworded As Boolean,
                       ByVal productShortName As String, ByVal allFiltersOff As Boolean, ByVal whereFilter As String)
            _syncErrors = syncErrors
            _savePassword = savePassword
            _skipPassworded = skipPassworded
            _allFiltersOff = allFiltersOff
            _whereFilter = whereFilter
            If Not String.IsNullOrEmpty(productShortName) Then FTDbProvider.ProductShortName = productShortName
        End Sub

#End Region

#Region "Public methods"

        ''' <summary>
        ''' Opens the profile's stores that stores names (all of them where it is empty or holds
        ''' "*") and pairs each with its backup PST in rightPath, keyed by the source store's GUID.
        ''' Named files that are not in the profile, and profile stores that can't be opened, go to
        ''' notFoundSourceFiles; backup PSTs made now go to createdFileNames. With
        ''' deleteMissingFiles, backups in rightPath whose source file is gone are deleted first.
        ''' </summary>
        Public Function GetBEProfileStores(ByVal rightPath As String, ByVal scanForProfileStore As Boolean,
                                           ByVal stores As StringCollection, ByVal skipNonLocal As Boolean,
                                           ByVal deleteMissingFiles As Boolean,
                                           ByRef notFoundSourceFiles As List(Of String),
                                           ByRef createdFileNames As ArrayList) As Dictionary(Of Guid, FTSyncBEStore)
            Dim result As New Dictionary(Of Guid, FTSyncBEStore)
            Dim named As New List(Of String)
            Dim takeAll As Boolean = True
            If stores IsNot Nothing Then
                For Each entry As String In stores
                    If String.IsNullOrEmpty(entry) OrElse entry.Trim.Length = 0 Then Continue For
                    If entry.Trim = "*" Then
                        takeAll = True
                        Exit For
                    End If
                    takeAll = False
                    named.Add(entry.Trim)
                Next
            End If
            Dim found As New List(Of String)
            Dim usedPaths As New List(Of String)

            If deleteMissingFiles Then DeleteMissingBackups(rightPath)

            If scanForProfileStore Then
                If _profileSession Is Nothing Then
                    _profileSession = New RDOSession
                    _profileSession.Logon()
                End If

                For i As Integer = 1 To _profileSession.Stores.Count
                    Dim store As RDOStore = Nothing
                    Dim storePath As String
                    Try
                        store = _profileSession.Stores.Item(i)
                        storePath = FTOutlookProvider.GetStorePath(store, True)
                    Catch ex As Exception
                        FTLog.Error(ex.Message)
                        Continue For
                    End Try
                    If String.IsNullOrEmpty(storePath) Then Continue For

                    Dim match As String = named.Find(Function(n) SamePath(n, storePath))
                    If match IsNot Nothing Then
                        found.Add(match)
                    ElseIf Not takeAll Then
                        Continue For
                    End If
                    ' A backup PST attached to the profile is not backed up again.
                    If SamePath(Path.GetDirectoryName(storePath), rightPath) Then Continue For
                    If skipNonLocal AndAlso storePath.StartsWith("\\") Then Continue For

                    Dim srcGuid As Guid
                    Try
                        FileTimeUtils.SaveFileTimes(storePath)
                        If store.IPMRootFolder Is Nothing Then Throw New IOException(storePath)
                        srcGuid = GetStoreGuid(store)
                    Catch ex As Exception
                        FTLog.Error(String.Format(LogTexts.Errors_StoreFailed, storePath, ex.Message))
                        notFoundSourceFiles.Add(storePath)
                        Continue For
                    End Try

                    Try
                        Dim beStore As FTSyncBEStore = OpenBackup(store, storePath, srcGuid, rightPath, usedPaths, createdFileNames)
                        result(beStore.SRCGuid) = beStore
                    Catch ex As Exception
                        FTLog.Error(String.Format(LogTexts.Errors_StoreFailed, storePath, ex.Message))
                        _syncErrors.FailedStores.Add(New FTFailedStore(srcGuid, storePath, ex.Message, FTDbProvider.GetPstErrorCount(srcGuid) + 1))
                        _syncErrors.Failed += 1
                    End Try
                Next
            End If

            For Each entry As String In named
                If Not found.Contains(entry) AndAlso Not notFoundSourceFiles.Contains(entry) Then notFoundSourceFiles.Add(entry)
            Next

            Return result
        End Function

        ''' <summary>
        ''' True when the store can still be read; otherwise failureText names the store and why.
        ''' </summary>
        Public Shared Function CheckStoreAvailable(ByVal store As RDOStore, ByRef failureText As String) As Boolean
            Try
                If store Is Nothing Then
                    failureText = "store Is Nothing"
                    Return False
                End If
                Dim root As RDOFolder = store.IPMRootFolder
                Dim count As Integer = root.Folders.Count
                Return True
            Catch ex As Exception
                Try
                    failureText = FTOutlookProvider.GetStorePath(store, False) & ": " & ex.Message
                Catch
                    failureText = ex.Message
                End Try
                Return False
            End Try
        End Function

#End Region

#Region "Private methods"

        ''' <summary>
        ''' Opens (or creates) the backup PST of a source store. It is the PST recorded for the
        ''' store when that is still in rightPath, else rightPath\&lt;source file name&gt;.pst (with
        ''' a number added when another store of this run took that name).
        ''' </summary>
        Private Function OpenBackup(ByVal store As RDOStore, ByVal storePath As String, ByVal srcGuid As Guid,
                                    ByVal rightPath As String, ByVal usedPaths As List(Of String),
                                    ByVal createdFileNames As ArrayList) As FTSyncBEStore
            Dim backupPath As String = FTDbProvider.GetPairedStorePath(srcGuid)
            If backupPath Is Nothing OrElse Not File.Exists(backupPath) OrElse
                Not SamePath(Path.GetDirectoryName(backupPath), rightPath) OrElse usedPaths.Exists(Function(p) SamePath(p, backupPath)) Then
                Dim name As String = Path.GetFileNameWithoutExtension(storePath)
                backupPath = Path.Combine(rightPath, name & ".pst")
                Dim i As Integer = 0
                While usedPaths.Exists(Function(p) SamePath(p, backupPath))
                    backupPath = Path.Combine(rightPath, name & i.ToString & ".pst")
                    i += 1
                End While
            End If
            usedPaths.Add(backupPath)

            Dim isNew As Boolean = Not File.Exists(backupPath)
            Dim rightSession As New RDOSession
            rightSession.LogonPstStore(backupPath, 2, store.Name, Reflection.Missing.Value, Reflection.Missing.Value)
            Dim rightStore As RDOStore = rightSession.Stores.DefaultStore
            If isNew Then createdFileNames.Add(backupPath)

            Dim storedHash As String = FTDbProvider.GetStoreHash(storePath)
            Dim nothingChanged As Boolean = Not isNew AndAlso storedHash.Length > 0 AndAlso
                storedHash = FileTimeUtils.GetFileTimeHash(storePath)

            Return New FTSyncBEStore(store, rightStore, rightSession, storePath, srcGuid, GetStoreGuid(rightStore), nothingChanged)
        End Function

        ''' <summary>
        ''' Deletes the backup PSTs in rightPath whose recorded source file no longer exists.
        ''' </summary>
        Private Sub DeleteMissingBackups(ByVal rightPath As String)
            Try
                For Each pair As KeyValuePair(Of String, String) In FTDbProvider.GetStorePairPaths()
                    If Not File.Exists(pair.Key) AndAlso File.Exists(pair.Value) AndAlso
                        SamePath(Path.GetDirectoryName(pair.Value), rightPath) Then
                        File.Delete(pair.Value)
                    End If
                Next
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' A GUID that stands for a store: the MD5 hash of its EntryID.
        ''' </summary>
        Private Shared Function GetStoreGuid(ByVal store As RDOStore) As Guid
            Using md5 As MD5 = MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(store.EntryID.ToUpperInvariant())))
            End Using
        End Function

        Private Shared Function SamePath(ByVal path1 As String, ByVal path2 As String) As Boolean
            If String.IsNullOrEmpty(path1) OrElse String.IsNullOrEmpty(path2) Then Return False
            Try
                Return String.Equals(Path.GetFullPath(path1).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                     Path.GetFullPath(path2).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                     StringComparison.OrdinalIgnoreCase)
            Catch
                Return False
            End Try
        End Function

#End Region

#Region "IDisposable"

        ''' <summary>
        ''' Records how often each failed store has failed and closes the profile session.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                For Each failedStore As FTFailedStore In _syncErrors.FailedStores
                    FTDbProvider.SetPstErrorCount(failedStore.StoreGuid, failedStore.ErrorCount)
                Next
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
            If _profileSession IsNot Nothing Then
                Try
                    _profileSession.Logoff()
                Catch
                End Try
                Global.JaldaRel.PstBackup.FTSyncCommon.ReleaseComObject(_profileSession)
            End If
        End Sub

#End Region

    End Class

End Namespace
