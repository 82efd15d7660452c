Option Strict Off
Option Explicit On

Imports System.Text
Imports JaldaRel.Texts
Imports JaldaRel.Database
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.FileSystem
Imports JaldaRel.SettingsProvider.Settings
Imports JaldaRel.PstBackup.Data.KnownTypes
Imports JaldaRel.PstBackup.Data.Enums
Imports JaldaRel.PstBackup.Data.CustomExceptions
Imports JaldaRel.StoreProvider
Imports JaldaRel.Utils

Namespace Synchronization
    <System.Runtime.InteropServices.ComVisible(False)> Public Class FTMainSync : Implements IDisposable
#Region "Private Members"

        Private ReadOnly _syncCommon As FTSyncCommon
        Private ReadOnly _outlookFoldersSync As FTOutlookFoldersSync
        Private ReadOnly _productShortname As String
        Private ReadOnly _ostManager As Ost2Pst.Interfaces.IOstManager
        Private _settings As FTSettingsProvider

        Private _syncStatus As FtSyncStatus = CType(0, FtSyncStatus)
        Private _syncErrors As New FTSyncErrors
        Private _savePassword As Boolean
        Private _storeHelper As FTStoreAgent
        Friend Shared _scheduledSync As Boolean
        Private _syncInfoId As Long
        Private _syncStart As Date
        Private _syncFinish As Date
        Private _skipPassworded As Boolean
        Private _allFiltersOff As Boolean

        Private WithEvents AppChange As FTApplySyncChanges = Nothing
        Private WithEvents OutlookSync As FTOutlookSynchronization = Nothing

        'Main sync vars

        Private syncBeRdoStores As New Dictionary(Of Guid, FTSyncBEStore)

#End Region

        Public Property AllFiltersOff() As Boolean
            Get
                Return _allFiltersOff
            End Get
            Set(ByVal value As Boolean)
                _allFiltersOff = value
            End Set
        End Property

#Region "Constructor"

        Public Sub New(ByVal productShortname As String, ByVal syncCommon As FTSyncCommon,
                       ByVal settings As FTSettingsProvider, ByRef ostManager As Ost2Pst.Interfaces.IOstManager)

            _productShortname = productShortname
            _settings = settings
            _syncCommon = syncCommon
            _outlookFoldersSync = New FTOutlookFoldersSync(_settings)
            _ostManager = ostManager
        End Sub

#End Region

#Region "Privates"

        ''' <summary>
        ''' Returns True only when backup is enabled and the destination directory exists after the
        ''' create attempt.
        ''' </summary>
        Private Function CreateDirs() As Boolean

            If CType(_settings.Item(OstToPstSettings.EnableBackup.ToString).Value, Boolean) Then
                Dim pe As PathHelper.PathErrors
                Try
                    If PathHelper.ValidatePath(CType(_settings.Item(OstToPstSettings.SecondaryDirPath.ToString).Value, String)
                        ) Then System.IO.Directory.CreateDirectory(CType(_settings.Item(OstToPstSettings.SecondaryDirPath.ToString).Value, String))
                Catch dirEx As System.IO.DirectoryNotFoundException
                    Throw
                End Try
                If PathHelper.DirectoryExists(CType(_settings.Item(OstToPstSettings.SecondaryDirPath.ToString).Value, String), pe) Then
                    Return True
                End If
                Return False
            End If
            Return False
        End Function


        Public Sub Synchronize(ByVal scheduledSync As Boolean)
        End Sub

        ''' <summary>
        ''' Joins the names with "; ", for example {"a.pst", "b.pst"} gives "a.pst; b.pst". An empty
        ''' list gives an empty string.
        ''' </summary>
        Private Function ConvertToString(ByVal files As List(Of String)) As String
            If files.Count = 0 Then Return String.Empty

            Dim errors As New StringBuilder

            For Each file As String In files
                If errors.Length > 0 Then errors.Append("; ")
                errors.Append(file)
            Next

            Return errors.ToString
        End Function

        ''' <summary>
        ''' Nothing converts to False for a Boolean return, so one changed store makes the result
        ''' False; an empty dictionary gives True.
        ''' </summary>
        Private Function AllStoresUnchanged(ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore)) As Boolean
            For Each pair As KeyValuePair(Of Guid, FTSyncBEStore) In syncBeStores
                If Not pair.Value.NothingChanged Then
                    Return Nothing
                End If
            Next
            Return True
        End Function

        Private Sub RemoveUnchangedStores(ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore))
            Dim toRemove As New List(Of Guid)

            ' Keys are gathered first because a Dictionary cannot be changed while it is being
            ' enumerated.
            For Each pair As KeyValuePair(Of Guid, FTSyncBEStore) In syncBeStores
                If pair.Value.NothingChanged Then
                    toRemove.Add(pair.Key)
                End If
            Next

            For Each profileName As Guid In toRemove
                syncBeStores.Remove(profileName)
            Next
        End Sub

        ''' <summary>
        ''' Releases the stores, restores and hashes each source file, then drops the store map. The
        ''' map is set to Nothing in every case, so a second call exits at once until LoadStores
        ''' fills it again.
        ''' </summary>
        Private Sub CloseOutlook()
            Try
                If syncBeRdoStores Is Nothing Then Exit Sub
                For Each rdoStore As FTSyncBEStore In syncBeRdoStores.Values
                    rdoStore.Release()
                Next

                _outlookFoldersSync.NewItemsLeftCollection = Nothing
                _outlookFoldersSync.NewItemsRightCollection = Nothing
                _outlookFoldersSync.NewPairsCollection = Nothing
                _outlookFoldersSync.ModifiedItemsLeftCollection = Nothing
                _outlookFoldersSync.ModifiedItemsRightCollection = Nothing
                _outlookFoldersSync.DeletesLeftCollection = Nothing
                _outlookFoldersSync.DeletesRightCollection = Nothing

                ' Two collect-and-wait passes, because objects freed by finalizers in the first
                ' pass are only reclaimed in the second. Both run after the stores are released
                ' and before the store files are touched below.
                Try
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch
                End Try
                Try
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch
                End Try

                ' The hash is taken after the file times are restored, so the stored hash matches
                ' the restored times.
                Dim hash As String
                For Each rdoStore As FTSyncBEStore In syncBeRdoStores.Values
                    FileTimeUtils.RestoreFileTimes(rdoStore.LeftStorePath)
                    hash = FileTimeUtils.GetFileTimeHash(rdoStore.LeftStorePath)
                    FTDbProvider.SetStoreHash(rdoStore.LeftStorePath, hash)
                Next rdoStore
                syncBeRdoStores.Clear()

                FileTimeUtils.ClearFileTimes()
            Catch ex As Exception
                FTLog.Error(ex.Message)
            Finally
                syncBeRdoStores = Nothing
            End Try
        End Sub

#End Region

        Private Sub LoadStores(ByVal rightPath As String,
                ByVal backgroundWorker As System.ComponentModel.BackgroundWorker,
                ByVal e As System.ComponentModel.DoWorkEventArgs,
                ByRef notFoundSourceFiles As List(Of String), ByRef createdFileNames As ArrayList)
            Dim stores As Collections.Specialized.StringCollection = CType(_settings.Item(OstToPstSettings.CustomStorePathList.ToString).Value, Collections.Specialized.StringCollection)
            Dim scanForProfileStore As Boolean = CType(_settings.Item(OstToPstSettings.ScanProfile.ToString).DefaultValue, Boolean)

            If backgroundWorker.CancellationPending Then
                e.Cancel = True
                _syncStatus = FtSyncStatus.Stopped
            End If

            ' This map is what CloseOutlook later releases and hashes.
            syncBeRdoStores = _storeHelper.GetBEProfileStores(rightPath, scanForProfileStore, stores, False,
                                    CType(_settings.Item(OstToPstSettings.DeleteMissingFiles.ToString).Value, Boolean), notFoundSourceFiles, createdFileNames)
        End Sub

#Region "IDisposable"
        ''' <summary>
        ''' The store agent is created in PrepareSynchronization, so Dispose does nothing before
        ''' that step has run.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _storeHelper IsNot Nothing Then _storeHelper.Dispose()
        End Sub
#End Region

        ''' <summary>
        ''' DirectoryNotFoundException and DestinationNotAvailableException reach the caller. Any
        ''' other failure is only logged and leaves the status at Error, so the caller must check
        ''' the status.
        ''' </summary>
        Private Sub PrepareSynchronization(ByVal backgroundWorker As ComponentModel.BackgroundWorker,
                                    ByVal e As ComponentModel.DoWorkEventArgs)
            Try
                FTLog.Information(LogTexts.Errors_Seperator)
                FTLog.Information(String.Format(LogTexts.Errors_SyncStarted, _syncStart))

                Dim pe As JaldaRel.FileSystem.PathHelper.PathErrors
                If Not PathHelper.DirectoryExists(CType(_settings.Item(OstToPstSettings.SecondaryDirPath.ToString).Value, String), pe) Then
                    ' A nonzero value means PathHelper reported a specific path error. Invalid and
                    ' empty paths are never created.
                    If pe <> 0 Then
                        _syncStatus = FtSyncStatus.DestinationNotAvailable
                        If Not pe = PathHelper.PathErrors.InvalidPath And Not pe = PathHelper.PathErrors.EmptyPath Then
                            If Not CreateDirs() Then
                                _syncStatus = FtSyncStatus.DestinationNotAvailable
                            Else
                                ' Logs are configured only once the destination exists. Old logs
                                ' are then trimmed in both the local log folder and the
                                ' destination folder.
                                _syncCommon.ConfigureLocalLog()
                                _syncCommon.ConfigureServerLog()
                                FTLog.TruncateLogs(FTLog.LogFolder, CType(_settings.Item(OstToPstSettings.LogDaysCount.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.LogMaxSize.ToString).DefaultValue, Long))
                                FTLog.TruncateLogs(CType(_settings.Item(OstToPstSettings.SecondaryDirPath.ToString).Value, String), CType(_settings.Item(OstToPstSettings.LogDaysCount.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.LogMaxSize.ToString).DefaultValue, Long))
                                _syncStatus = FtSyncStatus.InProgress
                            End If
                        End If
                    End If
                Else
                    _syncCommon.ConfigureLocalLog()
                    _syncCommon.ConfigureServerLog()
                    FTLog.TruncateLogs(FTLog.LogFolder, CType(_settings.Item(OstToPstSettings.LogDaysCount.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.LogMaxSize.ToString).DefaultValue, Long))
                    FTLog.TruncateLogs(CType(_settings.Item(OstToPstSettings.SecondaryDirPath.ToString).Value, String), CType(_settings.Item(OstToPstSettings.LogDaysCount.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.LogMaxSize.ToString).DefaultValue, Long))
                End If

                ' Any status other than InProgress here aborts the run with the destination path
                ' in the message.
                If _syncStatus <> FtSyncStatus.InProgress Then
                    Throw New DestinationNotAvailableException(String.Format(LogTexts.Errors_DestFldNotAvail,
                                                                             _settings.Item(OstToPstSettings.SecondaryDirPath.ToString).Value))
                End If

                ' CloseOutlook sets these collections to Nothing, so they must be recreated before
                ' every run.
                _outlookFoldersSync.NewItemsLeftCollection = New Collection
                _outlookFoldersSync.NewItemsRightCollection = New Collection
                _outlookFoldersSync.NewPairsCollection = New Collection
                _outlookFoldersSync.ModifiedItemsLeftCollection = New Collection
                _outlookFoldersSync.ModifiedItemsRightCollection = New Collection
                _outlookFoldersSync.DeletesLeftCollection = New Collection
                _outlookFoldersSync.DeletesRightCollection = New Collection

                ' Passwords are saved only when the setting is exactly "AskAndStore".
                _savePassword = (_settings.Item(OstToPstSettings.AskingPassword.ToString).Value.Equals("AskAndStore"))

                If backgroundWorker.CancellationPending Then
                    e.Cancel = True
                End If
                _skipPassworded = False
                AllFiltersOff = _settings.AllFiltersOff
                Dim whereFilter As String = String.Empty
                ' Each run gets a fresh error list and store agent, and the log error count is
                ' reset, so nothing carries over from an earlier run.
                _syncErrors = New FTSyncErrors
                _storeHelper = New FTStoreAgent(_syncErrors, _savePassword, _skipPassworded, _productShortname,
                                                AllFiltersOff, whereFilter)
                FTLog.ErrorCount = 0
            Catch dirEx As System.IO.DirectoryNotFoundException
                Throw
            Catch destEx As DestinationNotAvailableException
                Throw
            Catch ex As Exception
                FTLog.Error(ex.Message)
                _syncStatus = FtSyncStatus.Error
            End Try
        End Sub

    End Class


End Namespace
