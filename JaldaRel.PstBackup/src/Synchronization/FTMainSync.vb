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
    ''' <summary>
    ''' Runs one backup pass on a BackgroundWorker. Synchronize starts the worker, and DoWork then
    ''' prepares the destination and logs, checks activation, loads the profile stores, syncs and
    ''' applies changes for the stores that changed, and finally converts named files that exist on
    ''' disk but are not in the profile through the OST manager. The run's state lives in instance
    ''' fields, chiefly _syncStatus, _syncErrors, _storeHelper and the store map:
    ''' PrepareSynchronization resets them, LoadStores fills the map and CloseOutlook releases and
    ''' drops it. A status still at SyncStarted becomes SyncComplete in DoWork's Finally block, and
    ''' RunWorkerCompleted copies the status, errors and scheduled flag into the shared
    ''' FTSyncCommon.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Class FTMainSync : Implements IDisposable
#Region "Private Members"

        Private ReadOnly _syncCommon As FTSyncCommon
        ''' <summary>
        ''' Made once in the constructor and kept across runs; the Outlook sync, the change applier
        ''' and CloseOutlook all work on its item collections.
        ''' </summary>
        Private ReadOnly _outlookFoldersSync As FTOutlookFoldersSync
        Private ReadOnly _productShortname As String
        Private ReadOnly _ostManager As Ost2Pst.Interfaces.IOstManager
        Private _settings As FTSettingsProvider

        ''' <summary>
        ''' Set by DoWork, PrepareSynchronization and LoadStores during a run, and read in DoWork's
        ''' Finally block and in RunWorkerCompleted.
        ''' </summary>
        Private _syncStatus As FtSyncStatus
        Private _syncErrors As New FTSyncErrors
        Private _savePassword As Boolean
        Private _storeHelper As FTStoreAgent
        ''' <summary>
        ''' Shared, so it holds the flag from the latest Synchronize call on any instance.
        ''' </summary>
        Friend Shared _scheduledSync As Boolean
        Private _syncInfoId As Long
        Private _syncStart As Date
        Private _syncFinish As Date
        Private _skipPassworded As Boolean
        Private _allFiltersOff As Boolean

        Private WithEvents AppChange As FTApplySyncChanges = Nothing
        Private WithEvents OutlookSync As FTOutlookSynchronization = Nothing
        ''' <summary>
        ''' Progress reporting and cancellation are enabled because DoWork reports stages and checks
        ''' CancellationPending through the helpers it calls.
        ''' </summary>
        Private WithEvents _worker As New System.ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}

        'Main sync vars

        Private syncBeRdoStores As New Dictionary(Of Guid, FTSyncBEStore)

#End Region

        ''' <summary>
        ''' Filled from the settings in PrepareSynchronization and passed to the new store agent
        ''' there.
        ''' </summary>
        Public Property AllFiltersOff() As Boolean
            Get
                Return _allFiltersOff
            End Get
            Set(ByVal value As Boolean)
                _allFiltersOff = value
            End Set
        End Property

#Region "Constructor"

        ''' <summary>
        ''' The ref to ostManager is only stored here; its storage calls are used for files that are
        ''' not connected to the profile.
        ''' </summary>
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

            ' When CreateDestinationPath is off, nothing is created and the result is False.
            If CType(_settings.Item(OstToPstSettings.CreateDestinationPath.ToString).Value, Boolean) Then
                Dim pe As PathHelper.PathErrors
                Try
                    ' The directory is created only when ValidatePath accepts the path.
                    If PathHelper.ValidatePath(CType(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value, String)
                        ) Then System.IO.Directory.CreateDirectory(CType(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value, String))
                Catch dirEx As System.IO.DirectoryNotFoundException
                    Throw
                End Try
                ' Existence is checked again, so a failed or skipped create still gives False.
                If PathHelper.DirectoryExists(CType(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value, String), pe) Then
                    Return True
                End If
                Return False
            End If
            Return False
        End Function


        ''' <summary>
        ''' Starts a run on the synchronizer's own worker and returns at once. The worker reports
        ''' ProgressReport stages and can be cancelled; when the run ends, FTSyncCommon holds its
        ''' SyncStatus and SyncErrors and the worker's result is a ConvertResult with the files created.
        ''' </summary>
        Public Sub Synchronize(ByVal scheduledSync As Boolean)
            ' The same flag is passed to RunWorkerAsync and is later copied to
            ' FTSyncCommon.SyncScheduledResult when the worker completes.
            _scheduledSync = scheduledSync
            ' Cleared again only in RunWorkerCompleted, so it stays True for the whole run.
            FTSyncCommon.Synchronizing = True
            _syncCommon.SyncResultRecieved = False
            ' BackgroundWorker.RunWorkerAsync throws InvalidOperationException if the worker is
            ' still busy, so a second call must wait for the first run to complete.
            _worker.RunWorkerAsync(scheduledSync)
        End Sub

        Public ReadOnly Property Worker() As System.ComponentModel.BackgroundWorker
            Get
                Return _worker
            End Get
        End Property

        Private Sub _worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _worker.DoWork
            Dim notFound As New List(Of String)
            Dim created As New ArrayList
            ' Used by PrepareSynchronization in the start message it logs.
            _syncStart = Now
            ' Every step after this leaves the status alone unless something goes wrong; only an
            ' untouched SyncStarted becomes SyncComplete in the Finally block.
            _syncStatus = FtSyncStatus.SyncStarted
            Try
                ' The local log is ready before anything is logged. PrepareSynchronization
                ' configures it again together with the server log once the destination is known.
                _syncCommon.ConfigureLocalLog()
                PrepareSynchronization(_worker, e)
                ' PrepareSynchronization swallows most errors and only sets SyncFailed, so the
                ' status is checked here.
                If _syncStatus = FtSyncStatus.SyncFailed Then Return
                If e.Cancel Then
                    _syncStatus = FtSyncStatus.SyncStopped
                    Return
                End If

                Dim activation As ActivationStatus = _syncCommon.ActivationState()
                ' Without Activated or Trial, the activation error is recorded. The run still
                ' continues when FreeParamsOnly is true.
                If activation <> ActivationStatus.Activated AndAlso activation <> ActivationStatus.Trial Then
                    _syncCommon.SetActivationError()
                    If Not _settings.FreeParamsOnly() Then
                        _syncStatus = FtSyncStatus.SyncStartFailed
                        Return
                    End If
                End If

                _worker.ReportProgress(Data.Consts.PrgBarReadDataBeforeSync, New Ost2Pst.Data.Classes.ProgressReport(Ost2Pst.Data.Enums.ProgressStages.ReadingInitialData, String.Empty))
                ' LoadStores fills notFound with profile-missing source names and created with new
                ' backup files, both by reference.
                LoadStores(CStr(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value), _worker, e, notFound, created)
                If e.Cancel OrElse _syncStatus = FtSyncStatus.SyncStopped Then
                    _syncStatus = FtSyncStatus.SyncStopped
                    Return
                End If

                ' Named files that are not in the profile but exist on disk are converted as not connected.
                Dim notConnected As List(Of String) = notFound.FindAll(Function(file) IO.File.Exists(file))
                ' Example: notFound {a.ost on disk, b.ost missing} gives notConnected {a.ost} and
                ' leaves notFound {b.ost}, which alone is logged as a path error.
                notFound.RemoveAll(Function(file) IO.File.Exists(file))
                If notFound.Count > 0 Then FTLog.Error(String.Format(LogTexts.Errors_SrcPathErr, ConvertToString(notFound)))
                If created.Count > 0 Then FTLog.Information(String.Format(LogTexts.Errors_StoragesNewBackup, ConvertToString(created.Cast(Of String).ToList())))
                _worker.ReportProgress(Data.Consts.PrgBarLoadItemsBeforeSynctValue, New Ost2Pst.Data.Classes.ProgressReport(Ost2Pst.Data.Enums.ProgressStages.LoadingItems, String.Empty))

                ' Starts with the not-connected files; changed stores are added below, so the
                ' count spans both phases for progress.
                Dim totalFiles As Integer = notConnected.Count
                If syncBeRdoStores Is Nothing OrElse syncBeRdoStores.Count = 0 Then
                    FTLog.Information(LogTexts.Errors_NoStores)
                    ' NoFiles is set only when there are neither profile stores nor not-connected
                    ' files to convert.
                    If notConnected.Count = 0 Then _syncStatus = FtSyncStatus.NoFiles
                ElseIf AllStoresUnchanged(syncBeRdoStores) Then
                    FTLog.Information(LogTexts.Errors_BackupSkipped)
                Else
                    For Each beStore As FTSyncBEStore In syncBeRdoStores.Values
                        If beStore.NothingChanged Then
                            beStore.Release()
                            ' Unchanged stores are released and their file times restored here.
                            ' They are removed next, so CloseOutlook will not touch or hash them
                            ' again.
                            FileTimeUtils.RestoreFileTimes(beStore.LeftStorePath)
                        End If
                    Next
                    RemoveUnchangedStores(syncBeRdoStores)
                    totalFiles += syncBeRdoStores.Count

                    OutlookSync = New FTOutlookSynchronization(_syncErrors, _syncCommon, _settings, _outlookFoldersSync)
                    ' Any status other than SyncStopped or SyncFailed lets the run go on to
                    ' applying changes.
                    Select Case OutlookSync.Sync(1S, syncBeRdoStores, _worker, e, totalFiles)
                        Case FtSyncStatus.SyncStopped
                            _syncStatus = FtSyncStatus.SyncStopped
                            Return
                        Case FtSyncStatus.SyncFailed
                            _syncStatus = FtSyncStatus.SyncFailed
                            Return
                    End Select

                    AppChange = New FTApplySyncChanges(_settings, _syncCommon, _outlookFoldersSync)
                    ' A False result becomes SyncStopped if cancellation was flagged, otherwise
                    ' SyncFailed.
                    If Not AppChange.Apply(OutlookSync.ItemsCount, syncBeRdoStores, _syncStatus, _worker, e, True, totalFiles) Then
                        _syncStatus = If(e.Cancel, FtSyncStatus.SyncStopped, FtSyncStatus.SyncFailed)
                        Return
                    End If
                    ' FTLog.ErrorCount was reset in PrepareSynchronization, so this is the number
                    ' of errors logged during this run so far.
                    _syncErrors.Errors = FTLog.ErrorCount
                End If
                ' The stores are closed before the not connected files open their own session.
                CloseOutlook()

                ' The progress already used by the synced stores. Example: 3 changed stores and 1
                ' not-connected file give totalFiles 4, so lastProgress is 3/4 of
                ' PrgBarSyncApllyEndValue. With no changed stores it is 0. Math.Max keeps the
                ' divisor at 1 when totalFiles is 0.
                Dim lastProgress As Integer = CInt(Data.Consts.PrgBarSyncApllyEndValue * (totalFiles - notConnected.Count) / Math.Max(1, totalFiles))
                For Each ostPath As String In notConnected
                    ' Folders in SkipFolders are passed on to the storage load.
                    _ostManager.LoadStorage(_worker, e, ostPath, totalFiles, lastProgress, CType(_settings.Item(OstToPstSettings.SkipFolders.ToString).Value, Specialized.StringCollection))
                    If e.Cancel Then
                        _syncStatus = FtSyncStatus.SyncStopped
                        Exit For
                    End If
                    ' A corrupt, locked or unloadable file counts as failed and is not converted,
                    ' but the loop goes on to the next file.
                    If _ostManager.CorruptOst OrElse _ostManager.LockedOst OrElse _ostManager.ErrorLoading Then
                        _syncErrors.Failed += 1
                    Else
                        _ostManager.OstConverter.DoConvert(_worker, e, CStr(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value), created, totalFiles, lastProgress,
                                                           CBool(_settings.Item(OstToPstSettings.SyncPrivateItems.ToString).Value))
                        ' Each file gets its own PST: the converter logs on anew only after Close.
                        _ostManager.OstConverter.Close()
                    End If
                    ' Reached for converted and failed files alike, so each file's storage is
                    ' closed before the next one loads.
                    _ostManager.CloseStorage()
                Next
                ' Catches a cancellation flagged during the last file, after the loop has ended
                ' normally.
                If e.Cancel Then _syncStatus = FtSyncStatus.SyncStopped
            Catch destEx As Exception When TypeOf destEx Is DestinationNotAvailableException OrElse TypeOf destEx Is IO.DirectoryNotFoundException
                FTLog.Error(destEx.Message)
                _syncStatus = FtSyncStatus.DestinationNotAvailable
                _syncCommon.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, destEx.Message)
                ' The destination counter is persisted at once, so it survives even if the process
                ' stops after this run.
                FTErrorCounter.Default.Save()
            Catch ex As Exception
                FTLog.Error(ex.Message)
                ' Any other failure ends the run as SyncFailed, with only the message logged.
                _syncStatus = FtSyncStatus.SyncFailed
            Finally
                ' Early Return statements in the Try block still pass through here, so the status
                ' they set is kept.
                If _syncStatus = FtSyncStatus.SyncStarted Then _syncStatus = FtSyncStatus.SyncComplete
                _syncFinish = Now
                ' Releases and hashes the stores if the run ended before the normal CloseOutlook
                ' call; after that call it exits at once because the map is Nothing.
                CloseOutlook()
                If _storeHelper IsNot Nothing Then _storeHelper.Dispose()
                Select Case _syncStatus
                    Case FtSyncStatus.SyncComplete
                        ' Errors_SyncEnded2 is chosen only when at least one not-connected file
                        ' failed; both messages get the finish time and the failed count.
                        FTLog.Information(String.Format(If(_syncErrors.Failed > 0, LogTexts.Errors_SyncEnded2, LogTexts.Errors_SyncEnded1), _syncFinish, _syncErrors.Failed))
                    Case FtSyncStatus.SyncStopped
                        FTLog.Information(String.Format(LogTexts.Errors_SyncEnded3, _syncFinish))
                    Case Else
                        FTLog.Error(String.Format(LogTexts.Errors_SyncEnded4, _syncFinish, _syncStatus))
                End Select
                ' The created list includes new backups found by LoadStores and files added by the
                ' converter.
                e.Result = New Data.Classes.ConvertResult(_syncStatus) With {.FileNamesList = created}
            End Try
        End Sub

        Private Sub _worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _worker.RunWorkerCompleted
            ' Runs when DoWork has returned, so the status and errors copied here are final for
            ' the run.
            _syncCommon.SyncStatus = _syncStatus
            _syncCommon.SyncErrors = _syncErrors
            _syncCommon.SyncScheduledResult = _scheduledSync
            ' Set after the status, errors and scheduled flag are copied.
            _syncCommon.SyncResultRecieved = True
            FTSyncCommon.Synchronizing = False
        End Sub

        ''' <summary>
        ''' Joins the names with "; ", for example {"a.pst", "b.pst"} gives "a.pst; b.pst". An empty
        ''' list gives an empty string.
        ''' </summary>
        Private Function ConvertToString(ByVal files As List(Of String)) As String
            If files.Count = 0 Then Return String.Empty

            Dim joined As New StringBuilder

            For Each file As String In files
                ' The separator is written only between names, so there is none before the first
                ' name or after the last.
                If joined.Length > 0 Then joined.Append("; ")
                joined.Append(file)
            Next

            Return joined.ToString
        End Function

        ''' <summary>
        ''' One changed store makes the result False; an empty dictionary gives True.
        ''' </summary>
        Private Function AllStoresUnchanged(ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore)) As Boolean
            For Each pair As KeyValuePair(Of Guid, FTSyncBEStore) In syncBeStores
                If Not pair.Value.NothingChanged Then
                    Return False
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

            For Each storeKey As Guid In toRemove
                syncBeStores.Remove(storeKey)
            Next
        End Sub

        ''' <summary>
        ''' Releases the stores, restores and hashes each source file, then drops the store map. The
        ''' map is set to Nothing in every case, so a second call exits at once until LoadStores
        ''' fills it again.
        ''' </summary>
        Private Sub CloseOutlook()
            Try
                ' The map is Nothing after an earlier call, so repeated calls in DoWork do
                ' nothing.
                If syncBeRdoStores Is Nothing Then Exit Sub
                For Each beStore As FTSyncBEStore In syncBeRdoStores.Values
                    beStore.Release()
                Next

                ' The item collections are dropped before the collections below run, so their
                ' items can be reclaimed too.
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
                For Each beStore As FTSyncBEStore In syncBeRdoStores.Values
                    Try
                        FileTimeUtils.RestoreFileTimes(beStore.LeftStorePath)
                        hash = FileTimeUtils.GetFileTimeHash(beStore.LeftStorePath)
                        FTDbProvider.SetStoreHash(beStore.LeftStorePath, hash)
                    Catch ex As Exception
                        FTLog.Error(ex.Message)
                    End Try
                Next beStore
                ' Emptied before the Finally block drops the reference, so stores that were
                ' already processed are not kept alive through the map.
                syncBeRdoStores.Clear()

                ' The saved file times are cleared only after every remaining store has had its
                ' times restored.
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
            ' Source files named in the OSTToConvert setting, used along with the profile scan by
            ' the store agent.
            Dim stores As Collections.Specialized.StringCollection = CType(_settings.Item(OstToPstSettings.OSTToConvert.ToString).Value, Collections.Specialized.StringCollection)
            Dim scanForProfileStore As Boolean = CType(_settings.Item(OstToPstSettings.ScanProfile.ToString).Value, Boolean)

            ' A pending cancellation stops the run before any store is opened, and the map from
            ' the last run stays as it is.
            If backgroundWorker.CancellationPending Then
                e.Cancel = True
                _syncStatus = FtSyncStatus.SyncStopped
                Return
            End If

            ' This map is what CloseOutlook later releases and hashes.
            syncBeRdoStores = _storeHelper.GetBEProfileStores(rightPath, scanForProfileStore, stores, False,
                                    CType(_settings.Item(OstToPstSettings.DeleteDeletedPSTFiles.ToString).Value, Boolean), notFoundSourceFiles, createdFileNames)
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
        ''' other failure is only logged and leaves the status at SyncFailed, so the caller must check
        ''' the status.
        ''' </summary>
        Private Sub PrepareSynchronization(ByVal backgroundWorker As ComponentModel.BackgroundWorker,
                                    ByVal e As ComponentModel.DoWorkEventArgs)
            Try
                FTLog.Information(LogTexts.Errors_Seperator)
                FTLog.Information(String.Format(LogTexts.Errors_SyncStarted, _syncStart))

                Dim pe As JaldaRel.FileSystem.PathHelper.PathErrors
                ' pe is filled by DirectoryExists and decides below whether creating the directory
                ' is tried.
                If Not PathHelper.DirectoryExists(CType(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value, String), pe) Then
                    ' A nonzero value means PathHelper reported a specific path error. Invalid and
                    ' empty paths are never created.
                    If pe <> PathHelper.PathErrors.Success Then
                        ' Set before any create attempt, so both a skipped create and a failed
                        ' create lead to the exception below.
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
                                ' Uses the default values of TruncateLogsTo and
                                ' TruncateLogsWhenExceed for both the local log folder and the
                                ' destination folder.
                                FTLog.TruncateLogs(FTLog.LogFolder, CType(_settings.Item(OstToPstSettings.TruncateLogsTo.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.TruncateLogsWhenExceed.ToString).DefaultValue, Long))
                                FTLog.TruncateLogs(CType(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value, String), CType(_settings.Item(OstToPstSettings.TruncateLogsTo.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.TruncateLogsWhenExceed.ToString).DefaultValue, Long))
                                ' A successful create puts the status back to SyncStarted, so the
                                ' check below lets the run go on.
                                _syncStatus = FtSyncStatus.SyncStarted
                            End If
                        End If
                    End If
                Else
                    ' An existing destination goes straight to log setup and keeps the SyncStarted
                    ' status set by DoWork.
                    _syncCommon.ConfigureLocalLog()
                    _syncCommon.ConfigureServerLog()
                    FTLog.TruncateLogs(FTLog.LogFolder, CType(_settings.Item(OstToPstSettings.TruncateLogsTo.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.TruncateLogsWhenExceed.ToString).DefaultValue, Long))
                    FTLog.TruncateLogs(CType(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value, String), CType(_settings.Item(OstToPstSettings.TruncateLogsTo.ToString).DefaultValue, Long), CType(_settings.Items(OstToPstSettings.TruncateLogsWhenExceed.ToString).DefaultValue, Long))
                End If

                ' Any status other than SyncStarted here aborts the run with the destination path
                ' in the message.
                If _syncStatus <> FtSyncStatus.SyncStarted Then
                    Throw New DestinationNotAvailableException(String.Format(LogTexts.Errors_DestFldNotAvail,
                                                                             _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))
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
                _savePassword = (_settings.Item(OstToPstSettings.PasswordMode.ToString).Value.Equals("AskAndStore"))

                ' Cancellation is only flagged here. The rest of the setup still runs, and DoWork
                ' checks e.Cancel after this returns.
                If backgroundWorker.CancellationPending Then
                    e.Cancel = True
                End If
                ' Always False here, and passed to the store agent as is.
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
                ' Both rethrows let DoWork's destination handler set DestinationNotAvailable and
                ' bump the error counter.
                Throw
            Catch destEx As DestinationNotAvailableException
                Throw
            Catch ex As Exception
                FTLog.Error(ex.Message)
                ' DoWork sees this status right after the call and returns without loading stores.
                _syncStatus = FtSyncStatus.SyncFailed
            End Try
        End Sub

    End Class


End Namespace
