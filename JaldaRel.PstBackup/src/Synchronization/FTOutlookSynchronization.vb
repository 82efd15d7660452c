Imports System.IO
Imports Microsoft.Office.Interop
Imports Ost2Pst.Data.Classes
Imports Ost2Pst.Data.Enums
Imports Ost2Pst.Data.Extensions
Imports Ost2Pst.Data.SQLite
Imports Ost2Pst.Data.SQLite.Extensions
Imports Ost2Pst.Extensions
Imports Ost2Pst.Interfaces
Imports Redemption
Imports System.Data.SQLite
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Texts
Imports JaldaRel.StoreProvider
Imports JaldaRel.Stats
Imports JaldaRel.FileSystem
Imports JaldaRel.Database
Imports JaldaRel.SettingsProvider.Settings
Imports JaldaRel.Utils.SystemMonitor
Imports JaldaRel.PstBackup.Data
Imports JaldaRel.PstBackup.Data.Enums

Namespace Synchronization
    ''' <summary>
    ''' ComVisible(False) keeps the class out of COM exposure. Because the state of the pair being
    ''' synced sits in instance fields, Sync calls on one instance must not overlap.
    ''' </summary>
    <Runtime.InteropServices.ComVisible(False)>
    Public Class FTOutlookSynchronization

#Region "Private members"

        Private _CancellationPending As Boolean = False
        Private ReadOnly _syncCommon As FTSyncCommon
        Private ReadOnly _settings As FTSettingsProvider

        ''' <summary>
        ''' ID of the tblSync row for the current store pair. DefinePSTSQL sets it before any folder
        ''' of the pair is synced, and it is written into every folder mapping added or removed for
        ''' that pair; -1 is its value before any row has been read.
        ''' </summary>
        Private SyncID As Long = -1
        ''' <summary>
        ''' Maps the entry ID of each default folder of the current left store to its default-folder
        ''' kind. SyncFolder uses it to mark the matching right folder as the same kind of default
        ''' folder, and CreateDefaulFolderCollectionLeft rebuilds it for each pair.
        ''' </summary>
        Private DefaulFolderCollectionLeft As New Dictionary(Of String, rdoDefaultFolders)
        ''' <summary>
        ''' Same kind of map for the current right store. SyncDeletedFolder checks it so that a
        ''' right default folder is not deleted even when its mapped left folder is gone.
        ''' </summary>
        Private DefaulFolderCollectionRight As New Dictionary(Of String, rdoDefaultFolders)
        ''' <summary>
        ''' Created anew at the start of each Sync. Folder pairs are queued on it only when
        ''' UseIndexingThread is on, and Sync waits for it to finish before recording the error
        ''' count.
        ''' </summary>
        Private IndexingWorker As IndexingWorker
        ''' <summary>
        ''' Right-store folder found or created by the latest SyncFolder or SyncRootFolder call.
        ''' Each of those sets it to Nothing before looking up its target, so its value only holds
        ''' within one call and the next call overwrites it.
        ''' </summary>
        Private NewFolder As RDOFolder = Nothing
        ''' <summary>
        ''' Receives the run's results: the Succeed and Failed store counts, the FailedStores
        ''' entries and the final error count.
        ''' </summary>
        Private ReadOnly _syncErrors As FTSyncErrors
        ''' <summary>
        ''' GUIDs of the current left and right stores, set as each pair begins; every FTDbProvider
        ''' folder lookup and mapping change for the pair is keyed by them.
        ''' </summary>
        Private LeftStoreGUID As Guid
        Private RightStoreGUID As Guid
        ''' <summary>
        ''' Set when, after repeated errors, one of the pair's stores fails the availability check.
        ''' Sync then skips the rest of that pair, so neither the success count nor the tblSync time
        ''' and store paths are updated for it. It is reset to False at the start of each pair.
        ''' </summary>
        Private SkipStore As Boolean
        Private _DeletedFolderEntryID1 As String = String.Empty
        Private _DeletedFolderEntryID2 As String = String.Empty
        ''' <summary>
        ''' Built per pair from the settings folder; its Filters lookup by left store path decides
        ''' both the ignore list and whether the root folder is copied.
        ''' </summary>
        Private _FilterManager As FolderFilterManager
        ''' <summary>
        ''' Folders to leave out for the current pair. IsFolderIgnored matches paths against their
        ''' value property, so these values must be in the form that PathWithoutTopName produces.
        ''' </summary>
        Private _FolderFilters As List(Of Folder)
        ''' <summary>
        ''' Progress units expected for the run: the counting pass adds 1 for each left folder plus
        ''' each left folder's item count, and hidden folders are taken back out when they are
        ''' skipped. A count of 0 is replaced by PrgBarEmptyDirectoryItemsEquivalent in both
        ''' directions.
        ''' </summary>
        Private _prgTotalItemsCount As Long = 0
        ''' <summary>
        ''' Progress units done, raised by SyncFolder and SyncRootFolder by 1 for the folder and
        ''' then by its item count, with the same replacement for a count of 0.
        ''' </summary>
        Private _prgProcessedItemsCount As Long = 0
        Private _outlookFoldersSync As FTOutlookFoldersSync
        ''' <summary>
        ''' Backing field of ItemsCount. The counting pass adds the folders and items of both stores
        ''' of every pair to it, and each pair's final progress calculation receives it.
        ''' </summary>
        Private _itemsCount As Long
        Private Property FilterManager As FolderFilterManager
            Get
                Return _FilterManager
            End Get
            Set(ByVal value As FolderFilterManager)
                _FilterManager = value
            End Set
        End Property

        Private Property FolderFilters As List(Of Folder)
            Get
                Return _FolderFilters
            End Get
            Set(ByVal value As List(Of Folder))
                _FolderFilters = value
            End Set
        End Property

#End Region

#Region "Public methods"

        ''' <summary>
        ''' Only stores the collaborators; no store or database work happens until Sync is called.
        ''' outlookFoldersSync performs the item-level copy of each folder pair, and syncCommon
        ''' supplies the indexing switch and the error counter.
        ''' </summary>
        Public Sub New(ByRef syncErrors As FTSyncErrors, syncCommon As FTSyncCommon, settings As FTSettingsProvider, outlookFoldersSync As FTOutlookFoldersSync)
            _syncErrors = syncErrors
            _syncCommon = syncCommon
            _settings = settings
            _outlookFoldersSync = outlookFoldersSync
        End Sub

        ''' <summary>
        ''' Mirrors each left store into its paired right store. The first pass counts folders and
        ''' items for progress. Then, for each store, it removes deleted folders if enabled, copies
        ''' the root, and then copies each top-level folder and its subtree. Returns SyncStopped on
        ''' cancellation or when a folder sync returns False, and SyncFailed when the save folder is
        ''' lost or an unexpected error occurs. FTDiskSpaceException always reaches the caller.
        ''' </summary>
        Public Function Sync(syncDirection As Short, ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore), ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs, totalFiles As Integer) As FtSyncStatus
            Dim currentFolder As RDOFolder = Nothing
            Dim rdoparentFolder As RDOFolder = Nothing

            'resetting items count (required for progress report)
            ResetItemsCountForProgressReport()

            Try
                Try
                    ' A fresh IndexingWorker per run, given the folder sync object and this run's
                    ' worker and event arguments.
                    IndexingWorker = New IndexingWorker(_outlookFoldersSync, worker, e)

                    ' Counting pass over every pair before any copying, so the progress total
                    ' covers the whole run by the time the first folder is synced.
                    For Each beStore As FTSyncBEStore In syncBeStores.Values

                        Try
                            ' Only the left tree feeds the progress total (last argument True);
                            ' the right tree adds to _itemsCount alone. A False return means
                            ' cancellation. Any other error for the pair is swallowed, which
                            ' leaves its counts partial but still lets the pair be synced.
                            If Not GetFoldersCount(beStore.LeftStore.IPMRootFolder.Folders, _itemsCount, worker, e, True) Then Return FtSyncStatus.SyncStopped
                            If Not GetFoldersCount(beStore.RightStore.IPMRootFolder.Folders, _itemsCount, worker, e, False) Then Return FtSyncStatus.SyncStopped
                        Catch
                        End Try

                        ' Cancellation is checked once per pair here, in addition to the checks
                        ' inside GetFoldersCount.
                        If worker.CancellationPending Then
                            e.Cancel = True
                            Return FtSyncStatus.SyncStopped
                        End If
                    Next

                    Dim foldersCount As Long = 0
                    Dim percent As Integer = 0
                    For Each beStore As FTSyncBEStore In syncBeStores.Values
                        ' Cleared for each pair so that a store skipped earlier does not cause the
                        ' next one to be skipped.
                        SkipStore = False

                        Try
                            LeftStoreGUID = beStore.SRCGuid
                            RightStoreGUID = beStore.DESTGuid

                            ' Must run before any folder of the pair is synced, because SyncID is
                            ' written into each folder mapping.
                            DefinePSTSQL(LeftStoreGUID, RightStoreGUID)
                            ' The default-folder maps are rebuilt from the current stores;
                            ' SyncFolder and SyncDeletedFolder read them.
                            CreateDefaulFolderCollectionLeft(beStore.LeftStore)
                            CreateDefaulFolderCollectionRight(beStore.RightStore)

                            ' When a filter exists for the left store path, its folder list
                            ' becomes the ignore list; otherwise the SkipFolders setting is
                            ' resolved against the left store into one.
                            FilterManager = New FolderFilterManager(_settings.GetSettingsFolder)
                            If FilterManager.Filters(beStore.LeftStorePath) IsNot Nothing Then
                                FolderFilters = FilterManager.Filters(beStore.LeftStorePath).Folders
                            Else
                                FolderFilters = New List(Of Folder)
                                FolderFilters = FTOutlookProvider.GetIgnoredFolders(CType(_settings(OstToPstSettings.SkipFolders.ToString).Value, Specialized.StringCollection), beStore.LeftStore)
                            End If

                            ' Deletion pass over the right store's top-level folders, run before
                            ' copying so that right folders whose left source is gone are removed
                            ' first.
                            If CBool(_settings(OstToPstSettings.DeleteDeletedFolders.ToString).Value) Then
                                foldersCount = beStore.RightStore.IPMRootFolder.Folders.Count
                                ' Backwards, so a deleted folder doesn't shift the ones still to come.
                                For k As Integer = CInt(foldersCount) To 1 Step -1

                                    Try
                                        currentFolder = beStore.RightStore.IPMRootFolder.Folders.Item(k)

                                        ' A hidden right folder is passed over together with its
                                        ' whole subtree.
                                        If FTOutlookProvider.IsFolderHidden(currentFolder) Then
                                            Continue For
                                        End If

                                        ' An ignored top-level folder is kept, but its children
                                        ' are still checked, because SyncDeletedFolderChildren
                                        ' applies the filter to each child on its own.
                                        If Not IsFolderIgnored(FTOutlookProvider.PathWithoutTopName(CType(currentFolder, RDOFolder2).FolderPath)) Then
                                            SyncDeletedFolder(currentFolder, beStore)
                                        End If
                                        If Not SyncDeletedFolderChildren(currentFolder, beStore, worker, e) Then Return FtSyncStatus.SyncStopped
                                        If worker.CancellationPending Then
                                            e.Cancel = True
                                            Return FtSyncStatus.SyncStopped
                                        End If

                                        ' Pauses for the system monitor's delay between top-level
                                        ' folders, here and in the copy pass.
                                        System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)

                                    Catch ex As Exception
                                        FTLog.Error(ex.Message)
                                        ' Only after several consecutive errors are the causes
                                        ' probed. A missing save folder aborts the whole run with
                                        ' SyncFailed, unless the check reports the setting as empty.
                                        ' An unavailable store only skips the rest of that store.
                                        If FTLog.ConsecutiveErrCountReached Then
                                            Dim result As PathHelper.PathErrors
                                            If Not PathHelper.DirectoryExists(_settings(OstToPstSettings.DestinationPath.ToString).Value, result) AndAlso result <> PathHelper.PathErrors.EmptyPath Then
                                                FTLog.Error(String.Format(LogTexts.Errors_DestFldNotAvail2, _settings(OstToPstSettings.DestinationPath.ToString).Value))
                                                _syncCommon.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(LogTexts.Errors_DestFldNotAvail2, _settings(OstToPstSettings.DestinationPath.ToString).Value))
                                                Return FtSyncStatus.SyncFailed
                                            End If

                                            Dim storeFailure As String = String.Empty
                                            If Not FTStoreAgent.CheckStoreAvailable(beStore.LeftStore, storeFailure) Then
                                                SkipStore = True
                                                FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail, storeFailure))
                                                ' Exit For ends the deletion loop; the SkipStore
                                                ' check right after it then skips the copy pass for
                                                ' this pair.
                                                Exit For
                                            End If

                                            If Not FTStoreAgent.CheckStoreAvailable(beStore.RightStore, storeFailure) Then
                                                SkipStore = True
                                                FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail, storeFailure))
                                                Exit For
                                            End If
                                        End If
                                    End Try
                                Next
                            End If
                            If SkipStore Then Continue For

                            ' Only logged here; the value is not used further in this method.
                            Dim GlobalFiltersOff = _settings.GlobalFiltersOff
                            FTLog.Debug($"Global filters ON (SyncPrivates, SyncCustomForms, SyncInLastMonths, etc.. = {GlobalFiltersOff.ToString}")

                            Dim allowedFolderCopyList As New List(Of String)
                            ' The root folder is copied unless this store's filter says it
                            ' contains the root; a store without a filter always has its root
                            ' copied.
                            If FilterManager.Filters(beStore.LeftStorePath) IsNot Nothing Then
                                If Not FilterManager.Filters(beStore.LeftStorePath).ContainsRoot Then
                                    If Not SyncRootFolder(beStore.LeftStore.IPMRootFolder, beStore, False, worker, e) Then Return FtSyncStatus.SyncStopped
                                End If
                            Else
                                If Not SyncRootFolder(beStore.LeftStore.IPMRootFolder, beStore, False, worker, e) Then Return FtSyncStatus.SyncStopped
                            End If
                            ' Read again after the deletion pass; this loop walks the left store,
                            ' whose folders that pass does not touch.
                            foldersCount = beStore.LeftStore.IPMRootFolder.Folders.Count
                            For j As Integer = 1 To CInt(foldersCount)

                                Try
                                    currentFolder = beStore.LeftStore.IPMRootFolder.Folders.Item(j)

                                    ' Progress is reported before and after each top-level folder,
                                    ' and only when CalculateProgressBarValue returns True. The
                                    ' end value is scaled by the share of pairs among totalFiles;
                                    ' for example, 2 pairs out of 4 files give PrgBarSyncEndValue
                                    ' * 2 / 4, half of the full end value.
                                    If FTSyncCommon.CalculateProgressBarValue(_prgTotalItemsCount, _prgProcessedItemsCount, Data.Consts.PrgBarSyncStartValue, Data.Consts.PrgBarSyncEndValue * syncBeStores.Count / totalFiles, percent) Then
                                        worker.ReportProgress(percent, New ProgressReport(ProgressStages.ConvertingItems, IO.Path.GetFileName(beStore.LeftStorePath)))
                                    End If

                                    ' A hidden left folder is skipped, and the units the counting
                                    ' pass added for it, its item count and 1 for the folder
                                    ' itself, are taken back out of the progress total.
                                    If FTOutlookProvider.IsFolderHidden(currentFolder) Then
                                        DecreaseTotalItemsCountForProgressReport(currentFolder.Items.Count)
                                        DecreaseTotalItemsCountForProgressReport(1)
                                        Continue For
                                    End If

                                    ' An ignored folder is not copied itself, but SyncChildren
                                    ' still visits its subtree below.
                                    If Not IsFolderIgnored(FTOutlookProvider.PathWithoutTopName(CType(currentFolder, RDOFolder2).FolderPath)) Then
                                        ' A False from SyncFolder, which also comes from a folder
                                        ' kind mismatch or from a mapped right folder that no
                                        ' longer opens, ends the run with SyncStopped.
                                        If Not SyncFolder(currentFolder, beStore, False, allowedFolderCopyList, worker, e) Then Return FtSyncStatus.SyncStopped
                                    End If

                                    If FTSyncCommon.CalculateProgressBarValue(_prgTotalItemsCount, _prgProcessedItemsCount, Data.Consts.PrgBarSyncStartValue, Data.Consts.PrgBarSyncEndValue * syncBeStores.Count / totalFiles, percent) Then
                                        worker.ReportProgress(percent, New ProgressReport(ProgressStages.ConvertingItems, IO.Path.GetFileName(beStore.LeftStorePath)))
                                    End If

                                    If Not SyncChildren(currentFolder, beStore, False, allowedFolderCopyList, worker, e) Then Return FtSyncStatus.SyncStopped
                                    If worker.CancellationPending Then
                                        e.Cancel = True
                                        Return FtSyncStatus.SyncStopped
                                    End If

                                    System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)

                                Catch ex As FTDiskSpaceException
                                    Throw ex
                                Catch ex As Exception
                                    FTLog.Error(ex.Message)
                                    If FTLog.ConsecutiveErrCountReached Then
                                        Dim result As PathHelper.PathErrors
                                        If Not PathHelper.DirectoryExists(_settings(OstToPstSettings.DestinationPath.ToString).Value, result) AndAlso result <> PathHelper.PathErrors.EmptyPath Then
                                            FTLog.Error(String.Format(LogTexts.Errors_DestFldNotAvail2, _settings(OstToPstSettings.DestinationPath.ToString).Value))
                                            _syncCommon.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(LogTexts.Errors_DestFldNotAvail2, _settings(OstToPstSettings.DestinationPath.ToString).Value))
                                            Return FtSyncStatus.SyncFailed
                                        End If

                                        Dim storeFailure As String = String.Empty
                                        If Not FTStoreAgent.CheckStoreAvailable(beStore.LeftStore, storeFailure) Then
                                            SkipStore = True
                                            FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail, storeFailure))
                                            ' Exit For ends the copy loop; the SkipStore check
                                            ' after the final progress report then skips the rest
                                            ' of the pair.
                                            Exit For
                                        End If

                                        If Not FTStoreAgent.CheckStoreAvailable(beStore.RightStore, storeFailure) Then
                                            SkipStore = True
                                            FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail, storeFailure))
                                            Exit For
                                        End If
                                    End If
                                End Try
                            Next
                            ' The final progress for the pair compares ItemsCount with the folders
                            ' and items counted so far in FTStatistics, against an end value one
                            ' below the per-pair scaled one.
                            If FTSyncCommon.CalculateProgressBarValue(ItemsCount, FTStatistics.Totals.TotalFoldersCount + FTStatistics.Totals.TotalItemsFoundCount, Data.Consts.PrgBarSyncStartValue, Data.Consts.PrgBarSyncEndValue * syncBeStores.Count / totalFiles - 1, percent) Then
                                worker.ReportProgress(percent, New ProgressReport(ProgressStages.ConvertingItems, IO.Path.GetFileName(beStore.LeftStorePath)))
                            End If

                            If SkipStore Then Continue For

                            ' Reached only for a pair that was not skipped and raised no error: it
                            ' counts as succeeded, its tblSync row gets the time and direction,
                            ' and both store paths are saved.
                            _syncErrors.Succeed += 1
                            UpdatePSTSQLInfo(syncDirection, LeftStoreGUID, RightStoreGUID)
                            ' A path is saved for a GUID only when GetStorePath returns a
                            ' non-empty value.
                            Dim leftStorePath = FTOutlookProvider.GetStorePath(beStore.LeftStore, True)
                            Dim rightStorePath = FTOutlookProvider.GetStorePath(beStore.RightStore, True)

                            If Not String.IsNullOrEmpty(leftStorePath) Then FTDbProvider.SetStorePath(LeftStoreGUID, leftStorePath)
                            If Not String.IsNullOrEmpty(rightStorePath) Then FTDbProvider.SetStorePath(RightStoreGUID, rightStorePath)

                        Catch dex As FTDiskSpaceException
                            ' Disk space errors end the whole run.
                            Throw
                        Catch ex As Exception
                            ' Any other error marks the pair failed. Its FTFailedStore entry
                            ' carries the error count from the database plus one; if building that
                            ' entry fails, the failure is only logged. The loop then moves on to
                            ' the next pair.
                            Try
                                _syncErrors.FailedStores.Add(New FTFailedStore(beStore.SRCGuid, FTOutlookProvider.GetStorePath(beStore.LeftStore, False), ex.Message, FTDbProvider.GetPstErrorCount(beStore.SRCGuid) + 1))
                            Catch recordEx As Exception
                                FTLog.Error(recordEx.Message)
                            End Try
                            _syncErrors.Failed += 1
                            FTLog.Error(String.Format(LogTexts.Errors_StoreFailed, FTOutlookProvider.GetStorePath(beStore.LeftStore, False), ex.Message))
                            Continue For
                        End Try
                    Next

                    ' Pairs queued on the indexing worker are waited for, so Sync returns only
                    ' after their item sync has ended.
                    If _syncCommon.UseIndexingThread Then
                        IndexingWorker.WaitForFinish()
                    End If

                    ' Copies the logged error count for the whole run.
                    _syncErrors.Errors = FTLog.ErrorCount

                Catch dex As FTDiskSpaceException
                    Throw dex
                Catch ex As Exception
                    ' Anything else escaping the pair loop, such as an error while creating the
                    ' IndexingWorker, ends the run as SyncFailed.
                    FTLog.Error(ex.Message)
                    Return FtSyncStatus.SyncFailed
                End Try

            Finally
                ' COM references are released and, unless NoGC is set, a collection is forced so
                ' that remaining runtime callable wrappers let go of the stores. This runs on
                ' every return, including SyncStopped and SyncFailed.
                FTSyncCommon.ReleaseComObject(currentFolder)
                FTSyncCommon.ReleaseComObject(rdoparentFolder)
                currentFolder = Nothing
                rdoparentFolder = Nothing
                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try

            ' Returned once the pair loop finishes, even when some pairs failed or were skipped;
            ' those outcomes are recorded in _syncErrors.
            Return FtSyncStatus.SubActionSucceed
        End Function

#End Region

#Region "Private methods"

        ''' <summary>
        ''' Depth-first copy of Folder's subfolders in index order: each visible child not on the
        ''' ignore list is synced with SyncFolder before its own subfolders. Returns False on
        ''' cancellation or when any SyncFolder or nested call returns False, which the callers pass
        ''' up as a stop. Swap and allowedFolderCopyList are passed on unchanged to every level.
        ''' </summary>
        Private Function SyncChildren(ByRef Folder As RDOFolder, ByRef beStore As FTSyncBEStore, Swap As Boolean, allowedFolderCopyList As List(Of String), worker As System.ComponentModel.BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Boolean
            Dim childFolder As RDOFolder = Nothing
            Try
                Dim foldercount As Integer
                Try

                    foldercount = Folder.Folders.Count
                    For k = 1 To foldercount
                        If worker.CancellationPending Then
                            e.Cancel = True
                            Return False
                        End If

                        Try
                            childFolder = Folder.Folders.Item(k)
                            ' A child that comes back as Nothing or is hidden is skipped together
                            ' with its subtree.
                            If childFolder Is Nothing Then
                                Continue For
                            ElseIf FTOutlookProvider.IsFolderHidden(childFolder) Then
                                Continue For
                            End If

                            If IsFolderIgnored(FTOutlookProvider.PathWithoutTopName(CType(childFolder, RDOFolder2).FolderPath)) Then
                                Try
                                    ' An ignored child still has its subtree visited. Errors from
                                    ' that subtree are swallowed here, except running out of disk
                                    ' space, so one bad branch doesn't stop its siblings.
                                    If childFolder.Folders.Count > 0 AndAlso Not SyncChildren(childFolder, beStore, Swap, allowedFolderCopyList, worker, e) Then Return False
                                Catch diskEx As FTDiskSpaceException
                                    Throw
                                Catch
                                End Try
                            Else
                                If Not SyncFolder(childFolder, beStore, Swap, allowedFolderCopyList, worker, e) Then Return False
                                Try
                                    ' As for ignored children, errors from this child's subtree
                                    ' are swallowed, except disk space, so its later siblings are
                                    ' still synced.
                                    If childFolder.Folders.Count > 0 AndAlso Not SyncChildren(childFolder, beStore, Swap, allowedFolderCopyList, worker, e) Then Return False
                                Catch diskEx As FTDiskSpaceException
                                    Throw
                                Catch
                                End Try
                            End If
                        Catch diskEx As FTDiskSpaceException
                            Throw
                        Catch ex As Exception
                            ' Any other error leaving a child is rethrown as a plain Exception
                            ' that carries only the message.
                            Throw New Exception(ex.Message)
                        End Try
                        childFolder = Nothing
                    Next
                Catch diskEx As FTDiskSpaceException
                    Throw
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            Finally
                ' Runs at every nesting level, so unless NoGC is set a collection is forced once
                ' per visited parent.
                FTSyncCommon.ReleaseComObject(childFolder)
                childFolder = Nothing
                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Finds or creates the right-store counterpart of SourceFolder, then hands the pair to
        ''' item sync. The target is found by the stored mapping first, then by the same path in the
        ''' right store, and is created at that path as a last resort; a path match or a new folder
        ''' gets a new mapping. Returns True once the pair is handed off, and False on a folder kind
        ''' mismatch, on a mapped folder that can no longer be opened, or when direct item sync
        ''' returns False. Errors other than disk space are rethrown with only their message.
        ''' </summary>
        Private Function SyncFolder(ByRef SourceFolder As RDOFolder, ByRef beStore As FTSyncBEStore, ByVal Swap As Boolean, ByRef allowedFolderCopyList As List(Of String), worker As System.ComponentModel.BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Boolean
            Dim Result As Boolean = False
            Dim RefFolderEntryID As String = String.Empty
            Dim leftStore As RDOStore = beStore.LeftStore
            Dim rightStore As RDOStore = beStore.RightStore
            Dim sameType As Boolean
            Dim folderPath As String
            Dim tempFolder As RDOFolder = Nothing

            Try
                ' Statistics and progress are counted before the folder is processed, so they
                ' include folders that later fail; errors here are ignored.
                With FTStatistics.Totals
                    .TotalFoldersCount += 1
                    .TotalItemsFoundCount += SourceFolder.Items.Count
                End With
                With FTStatistics.Store(beStore.SRCGuid)
                    .TotalFoldersCount += 1
                    .TotalItemsFoundCount += SourceFolder.Items.Count
                End With
                IncreaseProcessedItemsCountForProgressReport(1)
                ' For example, a folder with 12 items adds 1 and then 12 processed units, while an
                ' empty one adds 1 and then PrgBarEmptyDirectoryItemsEquivalent.
                IncreaseProcessedItemsCountForProgressReport(SourceFolder.Items.Count)
            Catch
            End Try

            Try
                folderPath = CType(SourceFolder, RDOFolder2).FolderPath

                Try
                    ' Cleared so that a target left by the previous call cannot be used for this
                    ' folder.
                    NewFolder = Nothing
                    ' An empty result means this left folder has no mapping for the pair yet.
                    RefFolderEntryID = FTDbProvider.GetRightFolderEntryID(SourceFolder.EntryID, LeftStoreGUID, RightStoreGUID)

                    If String.IsNullOrEmpty(RefFolderEntryID) Then
                        Try
                            ' Without a mapping, a right folder at the same full path is adopted;
                            ' lookup errors other than disk space just leave NewFolder as Nothing.
                            NewFolder = FTOutlookProvider.GetFolderFromPath(rightStore, folderPath)
                        Catch diskEx As FTDiskSpaceException
                            Throw diskEx
                        Catch
                        End Try

                        ' Exit Try jumps past this block with no target and no mapping, so the
                        ' folder is created further down.
                        If NewFolder Is Nothing Then Exit Try

                        Try
                            ' If the source is one of the left store's default folders, the
                            ' adopted folder is marked as the same default folder; failures are
                            ' ignored.
                            If DefaulFolderCollectionLeft.ContainsKey(SourceFolder.EntryID) Then
                                CType(NewFolder, RDOFolder2).SetAsDefaultFolder(CInt(DefaulFolderCollectionLeft(SourceFolder.EntryID)))
                            End If
                        Catch : End Try

                        ' Kinds are compared by mapping each folder's DefaultMessageClass through
                        ' GetRdoFolderTypeFromItemType; a mismatch returns False and records no
                        ' mapping.
                        sameType = FTOutlookProvider.GetRdoFolderTypeFromItemType(NewFolder.DefaultMessageClass) = FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass)
                        If Not sameType Then
                            Return False
                        End If

                        FTDbProvider.AddFoldersMetadata(SourceFolder.EntryID, NewFolder.EntryID, LeftStoreGUID, RightStoreGUID, SyncID, Swap)
                    Else
                        Try
                            ' With a mapping, the right folder is opened by entry ID; any failure
                            ' leaves NewFolder as Nothing, which is handled after this block.
                            NewFolder = rightStore.GetFolderFromID(RefFolderEntryID)
                        Catch : End Try

                        If NewFolder IsNot Nothing Then

                            sameType = FTOutlookProvider.GetRdoFolderTypeFromItemType(NewFolder.DefaultMessageClass) = FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass)

                            If Not sameType Then
                                Return False
                            End If

                            ' Parents are compared by their paths after PathWithoutTopName; when
                            ' they differ, the mapped folder is moved to the parent path the
                            ' source has now.
                            Dim sourceFolderparent As RDOFolder2 = CType(SourceFolder.Parent, RDOFolder2)
                            Dim newFolderparent As RDOFolder2 = CType(NewFolder.Parent, RDOFolder2)
                            If FTOutlookProvider.PathWithoutTopName(sourceFolderparent.FolderPath) <> FTOutlookProvider.PathWithoutTopName(newFolderparent.FolderPath) Then

                                Dim actualSourceFolderParent As RDOFolder = Nothing
                                Try
                                    Try
                                        ' The destination parent is looked up in the right store
                                        ' by the source parent's full path and, when missing,
                                        ' created there with the kind of the mapped folder's
                                        ' current parent.
                                        actualSourceFolderParent = FTOutlookProvider.GetFolderFromPath(rightStore, sourceFolderparent.FolderPath)
                                    Catch
                                    End Try
                                    If actualSourceFolderParent Is Nothing Then
                                        actualSourceFolderParent = FTOutlookProvider.CreateFolder(rightStore, leftStore, sourceFolderparent.FolderPath, FTOutlookProvider.GetRdoFolderTypeFromItemType(newFolderparent.DefaultMessageClass))
                                    End If

                                    ' Up to 19 move attempts. The first try uses the source name;
                                    ' after each failure the folder is renamed with the attempt
                                    ' number appended and tried again. For a source named Projects
                                    ' the moves are tried as Projects, Projects1 and so on up to
                                    ' Projects18, and if all fail the folder stays where it was,
                                    ' named Projects19. A failed rename leaves the loop through
                                    ' the outer Catch.
                                    For i = 1 To 19
                                        Try
                                            If i = 1 Then NewFolder.Name = SourceFolder.Name
                                            NewFolder.MoveTo(actualSourceFolderParent)
                                            Exit For
                                        Catch
                                        End Try

                                        NewFolder.Name = SourceFolder.Name & i.ToString
                                    Next
                                Catch
                                Finally
                                    FTComObjects.ReleaseComObject(actualSourceFolderParent)
                                    actualSourceFolderParent = Nothing
                                End Try
                            End If

                            Dim j As Integer = 0
                            ' The loop restores the source name, or a numbered one where the plain
                            ' name clashes, and stops as soon as a name has been accepted.
                            If NewFolder.Name <> SourceFolder.Name Then
                                ' For a source named Projects the names tried are Projects, then
                                ' Projects1 to Projects19, twenty tries at most; if every rename
                                ' fails, the current name stays.
                                While j <= 19
                                    Try
                                        If j = 0 Then
                                            NewFolder.Name = SourceFolder.Name
                                        Else
                                            NewFolder.Name = SourceFolder.Name & j.ToString
                                        End If

                                        Exit While
                                    Catch
                                    End Try
                                    j += 1
                                End While
                            End If
                        End If
                    End If
                Catch diskEx As FTDiskSpaceException
                    Throw diskEx
                Catch
                End Try

                ' No target at this point means either that the mapped folder could not be opened
                ' or that nothing was found at the path.
                If NewFolder Is Nothing Then
                    If Not String.IsNullOrEmpty(RefFolderEntryID) Then
                        ' The stale mapping is removed by the source entry ID and False is
                        ' returned, so the run stops with SyncStopped; the next run finds no
                        ' mapping and goes by path.
                        FTDbProvider.RemoveFolderMetadata(SourceFolder.EntryID, LeftStoreGUID, RightStoreGUID, SyncID, Swap)

                        Return False
                    Else
                        Try
                            ' The folder is created at the source's full path in the right store
                            ' with the source's kind; errors other than disk space leave NewFolder
                            ' as Nothing.
                            NewFolder = FTOutlookProvider.CreateFolder(rightStore, leftStore, folderPath, FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass))
                        Catch diskEx As FTDiskSpaceException
                            Throw
                        Catch
                        End Try

                        Try
                            If DefaulFolderCollectionLeft.ContainsKey(SourceFolder.EntryID) Then
                                CType(NewFolder, RDOFolder2).SetAsDefaultFolder(CInt(DefaulFolderCollectionLeft(SourceFolder.EntryID)))
                            End If
                        Catch
                        End Try

                        ' The created folder's kind is checked in the same way, and only a match
                        ' is recorded as a mapping.
                        sameType = FTOutlookProvider.GetRdoFolderTypeFromItemType(NewFolder.DefaultMessageClass) = FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass)
                        If Not sameType Then
                            Return False
                        Else
                            FTDbProvider.AddFoldersMetadata(SourceFolder.EntryID, NewFolder.EntryID, LeftStoreGUID, RightStoreGUID, SyncID, Swap)
                        End If
                    End If
                End If

                If NewFolder IsNot Nothing Then
                    ' Checked once more before the handoff; Result stays False if the kinds
                    ' differ.
                    If FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass) = FTOutlookProvider.GetRdoFolderTypeFromItemType(NewFolder.DefaultMessageClass) Then
                        ' Item sync uses the ID read from the database for the left store, while
                        ' the folder metadata above is written with the SyncID field set by
                        ' DefinePSTSQL.
                        Dim leftStoreSyncId As Integer = FTDbProvider.GetSyncID(LeftStoreGUID, True)
                        ' Without Swap the left folder is the source of item sync; with Swap the
                        ' right folder is, while the left store's sync ID and GUID are passed
                        ' either way. Sync itself always passes False.
                        If Not Swap Then

                            ' With the indexing thread on, the pair is only queued and its result
                            ' is not awaited here; otherwise SyncOutlookFolders runs now, and a
                            ' False from it stops the walk.
                            If _syncCommon.UseIndexingThread Then
                                IndexingWorker.AddToIndex(1, SourceFolder, NewFolder, leftStoreSyncId, LeftStoreGUID)
                            Else
                                If Not _outlookFoldersSync.SyncOutlookFolders(1, SourceFolder, NewFolder, leftStoreSyncId, LeftStoreGUID, worker, e) Then Return False
                            End If

                            Result = True
                        Else

                            If _syncCommon.UseIndexingThread Then
                                IndexingWorker.AddToIndex(1, NewFolder, SourceFolder, leftStoreSyncId, LeftStoreGUID)
                            Else
                                If Not _outlookFoldersSync.SyncOutlookFolders(1, NewFolder, SourceFolder, leftStoreSyncId, LeftStoreGUID, worker, e) Then Return False
                            End If

                            Result = True
                        End If
                    End If
                End If


            Catch diskEx As FTDiskSpaceException
                Throw diskEx
            Catch ex As Exception
                Throw New Exception(ex.Message)
            Finally
                FTSyncCommon.ReleaseComObject(tempFolder)
                tempFolder = Nothing
                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Matches the left store's top folder with the right store's in the same way SyncFolder
        ''' does, with these differences: a kind mismatch or a mapped folder that no longer opens
        ''' returns True so the store's other folders still run; a mapped folder is only renamed to
        ''' the source name and never moved; default folders are not marked; and creation errors are
        ''' not swallowed but reach Sync's per-pair handler. It returns False only when direct item
        ''' sync does.
        ''' </summary>
        Private Function SyncRootFolder(ByRef SourceFolder As RDOFolder, ByRef beStore As FTSyncBEStore, ByVal swap As Boolean, worker As System.ComponentModel.BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Boolean
            Dim sameType As Boolean
            Dim Result As Boolean = False
            Dim RefFolderEntryID As String = String.Empty
            Dim leftStore As RDOStore = beStore.LeftStore
            Dim rightStore As RDOStore = beStore.RightStore
            Dim folderPath As String
            Dim parentPath As String
            Dim tempFolder As RDOFolder = Nothing

            Try
                ' Counted into the totals and the progress like any other folder.
                FTStatistics.Totals.TotalFoldersCount += 1
                FTStatistics.Totals.TotalItemsFoundCount += SourceFolder.Items.Count

                FTStatistics.Store(beStore.SRCGuid).TotalFoldersCount += 1
                FTStatistics.Store(beStore.SRCGuid).TotalItemsFoundCount += SourceFolder.Items.Count

                IncreaseProcessedItemsCountForProgressReport(1)
                IncreaseProcessedItemsCountForProgressReport(SourceFolder.Items.Count)
            Catch
            End Try

            Try
                folderPath = CType(SourceFolder, RDOFolder2).FolderPath
                parentPath = CType(SourceFolder.Parent, RDOFolder2).FolderPath

                Try
                    NewFolder = Nothing
                    RefFolderEntryID = FTDbProvider.GetRightFolderEntryID(SourceFolder.EntryID, LeftStoreGUID, RightStoreGUID)

                    If String.IsNullOrEmpty(RefFolderEntryID) Then
                        Try
                            NewFolder = FTOutlookProvider.GetFolderFromPath(rightStore, folderPath)
                        Catch diskEx As FTDiskSpaceException
                            Throw
                        Catch
                        End Try

                        ' Exit Try skips ahead with no target, so the folder is created below.
                        If NewFolder Is Nothing Then Exit Try

                        sameType = FTOutlookProvider.GetRdoFolderTypeFromItemType(NewFolder.DefaultMessageClass) = FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass)
                        If Not sameType Then
                            ' A mismatch here still returns True, so the pair continues without
                            ' the root's items being synced.
                            Return True
                        End If

                        FTDbProvider.AddFoldersMetadata(SourceFolder.EntryID, NewFolder.EntryID, LeftStoreGUID, RightStoreGUID, SyncID, swap)
                    Else
                        Try
                            NewFolder = rightStore.GetFolderFromID(RefFolderEntryID)
                        Catch
                        End Try

                        If NewFolder IsNot Nothing Then
                            Try
                                ' A mapped root is only renamed to the source name; a failed
                                ' rename is ignored.
                                NewFolder.Name = SourceFolder.Name
                            Catch
                            End Try
                        End If
                    End If
                Catch diskEx As FTDiskSpaceException
                    Throw diskEx
                Catch
                End Try

                If NewFolder Is Nothing Then
                    If Not String.IsNullOrEmpty(RefFolderEntryID) Then
                        ' The mapping is removed and True lets the pair go on without the root's
                        ' items; the next run finds no mapping and looks up the path again.
                        FTDbProvider.RemoveFolderMetadata(RefFolderEntryID, LeftStoreGUID, RightStoreGUID, SyncID, swap)
                        Return True
                    Else
                        ' Unlike in SyncFolder, a creation error is not caught here and reaches
                        ' Sync's per-pair handler, which marks the store failed.
                        NewFolder = FTOutlookProvider.CreateFolder(rightStore, leftStore, folderPath, FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass))
                        sameType = FTOutlookProvider.GetRdoFolderTypeFromItemType(NewFolder.DefaultMessageClass) = FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass)
                        If Not sameType Then
                            Return True
                        Else
                            FTDbProvider.AddFoldersMetadata(SourceFolder.EntryID, NewFolder.EntryID, LeftStoreGUID, RightStoreGUID, SyncID, swap)
                        End If
                    End If
                End If

                If NewFolder IsNot Nothing Then
                    If FTOutlookProvider.GetRdoFolderTypeFromItemType(SourceFolder.DefaultMessageClass) = FTOutlookProvider.GetRdoFolderTypeFromItemType(NewFolder.DefaultMessageClass) Then
                        Dim leftStoreSyncId As Integer = FTDbProvider.GetSyncID(LeftStoreGUID, True)
                        If Not swap Then
                            If _syncCommon.UseIndexingThread Then
                                IndexingWorker.AddToIndex(1, SourceFolder, NewFolder, leftStoreSyncId, LeftStoreGUID)
                            Else
                                If Not _outlookFoldersSync.SyncOutlookFolders(1, SourceFolder, NewFolder, leftStoreSyncId, LeftStoreGUID, worker, e) Then Return False
                            End If
                            Result = True
                        Else
                            If _syncCommon.UseIndexingThread Then
                                IndexingWorker.AddToIndex(1, NewFolder, SourceFolder, leftStoreSyncId, LeftStoreGUID)
                            Else
                                If Not _outlookFoldersSync.SyncOutlookFolders(1, NewFolder, SourceFolder, leftStoreSyncId, LeftStoreGUID, worker, e) Then Return False
                            End If
                            Result = True
                        End If
                    End If
                End If
            Catch diskEx As FTDiskSpaceException
                Throw diskEx
            Catch ex As Exception
                Throw New Exception(ex.Message)
            Finally
                FTSyncCommon.ReleaseComObject(tempFolder)
                tempFolder = Nothing
                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try
            ' True whether or not the pair was handed off.
            Return True
        End Function
        ''' <summary>
        ''' Rebuilds in Store the chain of folders along sourceFolder's path, creating each missing
        ''' level with the name and item kind of the folder at the same path in sourceFolder's
        ''' store. Errors are logged and not rethrown, so a chain can stop partway.
        ''' </summary>
        Private Sub AddFolder(ByRef sourceFolder As RDOFolder, ByRef Store As RDOStore)
            Dim FolderPath As String
            Dim folders() As String
            Dim i As Integer
            Dim rdoRefFolder As RDOFolder = Nothing
            Dim rdoCurrentFolder As RDOFolder = Nothing
            Try

                FolderPath = CType(sourceFolder, RDOFolder2).FolderPath
                ' FolderPath is expected to start with two backslashes. For example,
                ' \\Store\Inbox\Projects becomes Store\Inbox\Projects and splits into Store, Inbox
                ' and Projects; the first element names the store and is used only as part of each
                ' lookup path.
                FolderPath = FolderPath.Remove(0, 2)
                folders = FolderPath.Split("\"c)

                ' A path holding only the store element creates nothing.
                If folders.Length > 1 Then
                    ' The top-level path, \\Store\Inbox in the example, is looked up first and,
                    ' when missing, added under the IPM root.
                    Dim currentPath As String = ("\\" + folders(0)) & "\" & folders(1)
                    rdoRefFolder = FTOutlookProvider.GetFolderFromPath(Store, currentPath)

                    If rdoRefFolder Is Nothing Then
                        rdoCurrentFolder = FTOutlookProvider.GetFolderFromPath(sourceFolder.Store, currentPath)
                        ' The new folder takes the name of the source-store folder at the same
                        ' path, and its kind comes from that folder's item type through
                        ' ItemTypeToFolderType.
                        rdoRefFolder = Store.IPMRootFolder.Folders.Add(rdoCurrentFolder.Name, ItemTypeToFolderType(rdoCurrentFolder.DefaultItemType))
                    End If

                    Dim rdoParent As RDOFolder = rdoRefFolder
                    If folders.Length - 1 >= 2 Then
                        ' Each deeper level is looked up by the growing path,
                        ' \\Store\Inbox\Projects next in the example, and added under the previous
                        ' level when missing.
                        For i = 2 To folders.Length - 1
                            currentPath += "\" & folders(i)
                            rdoRefFolder = FTOutlookProvider.GetFolderFromPath(Store, currentPath)

                            If rdoRefFolder Is Nothing Then
                                rdoCurrentFolder = FTOutlookProvider.GetFolderFromPath(sourceFolder.Store, currentPath)
                                rdoRefFolder = rdoParent.Folders.Add(rdoCurrentFolder.Name, ItemTypeToFolderType(rdoCurrentFolder.DefaultItemType))
                            End If

                            rdoParent = rdoRefFolder
                        Next
                    End If
                End If

            Catch ex As Exception
                FTLog.Error(ex.Message)
            Finally
                FTSyncCommon.ReleaseComObject(rdoCurrentFolder)
                FTSyncCommon.ReleaseComObject(rdoRefFolder)
                rdoCurrentFolder = Nothing
                rdoRefFolder = Nothing
                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Each of these helpers goes through UpdateItemsCountForProgressReport, so a count of 0
        ''' still moves the counter.
        ''' </summary>
        Private Sub IncreaseTotalItemsCountForProgressReport(count As Long)
            _prgTotalItemsCount = UpdateItemsCountForProgressReport(count, _prgTotalItemsCount, True)
        End Sub

        Private Sub DecreaseTotalItemsCountForProgressReport(count As Long)
            _prgTotalItemsCount = UpdateItemsCountForProgressReport(count, _prgTotalItemsCount, False)
        End Sub

        Private Sub IncreaseProcessedItemsCountForProgressReport(count As Long)
            _prgProcessedItemsCount = UpdateItemsCountForProgressReport(count, _prgProcessedItemsCount, True)
        End Sub
        ''' <summary>
        ''' Applies count to currentCount and returns the new value, with 0 replaced by
        ''' PrgBarEmptyDirectoryItemsEquivalent. For example, from 10 an increase of 5 gives 15 and
        ''' an increase of 0 gives 10 plus that constant; a decrease of 0 subtracts the constant,
        ''' matching what the counting pass added for an empty folder.
        ''' </summary>
        Private Function UpdateItemsCountForProgressReport(count As Long, currentCount As Long, increase As Boolean) As Long
            If count = 0 Then count = Data.Consts.PrgBarEmptyDirectoryItemsEquivalent
            If increase Then
                Return currentCount + count
            Else
                Return currentCount - count
            End If
        End Function

        Private Sub ResetItemsCountForProgressReport()
            _prgTotalItemsCount = 0
            _prgProcessedItemsCount = 0
        End Sub

        ''' <summary>
        ''' Running total, from the counting pass, of the folders and items of both stores of each
        ''' pair; Sync passes it to the final progress calculation of each pair. Callers may also
        ''' read or set it.
        ''' </summary>
        Public Property ItemsCount As Long
            Get
                Return _itemsCount
            End Get
            Set(ByVal value As Long)
                _itemsCount = value
            End Set
        End Property
        ''' <summary>
        ''' Adds to count the number of folders in folders and, recursively, each folder's item
        ''' count and its subfolders. With updatePrgCounter set, the same numbers go into the
        ''' progress total. Example: two folders, the first with 3 items and one subfolder of 2
        ''' items, the second empty: count grows by 2 + 3 + 1 + 2 + 0 = 8, and the progress total by
        ''' that 8 plus PrgBarEmptyDirectoryItemsEquivalent for the empty folder. Returns False only
        ''' on cancellation.
        ''' </summary>
        Private Function GetFoldersCount(ByRef folders As RDOFolders, ByRef count As Long, worker As System.ComponentModel.BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs, updatePrgCounter As Boolean) As Boolean
            Try
                ' Nothing counts as an empty level.
                If folders Is Nothing Then Return True
                count += folders.Count

                If updatePrgCounter AndAlso folders.Count > 0 Then
                    IncreaseTotalItemsCountForProgressReport(folders.Count)
                End If
                For i = 1 To folders.Count
                    If worker.CancellationPending Then
                        e.Cancel = True
                        Return False
                    End If

                    Try
                        Dim folderItemsCount As Integer = 0
                        Try
                            ' If the items cannot be read, the folder counts as 0 items and adds
                            ' nothing to the progress total.
                            folderItemsCount = folders.Item(i).Items.Count
                            If updatePrgCounter Then
                                IncreaseTotalItemsCountForProgressReport(folderItemsCount)
                            End If
                        Catch
                        End Try
                        count += folderItemsCount
                        ' A failure in one subtree is logged and the next sibling is still
                        ' counted.
                        If Not GetFoldersCount(folders.Item(i).Folders, count, worker, e, updatePrgCounter) Then Return False
                    Catch ex As Exception
                        FTLog.Error(ex.Message)
                    End Try
                    ' Pauses by the monitor delay after each folder.
                    Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                Next
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Stamps the pair's tblSync row with the current time and the sync direction. The row is
        ''' matched by both GUID strings in left-right order, and it exists because DefinePSTSQL ran
        ''' for the pair earlier. Errors are rethrown with only their message.
        ''' </summary>
        Private Sub UpdatePSTSQLInfo(SyncDirection As Short, StoreGUID1 As Guid, StoreGUID2 As Guid)
            Try
                Dim connection As SQLite.SQLiteConnection = FTDbProvider.GetSQLConnection

                ' Using disposes the connection obtained from FTDbProvider when the update ends.
                Using connection
                    Using command As SQLite.SQLiteCommand = connection.CreateCommand()
                        Dim currentTime As DateTime = Now

                        With command
                            connection.Open()
                            .CommandText = "UPDATE tblSync SET LastSyncTime = @lastSyncTime , SyncType =  @syncType WHERE Guid1 = @guid1 AND Guid2 = @guid2"
                            ' ToFileTime gives 100-nanosecond intervals since 1601 in UTC, even
                            ' though Now is local time.
                            .Parameters.AddWithValue("@lastSyncTime", currentTime.ToFileTime)
                            .Parameters.AddWithValue("@syncType", SyncDirection)
                            .Parameters.AddWithValue("@guid1", StoreGUID1.ToString)
                            .Parameters.AddWithValue("@guid2", StoreGUID2.ToString)
                            .ExecuteNonQuery()
                            .Dispose()
                        End With
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Finds the tblSync row for the left and right GUIDs, in that order, and loads its ID into
        ''' SyncID; when no row exists, one is inserted and its new ID is read back. A found row
        ''' whose ID is null or 0 leaves SyncID as it was. Errors are rethrown with only their
        ''' message.
        ''' </summary>
        Private Sub DefinePSTSQL(StoreGUID1 As Guid, StoreGUID2 As Guid)
            Try
                Dim connection As SQLite.SQLiteConnection = FTDbProvider.GetSQLConnection

                Using connection
                    Using command As SQLite.SQLiteCommand = connection.CreateCommand()
                        With command
                            .CommandText = "SELECT ID, SyncType, LastSyncTime FROM tblSync WHERE Guid1 = @guid1 AND Guid2 = @guid2"
                            .Parameters.AddWithValue("@guid1", StoreGUID1.ToString)
                            .Parameters.AddWithValue("@guid2", StoreGUID2.ToString)

                            connection.Open()
                            Using dr As SQLiteDataReader = .ExecuteReader()
                                With dr
                                    If .Read() Then

                                        If Not IsDBNull(.GetValue(0)) Then
                                            If .GetValue(0) <> 0 Then SyncID = .GetInt64(0)
                                        End If

                                    Else
                                        ' The insert and the ID query use the same connection;
                                        ' last_insert_rowid is kept per connection, so the ID read
                                        ' back belongs to this insert.
                                        Using insertCommand As SQLiteCommand = connection.CreateCommand
                                            With insertCommand
                                                .CommandText = "INSERT INTO tblSync (Guid1, Guid2) VALUES (@guid1, @guid2)"
                                                .Parameters.AddWithValue("@guid1", StoreGUID1.ToString)
                                                .Parameters.AddWithValue("@guid2", StoreGUID2.ToString)
                                                .ExecuteNonQuery()
                                                ' Cleared because the follow-up SELECT takes no
                                                ' parameters.
                                                .Parameters.Clear()
                                                .CommandText = "SELECT last_insert_rowid();"

                                                Using insertedIDReader = .ExecuteReader()
                                                    If insertedIDReader.Read Then
                                                        SyncID = insertedIDReader.GetInt64(0)
                                                    End If
                                                End Using
                                            End With
                                        End Using
                                    End If
                                End With
                            End Using
                        End With
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Maps the entry ID of each of the store's default folders to its kind, starting from an
        ''' empty map. Each folder is tried in its own Try, so a kind the store lacks is simply left
        ''' out. Dictionary.Add throws on an entry ID already present, and that Try swallows it, so
        ''' the first kind listed for a folder wins.
        ''' </summary>
        Private Sub CreateDefaulFolderCollectionLeft(ByRef Store As RDOStore)
            Dim defaultFolder As RDOFolder = Nothing
            Try
                DefaulFolderCollectionLeft = New Dictionary(Of String, rdoDefaultFolders)

                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderCalendar)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderContacts)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderInbox)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderJournal)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderJournal)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderNotes)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderNotes)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderSentMail)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderTasks)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderTasks)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderDrafts)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderLocalFailures)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderLocalFailures)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderRssFeeds)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderRssFeeds)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderOutbox)
                    defaultFolder = Nothing
                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems)
                    DefaulFolderCollectionLeft.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderDeletedItems)
                    defaultFolder = Nothing

                Catch
                End Try
            Catch ex As Exception
                FTLog.Error(ex.Message)
            Finally
                FTSyncCommon.ReleaseComObject(defaultFolder)
                defaultFolder = Nothing
                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Deletes RightFolder when the left folder mapped to it no longer opens, then removes the
        ''' mapping under both entry IDs. A right folder with no mapping, one whose left folder
        ''' still opens, or one found in the right default-folder map is left alone. Errors are
        ''' rethrown with only their message.
        ''' </summary>
        Private Sub SyncDeletedFolder(ByRef RightFolder As RDOFolder, ByRef beStore As FTSyncBEStore)
            Dim leftFolder As RDOFolder = Nothing
            Try
                Dim leftFolderEntryId As String
                Dim rightFolderEntryId As String

                Try
                    rightFolderEntryId = RightFolder.EntryID
                    leftFolderEntryId = FTDbProvider.GetLeftFolderEntryID(rightFolderEntryId, beStore.SRCGuid, beStore.DESTGuid)

                    ' Nothing from the database means this right folder was never mapped, so it is
                    ' kept.
                    If leftFolderEntryId Is Nothing Then Return

                    leftFolder = FTOutlookProvider.GetFolderFromID(leftFolderEntryId, beStore.LeftStore)
                    If leftFolder Is Nothing AndAlso Not DefaulFolderCollectionRight.ContainsKey(rightFolderEntryId) Then

                        ' Deletion comes first; if it throws, the mapping entries stay in place
                        ' for the next run.
                        RightFolder.Delete()
                        FTDbProvider.RemoveFolderMetadata(rightFolderEntryId, beStore.SRCGuid, beStore.DESTGuid, SyncID, False)
                        FTDbProvider.RemoveFolderMetadata(leftFolderEntryId, beStore.SRCGuid, beStore.DESTGuid, SyncID, False)
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            Finally
                FTComObjects.ReleaseComObject(leftFolder)
            End Try
        End Sub
        ''' <summary>
        ''' Walks rightFolder's subfolders from the last index to the first, running
        ''' SyncDeletedFolder on each child not on the ignore list and then on its subtree; an
        ''' ignored child is kept itself, but its subtree is still checked. An error on one child is
        ''' logged and the walk goes on to the next. Returns False only on cancellation, which is
        ''' checked before the walk and after each child.
        ''' </summary>
        Private Function SyncDeletedFolderChildren(ByRef rightFolder As RDOFolder, ByRef beStore As FTSyncBEStore, worker As System.ComponentModel.BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Boolean
            Dim childFolder As RDOFolder = Nothing
            Try
                Dim foldercount As Integer
                Try

                    If worker.CancellationPending Then
                        e.Cancel = True
                        Return False
                    End If

                    foldercount = rightFolder.Folders.Count
                    For k = foldercount To 1 Step -1

                        Try
                            childFolder = rightFolder.Folders.Item(k)
                            If childFolder Is Nothing Then
                                Continue For
                            End If

                            If IsFolderIgnored(FTOutlookProvider.PathWithoutTopName(CType(childFolder, RDOFolder2).FolderPath)) Then
                                Try
                                    If childFolder.Folders.Count > 0 AndAlso Not SyncDeletedFolderChildren(childFolder, beStore, worker, e) Then Return False
                                Catch
                                End Try
                            Else
                                SyncDeletedFolder(childFolder, beStore)
                                Try
                                    If childFolder.Folders.Count > 0 AndAlso Not SyncDeletedFolderChildren(childFolder, beStore, worker, e) Then Return False
                                Catch

                                End Try
                            End If

                            If worker.CancellationPending Then
                                e.Cancel = True
                                Return False
                            End If
                        Catch ex As Exception
                            FTLog.Error(String.Format(LogTexts.Errors_SyncDeletedFolderFailed, ex.Message))
                        End Try

                        If worker.CancellationPending Then
                            e.Cancel = True
                            Return False
                        End If
                    Next

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            Finally
                FTComObjects.ReleaseComObject(childFolder)
                childFolder = Nothing

                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Built like the left map but over the right store, from the same default folders except
        ''' Deleted Items; SyncDeletedFolder uses it to keep those right folders from being deleted.
        ''' </summary>
        Private Sub CreateDefaulFolderCollectionRight(ByRef Store As RDOStore)
            Dim defaultFolder As RDOFolder = Nothing
            Try
                DefaulFolderCollectionRight = New Dictionary(Of String, rdoDefaultFolders)

                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderCalendar)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderContacts)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderInbox)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderJournal)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderJournal)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderNotes)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderNotes)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderSentMail)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderTasks)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderTasks)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderDrafts)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderLocalFailures)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderLocalFailures)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderRssFeeds)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderRssFeeds)
                    defaultFolder = Nothing

                Catch
                End Try
                Try
                    defaultFolder = Store.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox)
                    DefaulFolderCollectionRight.Add(defaultFolder.EntryID, rdoDefaultFolders.olFolderOutbox)
                    defaultFolder = Nothing

                Catch
                End Try
            Catch ex As Exception
                FTLog.Error(ex.Message)
            Finally
                FTSyncCommon.ReleaseComObject(defaultFolder)
                defaultFolder = Nothing
                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Converts an item type number into the default-folder constant that AddFolder passes to
        ''' Folders.Add as a folder type. The numbers 0 to 5 map as listed; for example, 3 gives
        ''' olFolderTasks, and any other value gives 0.
        ''' </summary>
        Private Function ItemTypeToFolderType(ByVal ItemType As Long) As Long
            If ItemType = 0 Then Return rdoDefaultFolders.olFolderInbox
            If ItemType = 1 Then Return rdoDefaultFolders.olFolderCalendar
            If ItemType = 2 Then Return rdoDefaultFolders.olFolderContacts
            If ItemType = 3 Then Return rdoDefaultFolders.olFolderTasks
            If ItemType = 4 Then Return rdoDefaultFolders.olFolderJournal
            If ItemType = 5 Then Return rdoDefaultFolders.olFolderNotes

            Return 0
        End Function

        ''' <summary>
        ''' True when some entry in FolderFilters has a non-null value equal to folderPath. Every
        ''' caller passes the path through PathWithoutTopName first, and FolderFilters must already
        ''' be set for the current pair.
        ''' </summary>
        Private Function IsFolderIgnored(ByVal folderPath As String) As Boolean
            Return FolderFilters.Find(Function(f) f.value IsNot Nothing And f.value = folderPath) IsNot Nothing
        End Function

#End Region

        Public Event ReportEvent(ByVal value As Integer, ByVal fileName As String)
    End Class
End Namespace
