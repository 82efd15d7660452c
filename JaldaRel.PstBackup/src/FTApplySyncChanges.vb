' Applies the differences found between paired Outlook stores, opened as Redemption RDO objects,
' and keeps a SQLite table tblItems that links each left item's entry ID to its right partner.
' Apply runs the steps in a fixed order: ConstructFoldersCollection counts the work per folder,
' ProcessNewPairs records already-matched pairs, ProcessDeletes removes partners of deleted items,
' ProcessNewItems copies new left items across and ProcessModifiedItems copies changed items over
' their partners. Each step uses its own connection and transaction and shares skipStores to pass
' over stores found unavailable. Each step also lowers per-folder counts, so FlushHashCodes
' refreshes a folder's stored hashes after its last item.
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.OutlookFilters
Imports JaldaRel.PstBackup.Data
Imports JaldaRel.PstBackup.Data.Enums
Imports JaldaRel.PstBackup.Synchronization
Imports JaldaRel.SettingsProvider.Settings
Imports JaldaRel.StoreProvider
Imports JaldaRel.Texts
Imports JaldaRel.Utils.SystemMonitor
Imports Ost2Pst.Data.Classes
Imports Ost2Pst.Data.Enums
Imports Redemption
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Data
Imports JaldaRel.Stats

<ComVisible(False)>
Public Class FTApplySyncChanges

    ''' <summary>
    ''' Reset to zero at the start of every Apply call.
    ''' </summary>
    Private CurrentCount As Long = 0
    ''' <summary>
    ''' Holds the MainCount argument of the latest Apply call. Apply's parameter has the same name,
    ''' so the field must be reached through Me there.
    ''' </summary>
    Private MainCount As Long = 0
    ''' <summary>
    ''' Count of outstanding SyncNewItem workers. ProcessNewItems sets it to the size of
    ''' NewItemsRightCollection, and SyncNewItem lowers it with Interlocked.Decrement, signalling
    ''' its reset event when the value reaches zero.
    ''' </summary>
    Private numBusy As Integer = 0
    Private ReadOnly _syncCommon As FTSyncCommon
    ''' <summary>
    ''' Number of processed items between forced garbage collections in the per-item loops.
    ''' ProcessNewItems also subtracts this amount from _ItemCount each time the interval is
    ''' reached, so the progress calculation works on what remains.
    ''' </summary>
    Private Const GarbageInterval = 1000
    ''' <summary>
    ''' Set to FtSyncStatus.DestinationNotAvailable by any step whose error handler finds that the
    ''' consecutive-error limit was reached and the configured destination directory cannot be
    ''' found.
    ''' </summary>
    Private SyncStatus As FtSyncStatus
    Private _settings As FTSettingsProvider

    Event ReportEvent(ByVal value As Long)

    ''' <summary>
    ''' Per-folder work counters keyed by the integer FolderID. ConstructFoldersCollection replaces
    ''' the whole dictionary at the start of each Apply, and the processing steps decrement the
    ''' entries as they handle items.
    ''' </summary>
    Private _FolderPairs As Dictionary(Of Integer, FTFoldersPair)

    ''' <summary>
    ''' The getter creates an empty dictionary on first use, so readers never see Nothing even
    ''' before ConstructFoldersCollection has run; the setter can still store Nothing, which the
    ''' next get replaces.
    ''' </summary>
    Public Property FolderPairs() As Dictionary(Of Integer, FTFoldersPair)
        Get
            If _FolderPairs Is Nothing Then
                _FolderPairs = New Dictionary(Of Integer, FTFoldersPair)
            End If

            Return _FolderPairs
        End Get
        Set(ByVal value As Dictionary(Of Integer, FTFoldersPair))
            _FolderPairs = value
        End Set
    End Property


    ''' <summary>
    ''' -1 marks the total as not yet computed. Any non-negative value is reused by ItemCount
    ''' without recounting.
    ''' </summary>
    Private _ItemCount As Long = -1

    Public ReadOnly Property ItemCount() As Long
        Get
            ' The six collections are summed only on the first read and then cached. Later
            ' additions or removals in those collections are not reflected. ProcessNewItems lowers
            ' the cached value by GarbageInterval every 1000 items, so the value read later can be
            ' smaller than the original sum.
            If _ItemCount < 0 Then
                _ItemCount = _outlookFoldersSync.DeletesLeftCollection.Count +
                             _outlookFoldersSync.DeletesRightCollection.Count +
                             _outlookFoldersSync.ModifiedItemsLeftCollection.Count +
                             _outlookFoldersSync.ModifiedItemsRightCollection.Count +
                             _outlookFoldersSync.NewItemsLeftCollection.Count +
                             _outlookFoldersSync.NewItemsRightCollection.Count
            End If

            Return _ItemCount
        End Get
    End Property

    ''' <summary>
    ''' Selects which side of a tblItems row the deleted entry ID is matched against in
    ''' ProcessDeletes, and therefore which store the partner message is deleted from.
    ''' </summary>
    Private Enum CollectionFromTypes
        FromSource = 1
        FromDestination = 2
    End Enum

    ''' <summary>
    ''' Only stores its arguments; no store or database work happens until Apply or
    ''' ApplyNewPairsOnly is called. The settings argument is passed ByRef but is only copied into
    ''' the field.
    ''' </summary>
    Public Sub New(ByRef settings As FTSettingsProvider,
                   ByVal syncCommon As FTSyncCommon,
                   ByVal outlookFoldersSync As FTOutlookFoldersSync)
        _settings = settings
        _syncCommon = syncCommon
        _outlookFoldersSync = outlookFoldersSync
    End Sub

    ''' <summary>
    ''' Source of every collection this class processes: new pairs, new items, deletes and modified
    ''' items for both sides. ProcessDeletes also removes entries from its modified collections.
    ''' </summary>
    Private _outlookFoldersSync As FTOutlookFoldersSync

    ''' <summary>
    ''' Maps a store GUID, as carried on each item, to the pair of open RDO stores it belongs to.
    ''' Items whose GUID is not a key here are skipped by every step.
    ''' </summary>
    Private syncBeStores As Dictionary(Of Guid, FTSyncBEStore)

    ''' <summary>
    ''' GUIDs of stores that failed an availability check after repeated errors. Apply creates a new
    ''' list each call, so a store skipped in one run is tried again in the next; within one run
    ''' every later step consults the same list.
    ''' </summary>
    Private skipStores As List(Of Guid)

    ''' <summary>
    ''' Apply Sync changes to destination stores items
    ''' </summary>
    Public Overloads Function Apply(ByVal MainCount As Long,
                  ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore),
                  ByRef SyncStatus As FtSyncStatus,
                  ByVal worker As BackgroundWorker,
                  ByVal e As DoWorkEventArgs,
                  usePrg As Boolean, ByVal totalFiles As Integer) As Boolean

        ' Returns False only when cancellation is seen, with e.Cancel set. Ordinary exceptions are
        ' logged and still yield True, while FTDiskSpaceException propagates to the caller.
        ' Deletes run before new and modified items because ProcessDeletes removes partners it
        ' deletes from the modified collections, so ProcessModifiedItems never copies onto an item
        ' just deleted.
        Try

            Me.syncBeStores = syncBeStores
            Me.SyncStatus = SyncStatus

            skipStores = New List(Of Guid)

            ' Per-run counters are reset so values from an earlier Apply on the same instance do
            ' not carry over.
            CurrentCount = 0

            Me.MainCount = MainCount

            'update stats
            Try
                ' Totals receive the counts of the left-side collections as found before any work
                ' is done. Failed items are still included, and errors here are ignored so
                ' statistics never stop the sync.
                FTStatistics.Totals.ChangedItemsCount +=
                    _outlookFoldersSync.ModifiedItemsLeftCollection.Count
                FTStatistics.Totals.DeletedItemsCount += _outlookFoldersSync.DeletesLeftCollection.Count
                FTStatistics.Totals.NewItemsCount += _outlookFoldersSync.NewItemsLeftCollection.Count

            Catch
            End Try

            ' Reading ItemCount here computes and caches the six-collection sum. With no pairs and
            ' no items the method returns True before opening any database connection or building
            ' FolderPairs.
            Dim TotalItemsNumber As Long = _outlookFoldersSync.NewPairsCollection.Count + Me.ItemCount

            If TotalItemsNumber <= 0 Then
                Return True
            End If

            ' Cancellation is polled between steps. A step already finished keeps its committed
            ' database changes and its store edits.
            If worker.CancellationPending Then
                e.Cancel = True
                Return False
            End If

                ' Must run before the processing steps, because they decrement the per-folder
                ' counts built here and flush folder hashes when a count reaches zero.
                ConstructFoldersCollection()

                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If

                ' Pairs are recorded first so that their counts are already subtracted from
                ' FolderPairs before the item steps decrement the same folders.
                ProcessNewPairs()

                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If

                ' Deletes from the left collection look up the deleted entry in column
                ' EntryID1 and delete its EntryID2 partner from the right store.
                ProcessDeletes(_outlookFoldersSync.DeletesLeftCollection, CollectionFromTypes.FromDestination)

                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If

                ' Deletes from the right collection look up the deleted entry in column
                ' EntryID2 and delete its EntryID1 partner from the left store.
                ProcessDeletes(_outlookFoldersSync.DeletesRightCollection, CollectionFromTypes.FromSource)

                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If

                ' ProcessNewItems sets e.Cancel itself when it stops for cancellation, so its
                ' False result is simply passed on.
                If Not ProcessNewItems(worker, e, usePrg, totalFiles) Then
                    Return False
                End If

                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If

                ' With 0 the left changes are copied over their partners in beStore.RightStore;
                ' with -1 the lookup store is beStore.LeftStore.
                ProcessModifiedItems(_outlookFoldersSync.ModifiedItemsLeftCollection, 0)
                ProcessModifiedItems(_outlookFoldersSync.ModifiedItemsRightCollection, -1)

                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If



        Catch dex As FTDiskSpaceException
            Throw
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds FolderPairs so that each FolderID's ItemsCount equals the number of entries for
    ''' that folder across the delete, pair, new and modified collections. Example: a folder with
    ''' two new left items and one left delete starts at 3; the third item processed brings it to 0
    ''' and triggers FlushHashCodes for that folder.
    ''' </summary>
    Private Sub ConstructFoldersCollection()

        Try
            FolderPairs = New Dictionary(Of Integer, FTFoldersPair)

            ' The second argument tells SearchDeletedItemsCount which side the deleted item's
            ' folder is on: 0 treats FolderEntryID as the left folder, 1 as the right folder.
            SearchDeletedItemsCount(_outlookFoldersSync.DeletesLeftCollection, 0)
            SearchDeletedItemsCount(_outlookFoldersSync.DeletesRightCollection, 1)


            ' An exception in any counting call is caught inside that call, so the remaining
            ' collections are still counted. An exception at this level is logged, and later
            ' collections stay uncounted.
            SearchPairItemsCount(_outlookFoldersSync.NewPairsCollection)
            SearchItemsCount(_outlookFoldersSync.NewItemsLeftCollection)
            SearchItemsCount(_outlookFoldersSync.NewItemsRightCollection)
            SearchItemsCount(_outlookFoldersSync.ModifiedItemsLeftCollection)
            SearchItemsCount(_outlookFoldersSync.ModifiedItemsRightCollection)

        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The first item seen for a FolderID defines that pair's store GUID and left and right folder
    ''' entry IDs; later items with the same FolderID only add one to its count. The typed For Each
    ''' casts each element to ClassItem, so a failing element ends counting for the rest of this
    ''' collection.
    ''' </summary>
    Private Sub SearchItemsCount(ByRef itemsCollection As Collection)
        Try
            If itemsCollection IsNot Nothing Then
                For Each item As ClassItem In itemsCollection
                    With item
                        If Not FolderPairs.ContainsKey(CInt(.FolderID)) Then
                            FolderPairs.Add(CInt(.FolderID),
                                            New FTFoldersPair(.StoreGuid, .FolderLeftEntryID,
                                                              .FolderRightEntryID,
                                                              CInt(.FolderID)))
                        End If

                        FolderPairs(CInt(.FolderID)).ItemsCount += 1
                    End With
                Next
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Same counting as SearchItemsCount but for ClassPair elements from the new-pairs collection,
    ''' whose folder IDs come from FolderLeftEntryID and FolderRightEntryID.
    ''' </summary>
    Private Sub SearchPairItemsCount(ByRef itemsCollection As Collection)
        Try
            If itemsCollection IsNot Nothing Then
                For Each item As ClassPair In itemsCollection
                    With item

                        If Not FolderPairs.ContainsKey(CInt(.FolderID)) Then
                            FolderPairs.Add(CInt(.FolderID),
                                            New FTFoldersPair(.StoreGuid, .FolderLeftEntryID,
                                                              .FolderRightEntryID,
                                                              CInt(.FolderID)))
                        End If

                        FolderPairs(CInt(.FolderID)).ItemsCount += 1
                    End With
                Next
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts deleted items per folder. Deleted items carry their own folder and the partner folder
    ''' rather than fixed left and right IDs, so chose decides the orientation when the pair is
    ''' first created.
    ''' </summary>
    Private Sub SearchDeletedItemsCount(ByRef itemsCollection As Collection, chose As Short)
        Try
            If itemsCollection IsNot Nothing Then
                For Each item As ClassItemDelete In itemsCollection
                    With item
                        If Not FolderPairs.ContainsKey(CInt(.FolderID)) Then
                            ' With chose 0 the item's own folder is the left folder of the pair;
                            ' otherwise the IDs are swapped so the partner folder becomes the left
                            ' one.
                            If chose = 0 Then
                                FolderPairs.Add(CInt(.FolderID),
                                                New FTFoldersPair(.StoreGUID, .FolderEntryID,
                                                                  .PairFolderEntryID,
                                                                  CInt(.FolderID)))
                            Else
                                FolderPairs.Add(CInt(.FolderID),
                                                New FTFoldersPair(.StoreGUID, .PairFolderEntryID,
                                                                  .FolderEntryID,
                                                                  CInt(.FolderID)))
                            End If
                        End If

                        FolderPairs(CInt(.FolderID)).ItemsCount += 1
                    End With
                Next
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    '''<summary>
    ''' Apply only new pairs to the database
    ''' </summary>
    ''' <remarks>
    ''' Used in the resynchronization of destination increments
    ''' </remarks>
    Public Sub ApplyNewPairsOnly()

        ' Runs only the pair-recording step, without rebuilding FolderPairs or resetting
        ' skipStores. It relies on syncBeStores and skipStores set by an earlier Apply on this
        ' instance. Without them each pair's store lookup fails inside its guarded block and the
        ' pair is skipped.
        Try

            ProcessNewPairs()

        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one tblItems row for each matched pair in NewPairsCollection. No message is copied;
    ''' the store lookup only filters pairs and supplies the stores for the hash flush. Rows are
    ''' collected in a DataTable and written in one batch through the data adapter, inside one
    ''' transaction, after the loop.
    ''' </summary>
    Public Sub ProcessNewPairs()
        ' The factory supplies the data adapter and command builder used below to derive an INSERT
        ' command from the table schema.
        Dim dbFactory As SQLiteFactory = New SQLiteFactory()

        Dim prevStoreSrcGUID As Guid = Guid.Empty
        Dim beStore As FTSyncBEStore = Nothing
        Dim item As ClassPair

        Try
            Using connection As SQLiteConnection = FTDbProvider.GetSQLConnection()
                connection.Open()

                Using transaction As SQLiteTransaction = connection.BeginTransaction
                    Using dataAdapter As SQLiteDataAdapter = dbFactory.CreateDataAdapter()
                        Using command As SQLiteCommand = connection.CreateCommand()
                            command.Transaction = transaction
                            ' The always-false condition returns no rows but still yields the full
                            ' tblItems schema, which Fill uses to create matching columns and the
                            ' command builder uses to generate the INSERT.
                            command.CommandText = "SELECT * FROM tblItems WHERE 1=2"
                            dataAdapter.SelectCommand = command

                            Using sqlCommandBuilder As SQLiteCommandBuilder = dbFactory.CreateCommandBuilder()

                                sqlCommandBuilder.DataAdapter = dataAdapter
                                ' The generated insert command is cloned and the builder is then
                                ' detached, so the adapter keeps a fixed command and the builder
                                ' no longer supplies commands while Update runs.
                                dataAdapter.InsertCommand =
                                    CType(sqlCommandBuilder.GetInsertCommand().Clone(), SQLiteCommand)

                                Using insertCommand As SQLiteCommand = dataAdapter.InsertCommand
                                    sqlCommandBuilder.DataAdapter = Nothing

                                    Using localDataTable As DataTable = New DataTable
                                        ' Fill on an empty result adds the schema's columns to
                                        ' localDataTable. The positional row assignments below
                                        ' depend on that column order.
                                        dataAdapter.Fill(localDataTable)


                                        For Each item In _outlookFoldersSync.NewPairsCollection


                                            Dim FolderPair As FTFoldersPair = Nothing


                                            ' A Nothing element throws, which leaves the loop
                                            ' through the outer Catch. The rows gathered so far
                                            ' are then never sent by Update, and the transaction
                                            ' is disposed without a commit.
                                            If item IsNot Nothing Then

                                                ' A FolderID missing from FolderPairs leaves
                                                ' FolderPair as Nothing, so the pair is still
                                                ' inserted but no hash flush happens for it. The
                                                ' count is lowered before the store checks, so
                                                ' skipped pairs are counted as handled too.
                                                Try
                                                    FolderPair = FolderPairs(CInt(item.FolderID))
                                                    FolderPair.ItemsCount -= 1
                                                Catch
                                                End Try


                                                ' The store is looked up only when the GUID changes,
                                                ' so runs of pairs from one store reuse beStore. A
                                                ' store that is absent or listed in skipStores skips
                                                ' the pair without recording its GUID, so the next
                                                ' pair of that store is checked again.
                                                If prevStoreSrcGUID <> item.StoreGuid Then
                                                    Try
                                                        If syncBeStores.ContainsKey(item.StoreGuid) Then
                                                            If skipStores.Contains(item.StoreGuid) Then
                                                                Continue For
                                                            End If

                                                            beStore = syncBeStores.Item(item.StoreGuid)

                                                            prevStoreSrcGUID = item.StoreGuid
                                                        Else
                                                            Continue For
                                                        End If
                                                    Catch
                                                        Continue For
                                                    End Try
                                                End If

                                                Dim dtRow As DataRow

                                                ' Any failure creating, filling or adding the row is
                                                ' rethrown with a message prefix. It leaves the
                                                ' loop, so all pairs of this call are lost, not just
                                                ' the failing one.
                                                Try
                                                    dtRow = localDataTable.NewRow
                                                Catch ex As Exception
                                                    Throw New Exception("Error creating new Database Table Row: " & ex.Message)
                                                End Try

                                                Try
                                                    ' Columns are set by position in the SELECT * order:
                                                    ' 1 to 5 describe the left item and 6 to 10 the
                                                    ' right item, 11 holds the folder ID and 12 the
                                                    ' unread flag. Column 0 is never assigned. Times are
                                                    ' stored as UTC FILETIME values, the count of
                                                    ' 100-nanosecond ticks since 1601.
                                                    dtRow.Item(1) = item.LeftEntryID
                                                    dtRow.Item(2) = item.LeftSubject
                                                    dtRow.Item(3) = item.LeftCompanyName
                                                    dtRow.Item(4) = item.LeftLastModified.ToFileTimeUtc
                                                    ' Columns 5 and 10 are written as database NULL for
                                                    ' every new pair.
                                                    dtRow.Item(5) = DBNull.Value
                                                    dtRow.Item(6) = item.RightEntryID
                                                    dtRow.Item(7) = item.RightSubject
                                                    dtRow.Item(8) = item.RightCompanyName
                                                    dtRow.Item(9) = item.RightLastModified.ToFileTimeUtc
                                                    dtRow.Item(10) = DBNull.Value
                                                    dtRow.Item(11) = item.FolderID
                                                    dtRow.Item(12) = item.UnRead
                                                Catch ex As Exception
                                                    Throw New Exception("Error setting database table row fields: " & ex.Message)
                                                End Try

                                                Try
                                                    localDataTable.Rows.Add(dtRow)
                                                Catch ex As Exception
                                                    Throw New Exception("Error adding item metadata to Database: " &
                                                                        ex.Message)
                                                End Try


                                            Else
                                                Throw New Exception("tmpItem Is Nothing")
                                            End If

                                            ' The hash flush happens only when this pair was the
                                            ' last counted item of its folder, with ItemsCount at
                                            ' or below zero, and a store pair has been resolved.
                                            ' It uses the same open connection as the pending
                                            ' inserts.
                                            If FolderPair IsNot Nothing AndAlso FolderPair.ItemsCount <= 0 AndAlso
                                                beStore IsNot Nothing Then
                                                FlushHashCodes(FolderPair, beStore.LeftStore,
                                                               beStore.RightStore,
                                                               item.FilterHash, connection)
                                            End If


                                            ' A pause after every pair, taken from
                                            ' FTSystemTimeMonitor.Delay, slows the loop between
                                            ' items.
                                            Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                                            item = Nothing
                                        Next

                                        Try
                                            ' Sends every added row through the cloned insert
                                            ' command. A failure is logged and the commit is still
                                            ' attempted, so rows that were already inserted before
                                            ' the failure can be committed.
                                            dataAdapter.Update(localDataTable)
                                        Catch ex As Exception
                                            FTLog.Error(String.Format(LogTexts.Errors_DbErr1, ex.Message))
                                        End Try

                                        Try
                                            transaction.Commit()
                                        Catch ex As Exception
                                            FTLog.Error(String.Format(LogTexts.Errors_DbErr2, ex.Message))
                                        End Try
                                    End Using

                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception

            ' After enough consecutive errors the destination path is checked; if it is missing,
            ' the status and error counter are updated and a new exception is thrown out of this
            ' method. Otherwise, each store of the last resolved pair is tested and flagged in
            ' skipStores if unavailable.
            FTLog.Error(ex.Message)

            If FTLog.ConsecutiveErrCountReached Then
                Dim res As PathHelper.PathErrors

                If Not PathHelper.DirectoryExists(CStr(_settings.Item(OstToPstSettings.DestinationPath.ToString).Value),
                                                  res) AndAlso res <> PathHelper.PathErrors.Success Then
                    SyncStatus = FtSyncStatus.DestinationNotAvailable

                    _syncCommon.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder,
                                                     String.Format(LogTexts.Errors_DestFldNotAvail,
                                                                   _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                    Throw New Exception(String.Format(LogTexts.Errors_DestFldNotAvail2,
                                                      _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                End If


                Dim storeFailureText As String = String.Empty
                ' The null-conditional operator passes Nothing when no store pair was resolved
                ' before the failure. The key added is prevStoreSrcGUID, the syncBeStores key last
                ' used here, which is the GUID this method checks for pairs.
                If Not FTStoreAgent.CheckStoreAvailable(beStore?.LeftStore,
                                                        storeFailureText) Then
                    If Not skipStores.Contains(prevStoreSrcGUID) Then
                        skipStores.Add(prevStoreSrcGUID)
                    End If

                    FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail, storeFailureText))
                End If

                If Not FTStoreAgent.CheckStoreAvailable(beStore?.RightStore,
                                                        storeFailureText) Then
                    If Not skipStores.Contains(prevStoreSrcGUID) Then
                        skipStores.Add(prevStoreSrcGUID)
                    End If

                    FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail, storeFailureText))
                End If
            End If

        Finally
            item = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies each checked item of NewItemsLeftCollection from the left store into its folder in
    ''' the right store, then records the new pair in tblItems. Rows are batched in a DataTable and
    ''' inserted with one Update and one commit at the end. Target folders are cached by right
    ''' folder entry ID for the whole call.
    ''' </summary>
    Private Function ProcessNewItems(ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs, ByVal usePrg As Boolean, ByVal totalFiles As Integer) As Boolean

        Dim targetFolder As RDOFolder = Nothing

        Dim currentMail As RDOMail = Nothing
        Dim targetMail As RDOMail = Nothing

        Dim targetFolderEntryID As String = String.Empty

        Dim prevStore As RDOFolder = Nothing

        Dim targetFolderCollection As New Dictionary(Of String, RDOFolder)

        ' As in ProcessNewPairs, the factory's adapter and command builder derive the INSERT from
        ' an empty SELECT on tblItems.
        Dim dbFactory As SQLiteFactory = New SQLiteFactory()
        Try
            Using connection As SQLiteConnection = FTDbProvider.GetSQLConnection()
                connection.Open()

                Dim prevStoreLeft As RDOStore = Nothing
                Dim prevStoreRight As RDOStore = Nothing
                ' processedItems counts items within the current GarbageInterval block;
                ' totalProgress accumulates milliseconds spent creating and copying messages and
                ' is passed to the progress calculation.
                Dim processedItems As Int64 = 0, totalProgress As Integer = 0
                Dim prevStoreSrcGUID As Guid = Guid.Empty
                Dim beStore As FTSyncBEStore = Nothing

                Using transaction As SQLiteTransaction = connection.BeginTransaction
                    Using dataAdapter As SQLiteDataAdapter = dbFactory.CreateDataAdapter
                        Using command As SQLiteCommand = connection.CreateCommand
                            command.Transaction = transaction
                            command.CommandText = "SELECT * FROM tblItems WHERE 1=2"
                            dataAdapter.SelectCommand = command
                            Using sqlCommandBuilder As SQLiteCommandBuilder = dbFactory.CreateCommandBuilder
                                sqlCommandBuilder.DataAdapter = dataAdapter
                                dataAdapter.InsertCommand =
                                    CType(sqlCommandBuilder.GetInsertCommand.Clone, SQLiteCommand)

                                Using insertCommand As SQLiteCommand = dataAdapter.InsertCommand

                                    sqlCommandBuilder.DataAdapter = Nothing

                                    Using localDataTable As DataTable = New DataTable
                                        dataAdapter.Fill(localDataTable)
                                        processedItems = 0
                                        prevStoreSrcGUID = Guid.Empty
                                        beStore = Nothing
                                        targetFolderCollection.Clear()
                                        Dim processedHashes = 0
                                        ' numBusy is sized from the right-side new items, while
                                        ' this loop processes only left-side items.
                                        numBusy = _outlookFoldersSync.NewItemsRightCollection.Count

                                        ' Returning on cancellation leaves the Using blocks, so
                                        ' the transaction is disposed without a commit and the
                                        ' gathered rows are never inserted. Messages already
                                        ' copied into the right store stay there without tblItems
                                        ' rows.
                                        For Each item As ClassItem In _outlookFoldersSync.NewItemsLeftCollection
                                            If worker.CancellationPending Then
                                                e.Cancel = True
                                                Return False
                                            End If


                                            Dim FolderPair As FTFoldersPair = Nothing

                                            Try


                                                With item

                                                    If item IsNot Nothing Then

                                                        ' Stores are looked up only when the GUID changes.
                                                        ' prevStoreSrcGUID is set to beStore.SRCGuid, not to
                                                        ' item.StoreGuid, so the cache is reused only while
                                                        ' those two values are equal. An unknown GUID skips
                                                        ' the item with no statistics.
                                                        If prevStoreSrcGUID <> item.StoreGuid Then
                                                            Try
                                                                If syncBeStores.ContainsKey(item.StoreGuid) Then
                                                                    beStore = syncBeStores.Item(item.StoreGuid)

                                                                Else
                                                                    Continue For
                                                                End If
                                                            Catch
                                                                Continue For
                                                            End Try

                                                            prevStoreLeft = beStore.LeftStore
                                                            prevStoreRight = beStore.RightStore

                                                            prevStoreSrcGUID = beStore.SRCGuid
                                                        End If

                                                        ' A pair is skipped if either of its stores was
                                                        ' flagged unavailable. The Continue For also
                                                        ' bypasses the garbage-collection and progress code
                                                        ' at the end of the loop body.
                                                        If skipStores.Contains(beStore.SRCGuid) Or
                                                            skipStores.Contains(beStore.DESTGuid) Then Continue For

                                                            ' Unchecked items are neither copied nor recorded,
                                                            ' but still reach the NewItemsCount statistic below.
                                                            If .Checked Then
                                                                Try
                                                                    FolderPair =
                                                                        FolderPairs(CInt(item.FolderID))
                                                                    FolderPair.ItemsCount -= 1
                                                                Catch
                                                                End Try

                                                                ' tickCnt is restarted just before the new message
                                                                ' is created, so totalProgress measures only
                                                                ' creation and copy time, not the folder and message
                                                                ' lookups.
                                                                Dim tickCnt = Environment.TickCount

                                                                Try
                                                                    ' Each right folder is opened once per call and then
                                                                    ' served from targetFolderCollection; the source
                                                                    ' message is opened by its entry ID in the left
                                                                    ' store every time.
                                                                    If Not targetFolderCollection.ContainsKey(.FolderRightEntryID) Then
                                                                        targetFolder =
                                                                            prevStoreRight.GetFolderFromID(.FolderRightEntryID)

                                                                        targetFolderEntryID = targetFolder.EntryID
                                                                        targetFolderCollection.Add(
                                                                            .FolderRightEntryID,
                                                                            targetFolder)
                                                                    Else
                                                                        targetFolder =
                                                                            targetFolderCollection.Item(.FolderRightEntryID)
                                                                    End If

                                                                    ''''get leftItem

                                                                    currentMail =
                                                                        prevStoreLeft.GetMessageFromID(
                                                                            .EntryID)

                                                                Catch ex As Exception
                                                                    Throw New Exception("Error retrieving folder/item: " &
                                                                                        ex.Message)

                                                                End Try

                                                                If Not (targetFolder Is Nothing Or
                                                                        currentMail Is Nothing) Then

                                                                    tickCnt = Environment.TickCount

                                                                    Try
                                                                        ' The new message is created with a plain note class
                                                                        ' and then given the source message class before
                                                                        ' CopyTo, so contacts, tasks and other classes keep
                                                                        ' their original class.
                                                                        targetMail =
                                                                            targetFolder.Items.Add("IPM.Note")
                                                                    Catch ex As Exception
                                                                        Throw New Exception(
                                                                                "Error creating new item: " &
                                                                                ex.Message)
                                                                    End Try

                                                                    If Not targetMail Is Nothing Then
                                                                        Try


                                                                            targetMail.MessageClass =
                                                                                currentMail.MessageClass


                                                                            ''''copy
                                                                            currentMail.CopyTo(targetMail)

                                                                            With targetMail
                                                                                ' The property with tag 236912651 is set to False on
                                                                                ' every copied item before saving, here and in the
                                                                                ' other copy paths.
                                                                                .Fields(236912651) = False

                                                                                ' Sent state, sent time and unread flag are set
                                                                                ' explicitly after CopyTo, and SentOn is written
                                                                                ' only for messages that were sent.
                                                                                .Sent = currentMail.Sent
                                                                                If currentMail.Sent Then
                                                                                    .SentOn = currentMail.SentOn
                                                                                End If

                                                                                .UnRead = currentMail.UnRead

                                                                                ''' save
                                                                                .Save()
                                                                            End With

                                                                        Catch ex As Exception

                                                                            ' An HRESULT of -2147221235 is turned into
                                                                            ' FTDiskSpaceException, which passes through the
                                                                            ' per-item handler and Apply's handler and stops the
                                                                            ' run; any other copy failure becomes a per-item
                                                                            ' error.
                                                                            Dim errHresult = Marshal.GetHRForException(ex)

                                                                            If errHresult = -2147221235 Then
                                                                                Throw New FTDiskSpaceException(
                                                                                    LogTexts.Errors_NewItemCopyDiskSpace,
                                                                                    ex)
                                                                            End If

                                                                            Throw New Exception("Error copying the item: " &
                                                                                                ex.Message)

                                                                        End Try

                                                                        If worker.CancellationPending Then
                                                                            e.Cancel = True
                                                                            Return False
                                                                        End If
                                                                        totalProgress += Environment.TickCount - tickCnt
                                                                    Else
                                                                        Throw New Exception(
                                                                                "tmpNewRdoItem Is Nothing 2")
                                                                    End If
                                                                Else
                                                                    Throw New Exception(
                                                                            "(TmpRdoFolder Is Nothing) Or (tmpRdoItem Is Nothing) 2")
                                                                End If

                                                                Dim dtRow As DataRow

                                                                Try
                                                                    dtRow = localDataTable.NewRow
                                                                Catch ex As Exception
                                                                    Throw New Exception("Error creating new Database Table Row: " &
                                                                                        ex.Message)
                                                                End Try

                                                                Try

                                                                    ' Row layout matches ProcessNewPairs. Column 6 takes
                                                                    ' the new message's entry ID, which is read after
                                                                    ' Save. Column 8 holds the company name only for
                                                                    ' contacts and is empty otherwise. Column 12 copies
                                                                    ' the source's unread flag.
                                                                    dtRow.Item(1) = item.EntryID

                                                                    dtRow.Item(2) = item.LeftSubject

                                                                    dtRow.Item(3) = item.LeftCompanyName

                                                                    dtRow.Item(4) = item.LastModified.ToFileTimeUtc

                                                                    dtRow.Item(5) = DBNull.Value

                                                                    dtRow.Item(6) = targetMail.EntryID

                                                                    If targetMail IsNot Nothing Then
                                                                        If targetMail.Subject Is Nothing Then
                                                                            dtRow.Item(7) = ""
                                                                        Else
                                                                            dtRow.Item(7) = targetMail.Subject
                                                                        End If
                                                                    End If

                                                                    If targetMail IsNot Nothing Then
                                                                        If targetMail.MessageClass <> "IPM.Contact" Then
                                                                            dtRow.Item(8) = ""
                                                                        Else
                                                                            If (targetMail.Fields(CType(974520351, MAPITags))) Is Nothing Then
                                                                                dtRow.Item(8) = ""
                                                                            Else
                                                                                dtRow.Item(8) =
                                                                                    CStr(targetMail.Fields(CType(974520351, MAPITags)))
                                                                            End If
                                                                        End If
                                                                    End If
                                                                    dtRow.Item(9) = targetMail.LastModificationTime.ToFileTimeUtc

                                                                    dtRow.Item(10) = DBNull.Value

                                                                    dtRow.Item(11) = item.FolderID

                                                                    dtRow.Item(12) = currentMail.UnRead

                                                                Catch ex As Exception
                                                                    Throw New Exception(
                                                                            "Error setting database table row fields: " &
                                                                            ex.Message)

                                                                End Try

                                                                Try
                                                                    localDataTable.Rows.Add(dtRow)
                                                                Catch ex As Exception
                                                                    Throw New Exception(
                                                                            "Error adding item metadata to Database: " &
                                                                            ex.Message)
                                                                End Try

                                                                ' Throttling pause between copied items, then one
                                                                ' more item counted as processed into the folder
                                                                ' hashes.
                                                                Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                                                                processedHashes += 1
                                                            End If
                                                    Else
                                                        Throw New Exception("tmpItem Is Nothing")
                                                    End If
                                                    If worker.CancellationPending Then
                                                        e.Cancel = True
                                                        Return False
                                                    End If
                                                    ' Successful and unchecked items are both credited
                                                    ' to the statistics entry of the last resolved store
                                                    ' GUID.
                                                    Dim statItm = FTStatistics.Store(prevStoreSrcGUID)

                                                    statItm.NewItemsCount += 1
                                                End With
                                            Catch dex As FTDiskSpaceException
                                                Throw
                                            Catch ex As Exception
                                                ' Failed items are counted as errors both for the
                                                ' store and in the totals, logged, and the loop goes
                                                ' on with the next item unless the consecutive-error
                                                ' checks below throw.
                                                Dim statItm = FTStatistics.Store(prevStoreSrcGUID)
                                                statItm.ErrItemsCount += 1

                                                FTStatistics.Totals.ErrItemsCount += 1

                                                FTLog.Error(ex.Message)

                                                If FTLog.ConsecutiveErrCountReached Then
                                                    Dim res As PathHelper.PathErrors

                                                    If Not PathHelper.DirectoryExists(CStr(
                                                        _settings.Item(OstToPstSettings.DestinationPath.ToString).Value),
                                                                                      res) AndAlso
                                                       res <> PathHelper.PathErrors.Success Then
                                                        SyncStatus = FtSyncStatus.DestinationNotAvailable

                                                        _syncCommon.IncreaseErrorCounter(
                                                            FTErrorCounter.Default.DestinationFolder,
                                                            String.Format(LogTexts.Errors_DestFldNotAvail,
                                                                          _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                                                        Throw New Exception(
                                                                String.Format(LogTexts.Errors_DestFldNotAvail2,
                                                                              _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                                                    End If


                                                    Dim storeFailureText As String = String.Empty


                                                    ' When the limit is reached, each store of the
                                                    ' current pair is tested; an unavailable left store
                                                    ' adds SRCGuid and an unavailable right store adds
                                                    ' DESTGuid to skipStores, which the skip check above
                                                    ' compares against.
                                                    If Not FTStoreAgent.CheckStoreAvailable(beStore.LeftStore,
                                                        storeFailureText) Then
                                                        If Not skipStores.Contains(beStore.SRCGuid) Then
                                                            skipStores.Add(beStore.SRCGuid)
                                                        End If

                                                        FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail,
                                                                                  storeFailureText))
                                                    End If

                                                    If Not FTStoreAgent.CheckStoreAvailable(beStore.RightStore,
                                                                                            storeFailureText) Then
                                                        If Not skipStores.Contains(beStore.DESTGuid) Then
                                                            skipStores.Add(beStore.DESTGuid)
                                                        End If

                                                        FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail,
                                                                                  storeFailureText))
                                                    End If
                                                End If

                                            Finally
                                                ' Runs after success and after failure, so a
                                                ' folder's hashes are still refreshed once its count
                                                ' reaches zero even if its last item failed. Because
                                                ' the test is at or below zero, any further item of
                                                ' that folder triggers another flush.
                                                If FolderPair IsNot Nothing AndAlso
                                                   FolderPair.ItemsCount <= 0 AndAlso
                                                   beStore IsNot Nothing Then
                                                    FlushHashCodes(FolderPair, beStore.LeftStore,
                                                                   beStore.RightStore, item.FilterHash,
                                                                   connection)
                                                End If
                                            End Try

                                            ' Example: with _ItemCount 2500, the check on the
                                            ' 1001st item finds processedItems at 1000, resets it
                                            ' to zero, lowers _ItemCount to 1500 and forces a
                                            ' collection; the count then restarts at 1.
                                            If (processedItems >= GarbageInterval) Then

                                                processedItems = 0
                                                _ItemCount -= GarbageInterval
                                                CleanMemory()
                                            End If

                                            processedItems += 1

                                            ' AndAlso means the range is computed only when usePrg
                                            ' is True, and then totalFiles must not be zero.
                                            ' Example: 2 stores and 4 files give a lower bound of
                                            ' CInt(15)+1 = 16 and an upper bound of CInt(48.5) =
                                            ' 48, since CInt rounds halves to even.
                                            If usePrg AndAlso FTSyncCommon.CalculateProgressBarValue(_ItemCount,
                                                                                        processedItems,
                                                                                        CInt((30 * syncBeStores.Count) / totalFiles) + 1,
                                                                                        CInt(97 * syncBeStores.Count / totalFiles),
                                                                                        totalProgress) Then

                                                If prevStoreLeft IsNot Nothing Then

                                                    Dim filePath As String

                                                    Try
                                                        ' The PST file name is shown when the right store is
                                                        ' a PST store; for any other store the cast fails
                                                        ' and the store's display name is used.
                                                        filePath = Path.GetFileName(CType(prevStoreRight, RDOPstStore).PstPath)
                                                    Catch
                                                        filePath = prevStoreRight.Name
                                                    End Try

                                                    worker.ReportProgress(totalProgress + 1,
                                                                          New ProgressReport(ProgressStages.CopyingItems,
                                                                                             filePath))

                                                Else

                                                    worker.ReportProgress(totalProgress)

                                                End If
                                            End If

                                        Next

                                        ' All rows collected in this call are inserted in one
                                        ' batch. Update failures are logged and the commit is
                                        ' still attempted.
                                        Try
                                            dataAdapter.Update(localDataTable)
                                        Catch ex As Exception
                                            FTLog.Error(String.Format(LogTexts.Errors_DbErr1, ex.Message))
                                        End Try


                                        Try
                                            transaction.Commit()
                                        Catch ex As Exception
                                            FTLog.Error(String.Format(LogTexts.Errors_DbErr2, ex.Message))
                                        End Try

                                    End Using

                                End Using
                            End Using
                        End Using
                    End Using

                End Using
            End Using
        Catch dex As FTDiskSpaceException
            ' Disk-space failures keep their type for Apply. Any other failure is rethrown as a
            ' plain Exception carrying only the message, so the original type and stack are not
            ' kept.
            Throw
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Releases the RDO objects still held by the locals when the loop ends or fails, then
            ' forces a collection unless FTSyncCommon.NoGC is set.
            FTSyncCommon.ReleaseComObject(targetFolder)
            FTSyncCommon.ReleaseComObject(currentMail)
            FTSyncCommon.ReleaseComObject(targetMail)
            FTSyncCommon.ReleaseComObject(prevStore)

            targetFolder = Nothing
            currentMail = Nothing
            targetMail = Nothing
            prevStore = Nothing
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
    ''' Signature for a per-item copy taking the left store, target folder and item by reference;
    ''' SyncNewItem receives the same values packed into an object array instead.
    ''' </summary>
    Private Delegate Sub SyncNewItemDelegate(ByRef leftStore As RDOStore, ByRef rightFolder As RDOFolder,
                                             ByRef currentItem As ClassItem)

    ''' <summary>
    ''' Worker routine for copying one new item. Its single argument must be an Object array holding
    ''' the left store, the target folder, the ClassItem, an AutoResetEvent and the shared
    ''' DataTable, in that order. The table, store and folder items are locked around each use so
    ''' several workers can share them.
    ''' </summary>
    Private Sub SyncNewItem(ByVal params As Object)

        Dim leftStore As RDOStore
        Dim targetFolder As RDOFolder
        Dim currentItem As ClassItem

        Dim currentDataTable As DataTable = Nothing

        Dim params2 As Object() = CType(params, Object())
        leftStore = DirectCast(params2(0), RDOStore)
        targetFolder = DirectCast(params2(1), RDOFolder)
        currentItem = DirectCast(params2(2), ClassItem)

        'reset event
        Dim resetEvent As AutoResetEvent = DirectCast(params2(3), AutoResetEvent)
        currentDataTable = DirectCast(params2(4), DataTable)

        Dim currentDtRow As DataRow

        ' DataTable is not safe for concurrent writers, so row creation, filling and adding each
        ' take the table's lock.
        SyncLock currentDataTable
            currentDtRow = currentDataTable.NewRow
        End SyncLock

        Try


            ''''get leftItem
            Dim mailLeft As RDOMail
            SyncLock leftStore
                mailLeft = leftStore.GetMessageFromID(currentItem.EntryID)
            End SyncLock

            ''''create new item
            Dim mailRight As RDOMail
            If Not (targetFolder Is Nothing Or mailLeft Is Nothing) Then
                SyncLock targetFolder.Items
                    mailRight = targetFolder.Items.Add("IPM.Note")
                End SyncLock

                ' Pauses of FTSyncCommon.ThreadSleepTime surround the create and copy.
                Threading.Thread.Sleep(FTSyncCommon.ThreadSleepTime)
                SyncLock mailRight
                    If Not mailRight Is Nothing Then
                        mailRight.MessageClass = mailLeft.MessageClass
                        ''''copy
                        mailLeft.CopyTo(mailRight)

                        ' Same post-copy steps as ProcessNewItems: property tag 236912651 cleared,
                        ' sent state and time and unread flag copied, then saved.
                        With mailRight
                            .Fields(236912651) = False
                            .Sent = mailLeft.Sent
                            If mailLeft.Sent Then
                                .SentOn = mailLeft.SentOn
                            End If
                            .UnRead = mailLeft.UnRead

                            ''' save
                            .Save()
                        End With

                        Threading.Thread.Sleep(FTSyncCommon.ThreadSleepTime)
                    Else
                        Throw New Exception("tmpNewRdoItem Is Nothing 2")
                    End If
                End SyncLock
            Else
                Throw New Exception("(tmpRdoFolder Is Nothing) Or (tmpRdoItem Is Nothing) 2")
            End If


            SyncLock currentDataTable

                currentDtRow.Item(1) = currentItem.EntryID
                currentDtRow.Item(2) = currentItem.LeftSubject
                currentDtRow.Item(3) = currentItem.LeftCompanyName
                currentDtRow.Item(4) = currentItem.LastModified.ToFileTimeUtc
                currentDtRow.Item(5) = DBNull.Value
                currentDtRow.Item(6) = mailRight.EntryID
                If mailRight IsNot Nothing Then
                    currentDtRow.Item(7) = If(mailRight.Subject Is Nothing, "", mailRight.Subject)
                End If

                If mailRight IsNot Nothing Then
                    currentDtRow.Item(8) = If(mailRight.MessageClass <> "IPM.Contact",
                                              "", CStr(mailRight.Fields(CType(974520351, MAPITags))))
                End If
                currentDtRow.Item(9) = mailRight.LastModificationTime.ToFileTimeUtc

                currentDtRow.Item(10) = DBNull.Value

                currentDtRow.Item(11) = currentItem.FolderID
                currentDtRow.Item(12) = mailLeft.UnRead
            End SyncLock
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try

        SyncLock currentDataTable
            currentDataTable.Rows.Add(currentDtRow)
        End SyncLock

        Threading.Thread.Sleep(FTSyncCommon.ThreadSleepTime)

        'signal reset event that this thread has completed
        If Interlocked.Decrement(numBusy) = 0 Then

            resetEvent.Set()
        End If

    End Sub

    ''' <summary>
    ''' For each deleted item, finds its tblItems row by the deleted entry ID and folder, deletes
    ''' the partner message from the other store, drops the partner from the matching modified
    ''' collection and deletes the row. All row deletions share one transaction committed after the
    ''' loop; message deletions happen immediately and are not undone by a rollback.
    ''' </summary>
    Private Sub ProcessDeletes(ByRef DeletedItems As Collection, collectionFrom As CollectionFromTypes,
                               Optional ByVal moveToDeletedFolder As Boolean = False)

        ' Nothing to delete means no connection is opened and no statistics change.
        If DeletedItems Is Nothing OrElse DeletedItems.Count = 0 Then
            Return
        End If

        Dim currentItemDeleted As ClassItemDelete
        Dim partnerEntryID As String = ""
        Dim DeletedItemDBID As Long = -1

        Dim paramStoreGUID As New SQLiteParameter
        Dim paramLeftEntryID As New SQLiteParameter

        Dim targetFolder As RDOFolder = Nothing
        Dim deletedMail As RDOMail = Nothing

        Dim FolderHashSource As String = "-1"

        Dim prevStoreSrcGUID As Guid = Guid.Empty
        Dim beStore As FTSyncBEStore = Nothing
        Try
            Using connection As SQLiteConnection = FTDbProvider.GetSQLConnection()
                connection.Open()

                Using transaction As SQLiteTransaction = connection.BeginTransaction
                    Using command As SQLiteCommand = connection.CreateCommand

                        Dim prevStoreSource As RDOStore = Nothing
                        Dim processedItems As Int64 = 0

                        For Each currentItemDeleted In DeletedItems

                            Dim FolderPair As FTFoldersPair = Nothing

                            Try


                                    ' When the store GUID changes, the store holding the partners
                                    ' is chosen: FromSource uses LeftStore and SRCGuid,
                                    ' FromDestination uses RightStore and DESTGuid. The new GUID
                                    ' is then compared with the item's StoreGUID, so the cache is
                                    ' reused only when they are equal.
                                    If prevStoreSrcGUID <> currentItemDeleted.StoreGUID Then
                                        Try
                                            If syncBeStores.ContainsKey(currentItemDeleted.StoreGUID) Then
                                                beStore = syncBeStores.Item(currentItemDeleted.StoreGUID)

                                            Else
                                                Continue For
                                            End If
                                        Catch
                                            Continue For
                                        End Try

                                        If collectionFrom = CollectionFromTypes.FromSource Then
                                            prevStoreSource = beStore.LeftStore
                                            prevStoreSrcGUID = beStore.SRCGuid

                                        Else
                                            prevStoreSource = beStore.RightStore
                                            prevStoreSrcGUID = beStore.DESTGuid

                                        End If

                                    End If

                                    ' Skips items whose partner store was flagged unavailable.
                                    ' isExchange is read for every remaining item and only affects
                                    ' the delete flag below.
                                    If skipStores.Contains(prevStoreSrcGUID) Then Continue For
                                    Dim isExchange = FTOutlookProvider.GetIsExchange(prevStoreSource)

                                    If currentItemDeleted.Checked Then

                                        Try
                                            ' The folder count is lowered only for checked items;
                                            ' unchecked items are still counted in
                                            ' DeletedItemsCount below.
                                            FolderPair = FolderPairs(CInt(currentItemDeleted.FolderID))

                                            FolderPair.ItemsCount -= 1
                                        Catch
                                        End Try

                                        With command

                                            .Parameters.Clear()

                                            ' FromSource means the deleted entry is on the right,
                                            ' so it is matched in EntryID2 and its EntryID1
                                            ' partner is read; FromDestination is the reverse.
                                            ' Only the first matching row is used.
                                            If collectionFrom = CollectionFromTypes.FromSource Then
                                                .CommandText =
                                                    "SELECT ID, EntryID1 FROM tblItems WHERE EntryID2 = @EntryID AND FolderID = @FolderID"
                                            Else
                                                .CommandText =
                                                    "SELECT ID, EntryID2 FROM tblItems WHERE EntryID1 = @EntryID AND FolderID = @FolderID"
                                            End If

                                            .Parameters.AddWithValue("@EntryID", currentItemDeleted.DeletedItemEntryID)
                                            .Parameters.AddWithValue("@FolderID", currentItemDeleted.FolderID)


                                            Using dataReader As SQLiteDataReader = command.ExecuteReader
                                                With dataReader

                                                    If dataReader.Read Then
                                                        DeletedItemDBID = .GetInt64(0)
                                                        partnerEntryID = .GetString(1)
                                                    End If
                                                End With
                                            End Using

                                            ' The partner's entry ID is removed from the modified
                                            ' collection of the side it is deleted from, so
                                            ' ProcessModifiedItems, which runs later, does not try
                                            ' to update a message deleted here. Removal errors are
                                            ' ignored; a Nothing collection becomes an error for
                                            ' this item.
                                            If collectionFrom = CollectionFromTypes.FromSource Then

                                                If _outlookFoldersSync.ModifiedItemsLeftCollection IsNot Nothing Then
                                                    Try
                                                        If _outlookFoldersSync.ModifiedItemsLeftCollection.Contains(partnerEntryID) Then
                                                            _outlookFoldersSync.ModifiedItemsLeftCollection.Remove(partnerEntryID)
                                                        End If
                                                    Catch
                                                    End Try
                                                Else
                                                    Throw New Exception("ModifiedItemsLeftCollection Is Nothing")
                                                End If
                                            Else

                                                If _outlookFoldersSync.ModifiedItemsRightCollection IsNot Nothing Then
                                                    Try
                                                        If _outlookFoldersSync.ModifiedItemsRightCollection.Contains(partnerEntryID) Then
                                                            _outlookFoldersSync.ModifiedItemsRightCollection.Remove(partnerEntryID)
                                                        End If
                                                    Catch
                                                    End Try
                                                Else
                                                    Throw New Exception(
                                                        "ModifiedItemsRightCollection Is Nothing")
                                                End If
                                            End If

                                            ' An empty partner ID skips the message deletion, but
                                            ' the DELETE of the row below is still attempted;
                                            ' failures opening or deleting the message are logged
                                            ' or ignored.
                                            If partnerEntryID <> "" Then
                                                Try
                                                    deletedMail =
                                                        prevStoreSource.GetMessageFromID(partnerEntryID)
                                                Catch
                                                End Try

                                                If Not deletedMail Is Nothing Then
                                                    Try
                                                        ' The flag is 1 only when moveToDeletedFolder is
                                                        ' True and the store is not Exchange; Apply never
                                                        ' passes that argument, so its calls always use 0.
                                                        Dim DeleteMailFlag As Long = 0
                                                        DeleteMailFlag = If(moveToDeletedFolder, CLng(1), 0)
                                                        If isExchange And DeleteMailFlag = 1 Then
                                                            DeleteMailFlag = 0
                                                        End If
                                                        deletedMail.Delete(DeleteMailFlag)
                                                    Catch ex As Exception
                                                        FTLog.Error(ex.Message)
                                                    End Try

                                                    deletedMail = Nothing
                                                End If
                                            End If

                                                ' Errors from the row deletion are ignored, so a
                                                ' missing row does not count the item as failed.
                                                Try
                                                    .Parameters.Clear()
                                                    .CommandText = "DELETE FROM tblItems WHERE ID = " & CStr(DeletedItemDBID)

                                                    .ExecuteNonQuery()

                                                Catch
                                                End Try
                                        End With

                                    End If
                                    Dim statItm = FTStatistics.Store(prevStoreSrcGUID)

                                    statItm.DeletedItemsCount += 1

                            Catch ex As Exception
                                ' A failed delete is still added to the store's DeletedItemsCount,
                                ' and the totals' error count is raised as well.
                                Dim statItm = FTStatistics.Store(currentItemDeleted.StoreGUID)
                                statItm.DeletedItemsCount += 1

                                FTStatistics.Totals.ErrItemsCount += 1

                                FTLog.Error(ex.Message)

                                If FTLog.ConsecutiveErrCountReached Then
                                    Dim res As PathHelper.PathErrors

                                    If Not PathHelper.DirectoryExists(CStr(
                                        _settings.Item(OstToPstSettings.DestinationPath.ToString).Value),
                                                                      res) AndAlso
                                       res <> PathHelper.PathErrors.Success Then
                                        SyncStatus = FtSyncStatus.DestinationNotAvailable

                                        _syncCommon.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder,
                                                                         String.Format(LogTexts.Errors_DestFldNotAvail,
                                                                                       _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                                        Throw New Exception(
                                                String.Format(LogTexts.Errors_DestFldNotAvail2,
                                                              _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                                    End If


                                    Dim storeFailureText As String = String.Empty

                                    ' Only the store holding the partners is tested, and on
                                    ' failure it is flagged under the same GUID the skip check
                                    ' above uses.
                                    If Not FTStoreAgent.CheckStoreAvailable(prevStoreSource, storeFailureText) Then
                                        If Not skipStores.Contains(prevStoreSrcGUID) Then
                                            skipStores.Add(prevStoreSrcGUID)
                                        End If

                                        FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail, storeFailureText))
                                    End If
                                End If

                            Finally
                                ' Refreshes both folders' hashes once the last counted item of
                                ' this folder has been handled, whether the item succeeded or
                                ' failed.
                                If FolderPair IsNot Nothing AndAlso
                                   FolderPair.ItemsCount <= 0 AndAlso
                                   beStore IsNot Nothing Then
                                    FlushHashCodes(FolderPair, beStore.LeftStore, beStore.RightStore,
                                                   currentItemDeleted.FilterHash, connection)
                                End If
                            End Try

                            Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                            currentItemDeleted = Nothing
                            processedItems += 1
                            ' Forces a garbage collection every GarbageInterval items; unlike
                            ' ProcessNewItems, _ItemCount is left unchanged.
                            If (processedItems >= GarbageInterval) Then

                                processedItems = 0
                                CleanMemory()
                            End If
                        Next

                    End Using

                    ' Reached only if the loop ends normally; an exception thrown out of the loop
                    ' disposes the transaction uncommitted, so the row deletions roll back while
                    ' deleted messages stay deleted.
                    transaction.Commit()
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            FTSyncCommon.ReleaseComObject(targetFolder)
            FTSyncCommon.ReleaseComObject(deletedMail)

            targetFolder = Nothing
            deletedMail = Nothing

            paramStoreGUID = Nothing
            paramLeftEntryID = Nothing
            currentItemDeleted = Nothing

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
    ''' For each checked modified item, finds its tblItems partner, opens both messages, copies one
    ''' over the other, then updates the row's times, subjects, company names and unread flag. Chose
    ''' 0 treats the item as left and its partner as right; Chose -1 the reverse. All updates share
    ''' one transaction committed after the loop.
    ''' </summary>
    Private Sub ProcessModifiedItems(ByRef ModifiedItems As Collection, ByVal Chose As Integer)

        Dim arrCategories As Object()
        Dim curLeftEntryID As String
        Dim curRightEntryID As String
        Dim curRightMessageClass As Integer
        Dim curLeftSubject As String, curRightSubject As String
        Dim curLeftLastModificationDate As DateTime

        Dim paramStoreGUID As New SQLiteParameter
        Dim paramLeftEntryID As New SQLiteParameter

        Dim util As New MAPIUtilsClass
        Dim modifiedItemDBID As Long = -1
        Dim partnerEntryID As String = ""
        Dim curRightDefaultMsgClassType As Integer = -1
        Dim sensitivity As Long
        Dim taskStatus As Integer = -1

        Dim LeftCompanyName As String = ""
        Dim RightCompanyName As String = ""

        Dim LeftSubjectD As String = ""
        Dim RightSubjectD As String = ""


        Dim targetFolder As RDOFolder = Nothing
        Dim currentLeftMail As RDOMail = Nothing
        Dim currentRightMail As RDOMail = Nothing

        Dim FolderHashSource As String = "-1"
        ' Keyed VB Collection caching the partner-side folders by their entry IDs for the whole
        ' call.
        Dim TargetFolderCollection As New Collection

        Dim prevStoreSrcGUID As Guid = Guid.Empty
        Dim beStore As FTSyncBEStore = Nothing

        Try
            Using connection As SQLiteConnection = FTDbProvider.GetSQLConnection()
                connection.Open()

                Using transaction As SQLiteTransaction = connection.BeginTransaction
                    Using command As SQLiteCommand = connection.CreateCommand

                        Dim itemStore As RDOStore = Nothing
                        Dim partnerStore As RDOStore = Nothing
                        Dim processedItems As Int64 = 0
                        For Each modifiedItem As ClassItem In ModifiedItems

                            Dim FolderPair As FTFoldersPair = Nothing

                            Try

                                With modifiedItem

                                    If .Checked Then

                                        Try 'Assume New Pairs are Already Subtracted

                                            FolderPair = FolderPairs(CInt(modifiedItem.FolderID))

                                            FolderPair.ItemsCount -= 1

                                        Catch
                                        End Try
                                        '' items of SOURCE Folder
                                        curLeftEntryID = modifiedItem.EntryID
                                        curLeftSubject = .LeftSubject
                                        curLeftLastModificationDate = .LastModified
                                        '' items of TARGET folder
                                        curRightEntryID = modifiedItem.PairEntryID
                                        ' The item's Tag is read both here and in the
                                        ' copy-direction test below.
                                        curRightMessageClass = .Tag
                                        curRightSubject = .RightSubject

                                        If prevStoreSrcGUID <> .StoreGuid Then
                                            Try
                                                If syncBeStores.ContainsKey(.StoreGuid) Then
                                                    beStore = syncBeStores.Item(.StoreGuid)
                                                Else
                                                    Continue For
                                                End If
                                            Catch
                                                Continue For
                                            End Try

                                            ' Chose 0 opens the lookup store as RightStore and
                                            ' the message store as LeftStore; Chose -1 does the
                                            ' reverse.
                                            If Chose = 0 Then
                                                partnerStore = beStore.RightStore
                                                itemStore = beStore.LeftStore

                                            Else
                                                partnerStore = beStore.LeftStore
                                                itemStore = beStore.RightStore

                                            End If
                                            prevStoreSrcGUID = .StoreGuid

                                        End If

                                        ' Skipped when either store of the pair was flagged
                                        ' unavailable; the folder count has already been lowered
                                        ' for this item.
                                        If skipStores.Contains(beStore.SRCGuid) Or skipStores.Contains(beStore.DESTGuid) Then Continue For


                                        ' FolderHashSource and curRightDefaultMsgClassType are set
                                        ' only when a folder is opened fresh; on a cache hit they
                                        ' keep the values of the last folder opened.
                                        If (TargetFolderCollection.Contains(.FolderRightEntryID) And Chose = 0) Or
                                            (TargetFolderCollection.Contains(.FolderLeftEntryID) And Chose = -1) Then
                                            If Chose = 0 Then
                                                targetFolder = CType(TargetFolderCollection.Item(.FolderRightEntryID), RDOFolder)
                                            Else
                                                targetFolder = CType(TargetFolderCollection.Item(.FolderLeftEntryID), RDOFolder)
                                            End If
                                        Else
                                            If Chose = 0 Then
                                                targetFolder = partnerStore.GetFolderFromID(.FolderRightEntryID)
                                            Else
                                                targetFolder = partnerStore.GetFolderFromID(.FolderLeftEntryID)
                                            End If


                                            With targetFolder

                                                TargetFolderCollection.Add(targetFolder, .EntryID)

                                                FolderHashSource = .EntryID
                                                ' DefaultItemType 3 is the Outlook task item type;
                                                ' it decides below whether a task status is read.
                                                curRightDefaultMsgClassType = .DefaultItemType

                                            End With

                                        End If

                                        With command
                                            .Parameters.Clear()

                                            If Chose = 0 Then
                                                .CommandText = "SELECT ID, EntryID2 FROM tblItems WHERE EntryID1 = @EntryID AND FolderID = @FolderID"
                                            Else

                                                .CommandText = "SELECT ID, EntryID1 FROM tblItems WHERE EntryID2 = @EntryID AND FolderID = @FolderID"
                                            End If

                                            .Parameters.AddWithValue("@EntryID", modifiedItem.EntryID)
                                            .Parameters.AddWithValue("@FolderID", modifiedItem.FolderID)

                                            ' Nothing of the previous item is kept when no row is found.
                                            modifiedItemDBID = -1
                                            partnerEntryID = ""
                                            Using dataReader As SQLiteDataReader = command.ExecuteReader
                                                With dataReader

                                                    If dataReader.Read Then
                                                        modifiedItemDBID = .GetInt64(0)
                                                        partnerEntryID = .GetString(1)
                                                    End If
                                                End With
                                            End Using
                                        End With

                                        currentLeftMail = Nothing
                                        currentRightMail = Nothing
                                        ' A message that cannot be opened is left as Nothing
                                        ' without an error. The item is then skipped, but the
                                        ' ChangedItemsCount statistic is still incremented.
                                        Try
                                            currentLeftMail =
                                                itemStore.GetMessageFromID(modifiedItem.EntryID)
                                        Catch
                                        End Try

                                        Try
                                            currentRightMail =
                                                partnerStore.GetMessageFromID(partnerEntryID)

                                        Catch
                                        End Try

                                        If Not (currentLeftMail Is Nothing Or currentRightMail Is Nothing) Then

                                            ' Both messages must have the same message class;
                                            ' otherwise the item is logged and counted as an
                                            ' error.
                                            If currentLeftMail.MessageClass.Equals(currentRightMail.MessageClass) Then
                                                ' currentLeftMail is always the item's own message
                                                ' and currentRightMail its partner. A sum of 2,
                                                ' meaning Tag 2 with Chose 0 or Tag 3 with Chose -1,
                                                ' copies the partner onto the item. Any other sum
                                                ' copies the item onto the partner.
                                                If modifiedItem.Tag + Chose = 2 Then
                                                    currentRightMail.CopyTo(currentLeftMail)

                                                    With currentRightMail
                                                        currentLeftMail.Fields(236912651) = False
                                                        currentLeftMail.UnRead = .UnRead

                                                        ''' save
                                                        currentLeftMail.Save()

                                                        ' Sensitivity, the task status (only for task
                                                        ' folders) and the modification time are taken from
                                                        ' the message that served as the copy source.
                                                        sensitivity = .Sensitivity
                                                        If curRightDefaultMsgClassType = 3 Then
                                                            taskStatus = CInt(.Status)
                                                        End If
                                                        curLeftLastModificationDate = .LastModificationTime
                                                    End With
                                                Else
                                                    currentLeftMail.CopyTo(currentRightMail)
                                                    With currentLeftMail
                                                        currentRightMail.Fields(236912651) = False
                                                        currentRightMail.UnRead = .UnRead

                                                        ''' save
                                                        currentRightMail.Save()

                                                        sensitivity = .Sensitivity
                                                        If curRightDefaultMsgClassType = 3 Then
                                                            taskStatus = CInt(.Status)
                                                        End If
                                                        curLeftLastModificationDate = .LastModificationTime
                                                    End With
                                                End If
                                            Else
                                                Throw New Exception("(tmpRdoItemLeft Is Nothing) Or (tmpRdoItemRight Is Nothing) Is Nothing")
                                            End If

                                            arrCategories = modifiedItem.Categories

                                            With command

                                                ' Company names are read only from contacts, using
                                                ' the property tag 974520351 as in the other steps;
                                                ' empty subjects are stored as empty strings.
                                                If currentLeftMail.MessageClass = "IPM.Contact" Then
                                                    If (currentLeftMail.Fields(CType(974520351, MAPITags))) Is Nothing Then
                                                        LeftCompanyName = ""
                                                    Else
                                                        LeftCompanyName =
                                                            CStr(currentLeftMail.Fields(CType(974520351, MAPITags)))
                                                    End If
                                                End If

                                                If currentRightMail.MessageClass = "IPM.Contact" Then
                                                    If (currentRightMail.Fields(CType(974520351, MAPITags))) Is Nothing Then
                                                        RightCompanyName = ""
                                                    Else
                                                        RightCompanyName =
                                                            CStr(currentRightMail.Fields(CType(974520351, MAPITags)))
                                                    End If
                                                End If

                                                If currentLeftMail.Subject Is Nothing Then
                                                    LeftSubjectD = ""
                                                Else
                                                    LeftSubjectD = currentLeftMail.Subject
                                                End If

                                                If currentRightMail.Subject Is Nothing Then
                                                    RightSubjectD = ""
                                                Else
                                                    RightSubjectD = currentRightMail.Subject
                                                End If

                                                .Parameters.Clear()
                                                .CommandText =
                                                    "UPDATE tblItems SET LastModificationTime2 = @LastModificationTime2" &
                                                    ", LastModificationTime1 = @LastModificationTime1" &
                                                    ", Subject1 = @Subject1, Subject2 = @Subject2" &
                                                    ", CompanyName1 = @CompanyName1, CompanyName2 = @CompanyName2" &
                                                    ", UnRead = @UnRead WHERE ID = @ID"

                                                ' Columns ending in 1 always describe the left
                                                ' store's message: with Chose 0 that is the item,
                                                ' with Chose -1 the partner, so the values are
                                                ' swapped. Times pass through HrLocalToGMT and are
                                                ' then stored as UTC FILETIME values.
                                                If Chose = 0 Then
                                                    .Parameters.AddWithValue("@LastModificationTime2",
                                                        util.HrLocalToGMT(currentRightMail.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@LastModificationTime1",
                                                        util.HrLocalToGMT(currentLeftMail.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@Subject1", LeftSubjectD)
                                                    .Parameters.AddWithValue("@Subject2", RightSubjectD)
                                                    .Parameters.AddWithValue("@CompanyName1", LeftCompanyName)
                                                    .Parameters.AddWithValue("@CompanyName2", RightCompanyName)
                                                Else
                                                    .Parameters.AddWithValue("@LastModificationTime2",
                                                        util.HrLocalToGMT(currentLeftMail.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@LastModificationTime1",
                                                        util.HrLocalToGMT(currentRightMail.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@Subject1", RightSubjectD)
                                                    .Parameters.AddWithValue("@Subject2", LeftSubjectD)
                                                    .Parameters.AddWithValue("@CompanyName1", RightCompanyName)
                                                    .Parameters.AddWithValue("@CompanyName2", LeftCompanyName)
                                                End If

                                                ' The unread flag is taken from the item's own
                                                ' message after the copy and stored as 1 or 0.
                                                .Parameters.AddWithValue("@UnRead", IIf(currentLeftMail.UnRead, 1, 0))
                                                ' If no row was found, ID stays -1 and the UPDATE is
                                                ' still executed.
                                                .Parameters.AddWithValue("@ID", modifiedItemDBID)

                                                .ExecuteNonQuery()
                                            End With
                                        End If
                                    End If

                                    targetFolder = Nothing

                                    currentLeftMail = Nothing
                                    currentRightMail = Nothing

                                    processedItems += 1
                                    If (processedItems >= GarbageInterval) Then

                                        processedItems = 0
                                        CleanMemory()
                                    End If
                                    Dim statItm = FTStatistics.Store(prevStoreSrcGUID)

                                    statItm.ChangedItemsCount += 1
                                End With
                            Catch ex As Exception
                                ' The same disk-space HRESULT as in ProcessNewItems is promoted to
                                ' FTDiskSpaceException and ends the whole step; other errors count
                                ' against the last resolved store.
                                Dim hresult = Marshal.GetHRForException(ex)

                                If hresult = -2147221235 Then
                                    Throw New FTDiskSpaceException(
                                            LogTexts.Errors_ModifiedItemCopyDiskSpace, ex)
                                End If

                                Dim statItm = FTStatistics.Store(prevStoreSrcGUID)

                                statItm.ErrItemsCount += 1

                                FTStatistics.Totals.ErrItemsCount += 1

                                FTLog.Error(ex.Message)

                                If FTLog.ConsecutiveErrCountReached Then
                                    Dim res As PathHelper.PathErrors

                                    If Not PathHelper.DirectoryExists(CStr(
                                        _settings.Item(OstToPstSettings.DestinationPath.ToString).Value),
                                                                      res) AndAlso
                                       res <> PathHelper.PathErrors.Success Then
                                        SyncStatus = FtSyncStatus.DestinationNotAvailable

                                        _syncCommon.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder,
                                                                         String.Format(LogTexts.Errors_DestFldNotAvail,
                                                                                       _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                                        Throw New Exception(
                                                String.Format(LogTexts.Errors_DestFldNotAvail2,
                                                              _settings.Item(OstToPstSettings.DestinationPath.ToString).Value))

                                    End If


                                    Dim storeFailureText As String = String.Empty

                                    If Not FTStoreAgent.CheckStoreAvailable(beStore.LeftStore,
                                                                            storeFailureText) Then
                                        If Not skipStores.Contains(beStore.SRCGuid) Then
                                            skipStores.Add(beStore.SRCGuid)
                                        End If

                                        FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail,
                                                                  storeFailureText))
                                    End If

                                    If Not FTStoreAgent.CheckStoreAvailable(beStore.RightStore,
                                                                            storeFailureText) Then
                                        If Not skipStores.Contains(beStore.DESTGuid) Then
                                            skipStores.Add(beStore.DESTGuid)
                                        End If

                                        FTLog.Error(String.Format(LogTexts.Errors_StoreNotAvail,
                                                                  storeFailureText))
                                    End If
                                End If

                            Finally
                                ' Flushes the folder hashes when its count reaches zero or below,
                                ' using the item's FilterHash and this method's open connection.
                                If FolderPair IsNot Nothing AndAlso FolderPair.ItemsCount <= 0 AndAlso
                                        beStore IsNot Nothing Then
                                    FlushHashCodes(FolderPair, beStore.LeftStore, beStore.RightStore, modifiedItem.FilterHash, connection)
                                End If
                            End Try
                            modifiedItem = Nothing
                            Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)

                        Next
                    End Using

                    ' Commits every UPDATE of this call together; an exception leaving the loop
                    ' skips it, rolling back the row updates while message copies remain saved.
                    transaction.Commit()

                End Using
            End Using

        Catch dex As FTDiskSpaceException
            Throw dex
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Releases the last RDO objects held, including the MAPI utilities object, then forces
            ' a collection unless FTSyncCommon.NoGC is set.
            FTSyncCommon.ReleaseComObject(targetFolder)
            FTSyncCommon.ReleaseComObject(currentLeftMail)
            FTSyncCommon.ReleaseComObject(currentRightMail)
            FTSyncCommon.ReleaseComObject(util)

            targetFolder = Nothing

            currentLeftMail = Nothing
            currentRightMail = Nothing

            util = Nothing

            paramStoreGUID = Nothing
            paramLeftEntryID = Nothing

            TargetFolderCollection = Nothing
            arrCategories = Nothing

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
    ''' Opens the pair's left and right folders by their stored entry IDs and computes a hash of
    ''' each with FTOutlookProvider.GetFolderHash under the given filter hash. Both hashes are saved
    ''' for the FolderID through FTDbProvider.UpdateFolderHash on the caller's connection. Any
    ''' failure is only logged, and both folders are released afterwards.
    ''' </summary>
    Private Sub FlushHashCodes(ByRef SyncFolderPair As FTFoldersPair, ByRef LeftStore As RDOStore,
                               ByRef RightStore As RDOStore, ByVal FilterHash As String,
                               Optional ByRef connection As SQLiteConnection = Nothing)

        Dim SourceFolder As RDOFolder = Nothing
        Dim DestinationFolder As RDOFolder = Nothing

        Try
            With SyncFolderPair


                SourceFolder = LeftStore.GetFolderFromID(.EntryIDLeft)
                DestinationFolder = RightStore.GetFolderFromID(.EntryIDRight)

                FTDbProvider.UpdateFolderHash(.FolderID, FTOutlookProvider.GetFolderHash(SourceFolder, FilterHash), FTOutlookProvider.GetFolderHash(DestinationFolder, FilterHash), connection)

            End With
        Catch ex As Exception
            FTLog.Error(ex.Message)
        Finally
            FTSyncCommon.ReleaseComObject(SourceFolder)
            FTSyncCommon.ReleaseComObject(DestinationFolder)

            SourceFolder = Nothing
            DestinationFolder = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Forces a full collection and waits for finalizers so released RDO wrappers are freed during
    ''' long loops. It does nothing when FTSyncCommon.NoGC is set and only logs errors.
    ''' </summary>
    Private Sub CleanMemory()
        Try
            If Not FTSyncCommon.NoGC Then
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

End Class
