Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports JaldaRel.FileSystem
Imports JaldaRel.Texts
Imports JaldaRel.SettingsProvider.Settings
Imports JaldaRel.OutlookFilters
Imports JaldaRel.Helpers
Imports JaldaRel.Database
Imports JaldaRel.Log
Imports JaldaRel.Stats
Imports JaldaRel.Utils.SystemMonitor
Imports JaldaRel.PstBackup.Data

Namespace Synchronization

    ''' <summary>
    ''' ComVisible(False) keeps this class out of the COM type library even though it passes
    ''' Redemption COM objects around.
    ''' </summary>
    <ComVisible(False)>
    Public Class FTOutlookFoldersSync

        ''' <summary>
        ''' Set near the start of each SyncOutlookFolders call from the left folder's filter, or
        ''' String.Empty when that folder type has no filter. It is stamped into every ClassItem,
        ''' ClassPair and ClassItemDelete built afterwards, so the right folder's items and
        ''' deletions carry the left filter's hash too. SearchDeletes runs after it is set in the
        ''' same call, so its deletions carry the current hash.
        ''' </summary>
        Private FilterHash As String = String.Empty
        Private _cancellationPending As Boolean
        ''' <summary>
        ''' New left-side items, keyed by left entry ID. RightBigger and EqualsItems create a fresh
        ''' Collection here when the field is Nothing, but that new object is reachable only through
        ''' this field, not through the caller's variable given to SetCollections.
        ''' </summary>
        Public NewItemsLeftCollection As Collection
        ''' <summary>
        ''' New right-side items, keyed by right entry ID; LeftBigger and EqualsItems create it on
        ''' demand in the same way as the left collection.
        ''' </summary>
        Public NewItemsRightCollection As Collection
        ''' <summary>
        ''' Left-side modifications keyed by left entry ID. AddModifiedLeftItem and
        ''' AddModifiedRightItem read both modified collections to settle a change seen on both
        ''' sides, so both must be set before a walk, or those helpers log an error instead of
        ''' adding.
        ''' </summary>
        Public ModifiedItemsLeftCollection As Collection
        Public ModifiedItemsRightCollection As Collection
        ''' <summary>
        ''' Keyed by each ClassPair's left entry ID; AddNewPair refuses a pair when either of its
        ''' entry IDs is already a key. Unlike the new-item collections it is never created here, so
        ''' a Nothing value makes AddNewPair log an error.
        ''' </summary>
        Public NewPairsCollection As Collection
        ''' <summary>
        ''' Deletion records per side, keyed by the entry ID of the item's pair on the other side as
        ''' read from tblItems; SearchDeletes adds to the one that matches the side it scans.
        ''' </summary>
        Public DeletesLeftCollection As Collection
        Public DeletesRightCollection As Collection
        ''' <summary>
        ''' Read for the custom-forms flag, the private-items flag and the month windows; values are
        ''' converted with CType, so a setting that cannot convert raises an exception inside the
        ''' calling method's Try.
        ''' </summary>
        Private ReadOnly _settings As FTSettingsProvider

        Public Sub New(ByVal settings As FTSettingsProvider)
            _settings = settings
        End Sub

        ''' <summary>
        ''' Copies only the references: ByRef has no effect after the call. Later additions land in
        ''' the caller's objects, but a collection that this class creates to replace Nothing is not
        ''' written back to the caller's variables.
        ''' </summary>
        Public Sub SetCollections(ByRef _NewItemsLeftCollection As Collection,
                                  ByRef _NewItemsRightCollection As Collection,
                                  ByRef _NewPairsCollection As Collection,
                                  ByRef _ModifiedItemsLeftCollection As Collection,
                                  ByRef _ModifiedItemsRightCollection As Collection,
                                  ByRef _DeletesLeftCollection As Collection,
                                  ByRef _DeletesRightCollection As Collection)
            NewItemsLeftCollection = _NewItemsLeftCollection
            NewItemsRightCollection = _NewItemsRightCollection
            NewPairsCollection = _NewPairsCollection
            ModifiedItemsLeftCollection = _ModifiedItemsLeftCollection
            ModifiedItemsRightCollection = _ModifiedItemsRightCollection
            DeletesLeftCollection = _DeletesLeftCollection
            DeletesRightCollection = _DeletesRightCollection
        End Sub

        ''' <summary>
        ''' Returns False after setting e.Cancel when cancellation is seen, or when SyncCustomForms
        ''' returns False. Otherwise it returns True, including when an error was caught and logged;
        ''' the exception is the disk-space HRESULT, which is rethrown as FTDiskSpaceException.
        ''' Comparison results go into the instance collections, so SetCollections must run first.
        ''' </summary>
        Public Function SyncOutlookFolders(ByVal SyncDirection As Short, ByRef RdoFolderLeft As Redemption.RDOFolder,
                                           ByRef RdoFolderRight As Redemption.RDOFolder, ByVal SyncID As Long,
                                           ByVal StoreGUID As Guid, ByVal worker As BackgroundWorker,
                                           ByVal e As DoWorkEventArgs) As Boolean
            ' Placeholder tables, replaced by each folder's Items.MAPITable before use; the
            ' Finally block releases whichever object the variables hold when the method leaves.
            Dim tmpTableLeft As Redemption.MAPITable = New Redemption.MAPITable()
            Dim tmpTableRight As Redemption.MAPITable = New Redemption.MAPITable()
            Dim tmpRowLeft As Array = Nothing
            Dim tmpRowRight As Array = Nothing
            ' One-element defaults. DefineFolderType ReDims Columns, SortCriterias and SortOrders
            ' through ByRef, so after its two calls they hold the right folder's layout.
            Dim SortOrders() As Boolean = {False}
            Dim isColumnEqual As Boolean
            ' The initial tag is the same one SearchDeletes and DefineFolderType use for entry IDs
            ' of folders that are not Exchange; both arrays are replaced before any table is
            ' configured with them.
            Dim SortCriterias() As Integer = {268370178}
            Dim Columns() As Integer = {268370178}
            ' A single MAPIUtils instance serves every HrArrayToString conversion of binary entry
            ' IDs in this call and is released in Finally.
            Dim MAPIUtils As Redemption.MAPIUtils = New Redemption.MAPIUtils()

            ' The tblFolders ID returned by UpdateTblFolder; every tblItems lookup, the stored
            ' folder hashes and the SearchDeletes queries are scoped to it.
            Dim FolderID As Long

            ' Filled by NormalizeValues for the current left and right row, with MAPIENOTFOUND
            ' turned into 0, and then passed on as the sensitivity of whatever item or pair is
            ' queued.
            Dim Sensitivity1 As Long
            Dim Sensitivity2 As Long
            ' These stay Nothing in this method. They are passed as the categories, and
            ' categoriesLeft <> 0 is False for Nothing, so every IfConflict passed below is False.
            Dim categoriesLeft As [Object] = Nothing
            Dim categoriesRight As [Object] = Nothing
            ' SetCompanyName writes these only when leftItemType is 2 or 7, so for other folder
            ' types they stay String.Empty for the whole call and are passed on as empty company
            ' names.
            Dim prevCompanyNameLeft As String = String.Empty
            Dim prevCompanyNameRight As String = String.Empty
            ' Maps column names such as EntryID, Subject, Sensitivity or UnRead to positions in
            ' each fetched row; built by DefineFolderType.
            Dim columnIndexes As Dictionary(Of String, Integer)

            ' Uses the folder type numbers that DefineFolderType and GetFilterSettings switch on;
            ' -1 until it is read from the left folder.
            Dim leftItemType As Long = -1

            Dim WhileElapsed As Long = Environment.TickCount
            ' Millisecond totals built from Environment.TickCount differences. They are gathered
            ' only inside the main walk and written out by PerformanceOutput after it; the tail
            ' loops are not timed.
            Dim EqualsItemsElapsed As Integer = 0
            Dim GetRowLeftElapsed As Integer = 0
            Dim GetRowRightElapsed As Integer = 0
            Dim LeftBiggerElapsed As Integer = 0
            Dim RightBiggerElapsed As Integer = 0
            ' Counts loop passes, not distinct items: a matched pair consumes one pass of the main
            ' walk and each unmatched row one pass, so two folders holding the same three items
            ' give 3.
            Dim AllItemsCount As Integer = 0

            ' Checked before any COM or database work, so a cancelled run touches neither store.
            If (worker.CancellationPending) Then
                e.Cancel = True
                Return False
            End If

            Try
                ' Form descriptions are copied before any item comparison: direction 2 copies
                ' right to left, 1 copies left to right, and any other value copies left to right
                ' and then right to left, with a cancellation check between the two passes.
                If (CType(_settings.Items(Enums.OstToPstSettings.SyncCustomForms.ToString()).Value, Boolean)) Then
                    If (SyncDirection = 2) Then
                        If Not SyncCustomForms(RdoFolderRight, RdoFolderLeft, StoreGUID, worker, e) Then
                            Return False
                        End If
                    ElseIf (SyncDirection = 1) Then
                        If Not SyncCustomForms(RdoFolderLeft, RdoFolderRight, StoreGUID, worker, e) Then
                            Return False
                        End If
                    Else
                        If Not SyncCustomForms(RdoFolderLeft, RdoFolderRight, StoreGUID, worker, e) Then
                            Return False
                        End If

                        If (worker.CancellationPending) Then
                            e.Cancel = True
                            Return False
                        End If

                        If Not SyncCustomForms(RdoFolderRight, RdoFolderLeft, StoreGUID, worker, e) Then
                            Return False
                        End If
                    End If
                End If

                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                ' Both folders must exist because their entry IDs identify the folder pair. And
                ' evaluates both tests, which does no harm here, as neither test reads a folder
                ' member.
                If RdoFolderLeft IsNot Nothing And RdoFolderRight IsNot Nothing Then
                    ' UpdateTblFolder returns the existing or newly inserted row ID and marks the
                    ' row active; on a database error it logs and returns 0 or -1, and the rest of
                    ' the method then runs with that value as FolderID.
                    FolderID = UpdateTblFolder(RdoFolderLeft.EntryID, RdoFolderRight.EntryID, SyncID)
                Else
                    Throw New Exception("RdoFolderLeft Is Nothing or RdoFolderRight Is Nothing")
                End If

                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If


                ' Filters depend on each folder's default item type. DirectCast of Nothing gives
                ' Nothing, so a type without a filter leaves filterLeft Nothing and FilterHash
                ' empty.
                Dim filterLeft As FTFilter = DirectCast(GetFilterSettings(RdoFolderLeft.DefaultItemType), FTFilter)
                Dim filterRight As FTFilter = DirectCast(GetFilterSettings(RdoFolderRight.DefaultItemType), FTFilter)
                If filterLeft IsNot Nothing Then
                    FilterHash = filterLeft.GetFilterHash()
                Else
                    FilterHash = String.Empty
                End If
                ' Both folder hashes are computed with the left filter's hash as input, so the
                ' stored-hash shortcut below compares results made from the same filter value.
                Dim leftFolderHash As String = FTOutlookProvider.GetFolderHash(RdoFolderLeft, FilterHash)
                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                Dim rightFolderHash As String = FTOutlookProvider.GetFolderHash(RdoFolderRight, FilterHash)
                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                Dim previousLeftFolderHash As String = String.Empty
                Dim previousRightFolderHash As String = String.Empty
                ' GetFoldersHash fills the two ByRef strings with the hashes stored for this
                ' FolderID. They start empty, and the shortcut below needs both of them to be
                ' non-empty.
                FTDbProvider.GetFoldersHash(FolderID, previousLeftFolderHash, previousRightFolderHash)
                ' And and AndAlso share one precedence level and apply left to right, so all four
                ' tests must hold. On a first run the stored hashes are empty and a full
                ' comparison follows. When both current hashes equal the stored ones, the method
                ' returns True at once, skipping SearchDeletes and the walk, and no collection
                ' changes.
                If (Not String.IsNullOrEmpty(previousLeftFolderHash) And
                    Not String.IsNullOrEmpty(previousRightFolderHash) AndAlso
                    leftFolderHash = previousLeftFolderHash And rightFolderHash = previousRightFolderHash) Then
                    'Hashes is equals to previous
                    Return True
                End If

                ' Exchange folders get a different entry ID column tag in SearchDeletes and
                ' DefineFolderType, so each side keeps its own flag.
                Dim IsLeftExchangeFolder As Boolean = FTOutlookProvider.GetIsExchange(RdoFolderLeft)
                Dim IsRightExchangeFolder As Boolean = FTOutlookProvider.GetIsExchange(RdoFolderRight)

                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                ' Left deletions are searched unless direction is 2. This happens before the left
                ' table is opened, and SearchDeletes reads a table of its own.
                If RdoFolderLeft IsNot Nothing Then
                    If SyncDirection <> 2 Then
                        If Not SearchDeletes(RdoFolderLeft, DeletesLeftCollection, 1, FolderID, StoreGUID,
                                             RdoFolderRight.EntryID, IsLeftExchangeFolder, worker, e) Then
                            Return False
                        End If
                    End If


                    ' Builds the left column layout. It must be applied to the left table before
                    ' the right folder's call overwrites the same arrays.
                    columnIndexes = DefineFolderType(RdoFolderLeft, Columns, SortCriterias, SortOrders, IsLeftExchangeFolder)
                Else
                    Throw New Exception("RdoFolderLeft is Nothing")
                End If

                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                ' ApplyFilter receives the table's Filter object with the left folder and its
                ' filter. Then the columns and sort are set and the cursor is moved to the first
                ' row, so GetRow starts at the top of the sorted view.
                tmpTableLeft = RdoFolderLeft.Items.MAPITable
                If tmpTableLeft IsNot Nothing Then
                    With tmpTableLeft
                        FTOutlookProvider.ApplyFilter(.Filter, RdoFolderLeft, filterLeft)
                        .Columns = Columns
                        .Sort(SortCriterias, SortOrders)
                        .GoToFirst()
                    End With
                Else
                    Throw New Exception("tempTableLeft is Nothing")
                End If
                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                If RdoFolderRight IsNot Nothing Then
                    ' Right deletions are skipped only for direction 1.
                    If SyncDirection <> 1 Then
                        If Not SearchDeletes(RdoFolderRight, DeletesRightCollection, 2, FolderID, StoreGUID,
                                             RdoFolderLeft.EntryID, IsRightExchangeFolder, worker, e) Then
                            Return False
                        End If
                    End If
                    ' This second call overwrites columnIndexes, Columns, SortCriterias and
                    ' SortOrders, which is why the left table was configured in between. The walk
                    ' reads both rows through the right folder's columnIndexes positions, so both
                    ' folders are expected to share a default item type.
                    columnIndexes = DefineFolderType(RdoFolderRight, Columns, SortCriterias, SortOrders,
                                                     IsRightExchangeFolder)
                Else
                    Throw New Exception("RdoFolderRight is Nothing")
                End If
                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                ' The right table gets the right folder's filter and the layout just built for the
                ' right folder, in the same order of steps as the left table.
                tmpTableRight = RdoFolderRight.Items.MAPITable
                If tmpTableRight IsNot Nothing Then
                    With tmpTableRight
                        FTOutlookProvider.ApplyFilter(.Filter, RdoFolderRight, filterRight)
                        .Columns = Columns
                        .Sort(SortCriterias, SortOrders)
                        .GoToFirst()
                    End With
                Else
                    Throw New Exception("tempTableRight is Nothing")
                End If

                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                ' leftItemType is the left folder's item type, while columnIndexes and the columns came
                ' from the right folder.
                leftItemType = RdoFolderLeft.DefaultItemType
                ' Highest row index compared by the walk. Indices 0 and 1, the entry ID and
                ' modification time, are never compared.
                Dim lastComparedColumn As Integer
                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                ' Primes the walk with the first row of each table. An empty table returns
                ' Nothing, which skips the main walk and sends control to the tail loops.
                If tmpTableLeft IsNot Nothing Then
                    tmpRowLeft = tmpTableLeft.GetRow
                Else
                    Throw New Exception("tempTableLeft is Nothing")
                End If

                If tmpTableRight IsNot Nothing Then
                    tmpRowRight = tmpTableRight.GetRow
                Else
                    Throw New Exception("tempTableRight is Nothing")
                End If

                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                If (Columns IsNot Nothing) Then
                    ' The last six positions of every layout are left out of the comparison. Type
                    ' 1 has 11 columns, so 11 - 7 = 4 and columns 2 to 4 are compared; type 5 has
                    ' 9 columns, so only column 2, the subject, is compared.
                    lastComparedColumn = Columns.Length - 7

                    ' Item types 2 and 7 drop one more column. Type 2 has 16 columns, so 16 - 7 -
                    ' 1 = 8 and columns 2 to 8 are compared, which also leaves out
                    ' MobileTelephoneNumber at position 9.
                    If (leftItemType = 2 Or leftItemType = 7) Then
                        lastComparedColumn -= 1
                    End If
                Else
                    Throw New Exception("Columns is Nothing")
                End If
                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                Dim BigWhile As Long = Environment.TickCount

                ' Merge walk over two tables sorted on the same keys. Columns 2 to lastComparedColumn
                ' are compared in order, and the first unequal column decides which row is behind.
                ' If the left value is greater, the right row has no counterpart here: it goes to
                ' LeftBigger and only the right table advances. If it is smaller, the left row
                ' goes to RightBigger and only the left table advances. Only when every compared
                ' column is equal are the two rows treated as the same item. The loop ends as soon
                ' as either table returns Nothing.
                While Not (tmpRowLeft Is Nothing) And Not (tmpRowRight Is Nothing)
                    AllItemsCount += 1

                    'MAPITable Circle
                    For i As Integer = 2 To lastComparedColumn ' i = 2 => pass entryID and Last Modification Time
                        isColumnEqual = False

                        ' Equals on the boxed values is True only for the same type and value, so
                        ' a string and an integer never match here and fall through to the
                        ' MAPIENOTFOUND rules below.
                        If tmpRowLeft(i).Equals(tmpRowRight(i)) Then
                            isColumnEqual = True
                        Else

                            ' A column that came back as the integer MAPIENOTFOUND on one side
                            ' counts as equal to an empty string, the NormalizeDate sentinel date
                            ' or zero on the other side. For example, a left Subject of
                            ' MAPIENOTFOUND and a right Subject of String.Empty compare equal.
                            If TypeName(tmpRowLeft(i)).ToLower = "integer" Then
                                If tmpRowLeft(i) = Consts.MAPIENOTFOUND Then

                                    Select Case TypeName(tmpRowRight(i)).ToLower
                                        Case "string"
                                            If (tmpRowRight(i) = String.Empty) Then
                                                isColumnEqual = True
                                            End If
                                        Case "datetime"
                                            If (tmpRowRight(i) = New Date(4501, 1, 1)) Then isColumnEqual = True
                                        Case "integer"
                                            If (tmpRowRight(i) = 0) Then isColumnEqual = True
                                    End Select
                                End If
                            End If

                            ' The same rule with the sides swapped. Each of these blocks can only
                            ' set isColumnEqual to True, never back to False.
                            If TypeName(tmpRowRight(i)).ToLower = "integer" Then
                                If tmpRowRight(i) = Consts.MAPIENOTFOUND Then
                                    Select Case TypeName(tmpRowLeft(i)).ToLower
                                        Case "string"
                                            If (tmpRowLeft(i) = String.Empty) Then
                                                isColumnEqual = True
                                            End If
                                        Case "datetime"
                                            If (tmpRowLeft(i) = New Date(4501, 1, 1)) Then isColumnEqual = True
                                        Case "integer"
                                            If (tmpRowLeft(i) = 0) Then isColumnEqual = True
                                    End Select
                                End If
                            End If
                        End If

                        ' Equal columns before the last one just continue the For loop; only when
                        ' the last compared column is also equal is the row pair treated as one
                        ' item.
                        If isColumnEqual Then
                            If (i = lastComparedColumn) Then
                                ' Company names, sensitivities and subjects are prepared for both
                                ' rows before EqualsItems runs, and its result decides which
                                ' cursor moves.
                                SetCompanyName(leftItemType, tmpRowLeft(columnIndexes.Item("CompanyName")),
                                               tmpRowRight(columnIndexes.Item("CompanyName")), prevCompanyNameLeft,
                                               prevCompanyNameRight)
                                NormalizeValues(Sensitivity1, tmpRowLeft(columnIndexes.Item("Sensitivity")),
                                                tmpRowLeft(columnIndexes.Item("Subject")))
                                NormalizeValues(Sensitivity2, tmpRowRight(columnIndexes.Item("Sensitivity")),
                                                tmpRowRight(columnIndexes.Item("Subject")))

                                ' EqualsItems returns 1 when only the right row has a stored pair,
                                ' 2 when only the left row does, 0 when both do, and 3 when
                                ' neither does or an error was logged. The UnRead arguments map a
                                ' column value with its lowest bit set to 0 and any other value to
                                ' 1, so 5 gives 0 and 4 gives 1.
                                Dim equalsResult As Integer
                                If MAPIUtils IsNot Nothing Then
                                    Dim equalsStart As Integer = Environment.TickCount

                                    ' Entry IDs are turned from binary into strings with
                                    ' HrArrayToString, times pass through NormalizeDate and
                                    ' message classes through NormalizeMessageClass, so the
                                    ' tblItems lookups and the queued items receive plain strings
                                    ' and dates.
                                    equalsResult = EqualsItems(StoreGUID, SyncDirection,
                                                               MAPIUtils.HrArrayToString(
                                                                   tmpRowLeft(columnIndexes.Item("EntryID"))),
                                                               NormalizeDate(
                                                                   tmpRowLeft(columnIndexes.Item("LastModificationTime"))),
                                                               MAPIUtils.HrArrayToString(
                                                                   tmpRowRight(columnIndexes.Item("EntryID"))),
                                                               NormalizeDate(
                                                                   tmpRowRight(columnIndexes.Item("LastModificationTime"))),
                                                               tmpRowLeft(columnIndexes.Item("Subject")),
                                                               tmpRowRight(columnIndexes.Item("Subject")),
                                                               FolderID,
                                                               RdoFolderLeft.EntryID, RdoFolderRight.EntryID,
                                                               Sensitivity1, Sensitivity2,
                                                               categoriesLeft, categoriesRight,
                                                               (categoriesLeft <> 0),
                                                               prevCompanyNameLeft, prevCompanyNameRight,
                                                               NormalizeMessageClass(
                                                                   tmpRowLeft(columnIndexes.Item("MessageClass"))),
                                                               NormalizeMessageClass(
                                                                   tmpRowRight(columnIndexes.Item("MessageClass"))),
                                                               IIf(((tmpRowLeft(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1),
                                                               IIf(((tmpRowRight(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1))

                                    EqualsItemsElapsed += (Environment.TickCount - equalsStart)
                                Else
                                    Throw New Exception("MAPIUtils Is Nothing")
                                End If

                                ' Result 1 means the left row was queued as new, so only the left
                                ' cursor moves and the same right row meets the next left row.
                                ' Result 2 is the mirror case, and 0 or 3 consume both rows.
                                If equalsResult = 1 Then
                                    Dim leftGetRowStart As Integer = Environment.TickCount

                                    GetRowLeft(tmpTableLeft, tmpRowLeft)
                                    GetRowLeftElapsed += (Environment.TickCount - leftGetRowStart)
                                ElseIf equalsResult = 2 Then
                                    Dim rightGetRowStart As Integer = Environment.TickCount

                                    GetRowRight(tmpTableRight, tmpRowRight)
                                    GetRowRightElapsed += (Environment.TickCount - rightGetRowStart)
                                Else
                                    Dim leftGetRowStart As Integer = Environment.TickCount

                                    GetRowLeft(tmpTableLeft, tmpRowLeft)
                                    GetRowLeftElapsed += (Environment.TickCount - leftGetRowStart)

                                    Dim rightGetRowStart As Integer = Environment.TickCount

                                    GetRowRight(tmpTableRight, tmpRowRight)
                                    GetRowRightElapsed += (Environment.TickCount - rightGetRowStart)
                                End If
                            End If
                        Else
                            'if columns not equals
                            If TypeName(tmpRowLeft(i)) = TypeName(tmpRowRight(i)) Then
                                ' Same-typed unequal strings are ordered with String.CompareTo, a
                                ' culture-sensitive comparison. Example: left "Beta" against right
                                ' "Alpha" gives a positive result, so the right row "Alpha" is
                                ' behind, goes to LeftBigger and only the right cursor advances.
                                If TypeName(tmpRowLeft(i)) = "String" Then
                                    If tmpRowLeft(i).ToString.CompareTo(tmpRowRight(i).ToString) > 0 Then
                                        ' With direction 1 the right row is not recorded, but the
                                        ' right cursor still advances, so that row is passed over.
                                        If SyncDirection <> 1 Then
                                            If (MAPIUtils IsNot Nothing) Then
                                                SetCompanyName(leftItemType, "", tmpRowRight(columnIndexes("CompanyName")),
                                                               prevCompanyNameLeft, prevCompanyNameRight)
                                                NormalizeValues(Sensitivity2, tmpRowRight(columnIndexes.Item("Sensitivity")),
                                                                tmpRowRight(columnIndexes.Item("Subject")))

                                                Dim biggerStart As Integer = Environment.TickCount
                                                LeftBigger(StoreGUID,
                                                           MAPIUtils.HrArrayToString(
                                                               tmpRowRight(columnIndexes.Item("EntryID"))),
                                                           NormalizeDate(
                                                               tmpRowRight(columnIndexes.Item("LastModificationTime"))),
                                                           tmpRowRight(columnIndexes.Item("Subject")),
                                                           FolderID, RdoFolderLeft.EntryID,
                                                           RdoFolderRight.EntryID, Sensitivity2,
                                                           categoriesRight,
                                                           (categoriesLeft <> 0),
                                                           prevCompanyNameRight,
                                                           NormalizeMessageClass(
                                                               tmpRowRight(columnIndexes.Item("MessageClass"))),
                                                           IIf(((tmpRowRight(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1))
                                                LeftBiggerElapsed += (Environment.TickCount - biggerStart)
                                            Else
                                                Throw New Exception("MAPIUtils Is Nothing")
                                            End If
                                        End If
                                        Dim rightGetRowStart As Integer = Environment.TickCount

                                        GetRowRight(tmpTableRight, tmpRowRight)
                                        GetRowRightElapsed += (Environment.TickCount - rightGetRowStart)

                                        ' Exit For ends this row pair's comparison once a cursor
                                        ' has moved; the While loop then starts again at column 2
                                        ' with the new row.
                                        Exit For
                                    Else
                                        ' Here the left value is not greater by CompareTo, so the
                                        ' left row is behind. It goes to RightBigger unless
                                        ' direction is 2, and only the left cursor advances.
                                        If SyncDirection <> 2 Then
                                            If (MAPIUtils IsNot Nothing) Then
                                                SetCompanyName(leftItemType, tmpRowLeft(columnIndexes.Item("CompanyName")), "",
                                                               prevCompanyNameLeft, prevCompanyNameRight)

                                                NormalizeValues(Sensitivity1, tmpRowLeft(columnIndexes.Item("Sensitivity")),
                                                                tmpRowLeft(columnIndexes.Item("Subject")))

                                                Dim biggerStart As Integer = Environment.TickCount

                                                RightBigger(StoreGUID,
                                                            MAPIUtils.HrArrayToString(
                                                                tmpRowLeft(columnIndexes.Item("EntryID"))),
                                                            NormalizeDate(
                                                                tmpRowLeft(columnIndexes.Item("LastModificationTime"))),
                                                            tmpRowLeft(columnIndexes.Item("Subject")),
                                                            FolderID, RdoFolderLeft.EntryID,
                                                            RdoFolderRight.EntryID, Sensitivity1,
                                                            categoriesLeft,
                                                            (categoriesLeft <> 0),
                                                            prevCompanyNameLeft,
                                                            NormalizeMessageClass(
                                                                tmpRowLeft(columnIndexes.Item("MessageClass"))),
                                                            IIf(((tmpRowLeft(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1))
                                                RightBiggerElapsed += (Environment.TickCount - biggerStart)
                                            Else
                                                Throw New Exception("MAPIUtils Is Nothing")
                                            End If
                                        End If
                                        Dim leftGetRowStart As Integer = Environment.TickCount

                                        GetRowLeft(tmpTableLeft, tmpRowLeft)
                                        GetRowLeftElapsed += (Environment.TickCount - leftGetRowStart)

                                        Exit For
                                    End If
                                Else
                                    ' Other same-typed values, such as dates or numbers, are
                                    ' ordered with a late-bound greater-than, with the same
                                    ' outcome as the string branch: a greater left value sends the
                                    ' right row to LeftBigger and moves only the right cursor.
                                    If tmpRowLeft(i) > tmpRowRight(i) Then
                                        If SyncDirection <> 1 Then
                                            If (MAPIUtils IsNot Nothing) Then
                                                SetCompanyName(leftItemType, System.String.Empty,
                                                               tmpRowRight(columnIndexes.Item("CompanyName")),
                                                               prevCompanyNameLeft, prevCompanyNameRight)

                                                NormalizeValues(Sensitivity2, tmpRowRight(columnIndexes.Item("Sensitivity")),
                                                                tmpRowRight(columnIndexes.Item("Subject")))

                                                Dim biggerStart As Integer = Environment.TickCount

                                                LeftBigger(StoreGUID,
                                                           MAPIUtils.HrArrayToString(
                                                               tmpRowRight(columnIndexes.Item("EntryID"))),
                                                           NormalizeDate(
                                                               tmpRowRight(columnIndexes.Item("LastModificationTime"))),
                                                           tmpRowRight(columnIndexes.Item("Subject")),
                                                           FolderID, RdoFolderLeft.EntryID,
                                                           RdoFolderRight.EntryID, Sensitivity2,
                                                           categoriesRight,
                                                           (categoriesLeft <> 0),
                                                           prevCompanyNameRight,
                                                           NormalizeMessageClass(
                                                               tmpRowRight(columnIndexes.Item("MessageClass"))),
                                                           IIf(((tmpRowRight(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1))
                                                LeftBiggerElapsed += (Environment.TickCount - biggerStart)
                                            Else
                                                Throw New Exception("MAPIUtils Is Nothing")
                                            End If
                                        End If
                                        Dim rightGetRowStart As Integer = Environment.TickCount

                                        GetRowRight(tmpTableRight, tmpRowRight)
                                        GetRowRightElapsed += (Environment.TickCount - rightGetRowStart)
                                        Exit For
                                    Else
                                        ' Left value not greater: the left row goes to RightBigger
                                        ' unless direction is 2, then only the left cursor moves.
                                        If SyncDirection <> 2 Then
                                            If ((MAPIUtils) IsNot Nothing) Then
                                                SetCompanyName(leftItemType, tmpRowLeft(columnIndexes.Item("CompanyName")),
                                                               System.String.Empty, prevCompanyNameLeft,
                                                               prevCompanyNameRight)

                                                NormalizeValues(Sensitivity1, tmpRowLeft(columnIndexes.Item("Sensitivity")),
                                                                tmpRowLeft(columnIndexes.Item("Subject")))

                                                Dim biggerStart As Integer = Environment.TickCount

                                                RightBigger(StoreGUID,
                                                            MAPIUtils.HrArrayToString(
                                                                tmpRowLeft(columnIndexes.Item("EntryID"))),
                                                            NormalizeDate(
                                                                tmpRowLeft(columnIndexes.Item("LastModificationTime"))),
                                                            tmpRowLeft(columnIndexes.Item("Subject")),
                                                            FolderID,
                                                            RdoFolderLeft.EntryID,
                                                            RdoFolderRight.EntryID, Sensitivity1,
                                                            categoriesLeft,
                                                            (categoriesLeft <> 0),
                                                            prevCompanyNameLeft,
                                                            NormalizeMessageClass(
                                                                tmpRowLeft(columnIndexes.Item("MessageClass"))),
                                                            IIf(((tmpRowLeft(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1))
                                                RightBiggerElapsed += (Environment.TickCount - biggerStart)
                                            Else
                                                Throw New Exception("MAPIUtils Is Nothing")
                                            End If
                                        End If
                                        Dim leftGetRowStart As Integer = Environment.TickCount

                                        GetRowLeft(tmpTableLeft, tmpRowLeft)
                                        GetRowLeftElapsed += (Environment.TickCount - leftGetRowStart)

                                        Exit For
                                    End If

                                End If
                            Else
                                ' Values of different types that the MAPIENOTFOUND rules did not
                                ' reconcile have no ordering, so both rows are skipped without
                                ' being recorded on either side.
                                Dim leftGetRowStart As Integer = Environment.TickCount

                                GetRowLeft(tmpTableLeft, tmpRowLeft)
                                GetRowLeftElapsed += (Environment.TickCount - leftGetRowStart)

                                Dim rightGetRowStart As Integer = Environment.TickCount

                                GetRowRight(tmpTableRight, tmpRowRight)
                                GetRowRightElapsed += (Environment.TickCount - rightGetRowStart)

                                Exit For
                            End If
                        End If


                        ' Polled after each compared column, as well as after each row pair, so a
                        ' cancel request takes effect in the middle of a row comparison.
                        If worker.CancellationPending Then
                            e.Cancel = True
                            Return False
                        End If
                    Next

                    If worker.CancellationPending Then
                        e.Cancel = True
                        Return False
                    End If
                    'Here is a slight delay for keeping CPU loading below a certain threshold.
                    System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                End While
                ' The timing totals are written only after a main walk that ran to its end; an
                ' early return for cancellation skips them.
                FTSyncCommon.PerformanceOutput("Big while took " & (Environment.TickCount - BigWhile).ToString() &
                                                    " ms to complete.")

                FTSyncCommon.PerformanceOutput("GetRowLeft took " & GetRowLeftElapsed.ToString() & " ms to complete")
                FTSyncCommon.PerformanceOutput("GetRowRight took " & GetRowRightElapsed.ToString() & " ms to complete")
                FTSyncCommon.PerformanceOutput("EqualItems took " & EqualsItemsElapsed.ToString() &
                                                    " ms to complete.")
                FTSyncCommon.PerformanceOutput("LeftBigger took " & LeftBiggerElapsed.ToString() &
                                                    " ms to complete.")
                FTSyncCommon.PerformanceOutput("RightBigger took " & RightBiggerElapsed.ToString() &
                                                    " ms to complete.")

                If (worker.CancellationPending) Then
                    e.Cancel = True
                    Return False
                End If

                ' At most one table still has rows here. Not applies to the Is test before And
                ' joins the two conditions. Leftover left rows have nothing left to pair with and
                ' go to RightBigger unless direction is 2; leftover right rows go to LeftBigger
                ' unless direction is 1. These loops neither sleep nor add to the timing totals.
                If Not tmpRowLeft Is Nothing And tmpRowRight Is Nothing Then
                    'add the contacts from Left to the newitemcollection
                    While Not tmpRowLeft Is Nothing
                        AllItemsCount += 1

                        If SyncDirection <> 2 Then
                            If MAPIUtils IsNot Nothing Then
                                SetCompanyName(leftItemType, tmpRowLeft(columnIndexes.Item("CompanyName")), "",
                                               prevCompanyNameLeft, prevCompanyNameRight)
                                NormalizeValues(Sensitivity1, tmpRowLeft(columnIndexes.Item("Sensitivity")),
                                                tmpRowLeft(columnIndexes.Item("Subject")))
                                RightBigger(StoreGUID,
                                            MAPIUtils.HrArrayToString(tmpRowLeft(columnIndexes.Item("EntryID"))),
                                            NormalizeDate(tmpRowLeft(columnIndexes.Item("LastModificationTime"))),
                                            tmpRowLeft(columnIndexes.Item("Subject")), FolderID,
                                            RdoFolderLeft.EntryID, RdoFolderRight.EntryID, Sensitivity1, categoriesLeft,
                                            (categoriesLeft <> 0), prevCompanyNameLeft,
                                            NormalizeMessageClass(tmpRowLeft(columnIndexes.Item("MessageClass"))),
                                            IIf(((tmpRowLeft(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1))
                            Else
                                Throw New Exception("MAPIUtils Is Nothing")
                            End If
                        End If
                        GetRowLeft(tmpTableLeft, tmpRowLeft)
                        If (worker.CancellationPending) Then
                            e.Cancel = True
                            Return False
                        End If
                    End While
                ElseIf tmpRowLeft Is Nothing And Not tmpRowRight Is Nothing Then
                    'add the contacts from Right to the newitemcollection
                    While (Not tmpRowRight Is Nothing)
                        AllItemsCount += 1

                        ' Even when direction 1 suppresses recording, the loop still reads every
                        ' remaining right row, so the table is drained before the method ends.
                        If (SyncDirection <> 1) Then
                            If MAPIUtils IsNot Nothing Then
                                SetCompanyName(leftItemType, "",
                                               tmpRowRight(columnIndexes.Item("CompanyName")), prevCompanyNameLeft,
                                               prevCompanyNameRight)
                                NormalizeValues(Sensitivity2, tmpRowRight(columnIndexes.Item("Sensitivity")),
                                                tmpRowRight(columnIndexes.Item("Subject")))
                                LeftBigger(StoreGUID,
                                           MAPIUtils.HrArrayToString(tmpRowRight(columnIndexes.Item("EntryID"))),
                                           NormalizeDate(tmpRowRight(columnIndexes.Item("LastModificationTime"))),
                                           tmpRowRight(columnIndexes.Item("Subject")), FolderID, RdoFolderLeft.EntryID,
                                           RdoFolderRight.EntryID, Sensitivity2, categoriesRight,
                                           (categoriesLeft <> 0), prevCompanyNameRight,
                                           NormalizeMessageClass(tmpRowRight(columnIndexes.Item("MessageClass"))),
                                           IIf(((tmpRowRight(columnIndexes.Item("UnRead")) And 1) = 1), 0, 1))
                            Else
                                Throw New Exception("MAPIUtils Is Nothing")
                            End If
                        End If

                        GetRowRight(tmpTableRight, tmpRowRight)
                        If (worker.CancellationPending) Then
                            e.Cancel = True
                            Return False
                        End If
                    End While
                End If
            Catch ex As Exception
                ' -2147221235 is the HRESULT this method maps to FTDiskSpaceException. That one
                ' error propagates to the caller after the Finally block runs, while every other
                ' error is logged and the method returns True.
                If (Marshal.GetHRForException(ex) = -2147221235) Then
                    Throw New FTDiskSpaceException(LogTexts.Errors_ChangesSearchDiskSpace, ex)
                Else
                    Dim folderName As String = String.Empty
                    ' Reading the name is itself a COM call that can fail. Its failure is
                    ' swallowed, so the original error is still logged, just without the folder
                    ' name.
                    Try
                        folderName = RdoFolderLeft.Name
                    Catch
                    End Try
                    If String.IsNullOrEmpty(folderName) Then
                        FTLog.Error(ex.Message)
                    Else
                        FTLog.Error(ex.Message & String.Format(" (Folder: {0}).", folderName))
                    End If
                End If
            Finally
                Dim MethodStart As Integer = Environment.TickCount

                ' Rows, tables and the MAPIUtils instance are released explicitly. A full
                ' collection with WaitForPendingFinalizers then follows unless FTSyncCommon.NoGC
                ' is set, so finalizers of released wrappers run before the method returns.
                FTSyncCommon.ReleaseComObject(tmpRowLeft)
                FTSyncCommon.ReleaseComObject(tmpRowRight)
                FTSyncCommon.ReleaseComObject(tmpTableLeft)
                FTSyncCommon.ReleaseComObject(tmpTableRight)
                FTSyncCommon.ReleaseComObject(MAPIUtils)

                tmpRowLeft = Nothing
                tmpRowRight = Nothing
                SortOrders = Nothing
                SortCriterias = Nothing
                Columns = Nothing
                tmpTableLeft = Nothing
                tmpTableRight = Nothing
                MAPIUtils = Nothing
                categoriesLeft = Nothing
                categoriesRight = Nothing

                Try
                    If Not FTSyncCommon.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try

            ' Reached after normal completion and after a logged error; the early returns inside
            ' Try also run the Finally block first.
            Return True
        End Function

        ''' <summary>
        ''' Copies every hidden item with message class IPM.Microsoft.FolderDesign.FormsDescription
        ''' from sourceFolder into the hidden items of targetFolder, unless one there has an equal
        ''' Fields(805371934) value. Each source form is counted in the statistics whether or not it
        ''' is copied, under LeftStoreGUID even when copying right to left. Returns False on
        ''' cancellation or on an error outside a single copy.
        ''' </summary>
        Private Function SyncCustomForms(ByRef sourceFolder As Redemption.RDOFolder, ByRef targetFolder As Redemption.RDOFolder,
                                         ByVal LeftStoreGUID As Guid, ByVal worker As BackgroundWorker,
                                         ByVal e As DoWorkEventArgs) As Boolean
            ' Loop variables are declared outside the loops so the Finally block can release the
            ' last form each one pointed to.
            Dim sourceForm As Redemption.RDOMail = Nothing
            Dim targetForm As Redemption.RDOMail = Nothing
            ' Forms to copy, keyed by source EntryID; the Contains guard means a form seen twice
            ' in the scan is queued once.
            Dim TempCustomFormCol As Collection = New Collection
            Dim TmpNewItem As Redemption.RDOMail

            Try
                'Loop At Collection Hidden Items To Find the Custom Forms
                For Each sourceForm In sourceFolder.HiddenItems
                    ' String.Equals here is ordinal and case-sensitive, so only that exact message
                    ' class counts as a form description.
                    If sourceForm.MessageClass.Equals("IPM.Microsoft.FolderDesign.FormsDescription") Then
                        ' There Is a Custom Form
                        Dim bIs_It_There As Boolean

                        FTStatistics.Totals.TotalCustomFormsCount += 1
                        ' The per-store counter is increased on the object that FTStatistics.Store
                        ' returns for LeftStoreGUID.
                        Dim storeStats As Stats.StatItem = FTStatistics.Store(LeftStoreGUID)
                        storeStats.TotalCustomFormsCount += 1
                        ' Check IF is the Custom Form is in the other Store by compering the DescriptionField
                        bIs_It_There = False
                        ' Each source form scans the target's hidden items until a form with the
                        ' same Fields(805371934) value turns up, so the cost grows with the
                        ' product of both counts.
                        For Each targetForm In targetFolder.HiddenItems
                            If targetForm.MessageClass.Equals("IPM.Microsoft.FolderDesign.FormsDescription") Then
                                If sourceForm.Fields(805371934).Equals(
                                    targetForm.Fields(805371934)) Then
                                    ' That Means Is it in the Destination Folder, Then you Don't Have to Copy it.
                                    bIs_It_There = True
                                    Exit For
                                End If
                            End If
                        Next
                        If bIs_It_There = False Then
                            ' The  forms folder does not contain the CustomForms
                            'Copy the Custom Form into the  Forms Collection BUT only one time.
                            If TempCustomFormCol.Contains(sourceForm.EntryID) = False Then
                                TempCustomFormCol.Add(sourceForm, sourceForm.EntryID)
                            End If
                        End If
                        ' Clearing the loop variable drops this reference to the form;
                        ' TempCustomFormCol still holds the forms queued for copying.
                        sourceForm = Nothing
                    End If
                    If worker.CancellationPending Then
                        e.Cancel = True
                        Return False
                    End If
                Next
                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If

                ' Copies run after the scan, so every source form was compared with the target as
                ' it stood before any copy was made.
                For Each sourceForm In TempCustomFormCol
                    TmpNewItem = Nothing
                    Try
                        ' A new hidden item is created, given the form-description message class,
                        ' filled by CopyTo from the source form and saved. A failure on one form
                        ' is logged and the loop moves on to the next.
                        TmpNewItem = targetFolder.HiddenItems.Add("IPM.Note")

                        TmpNewItem.MessageClass = "IPM.Microsoft.FolderDesign.FormsDescription"
                        sourceForm.CopyTo(TmpNewItem)
                        TmpNewItem.Save()
                        ' Cancellation after a saved copy returns False through the inner and
                        ' outer Finally blocks, which release the new item and the loop variables.
                        If worker.CancellationPending Then
                            e.Cancel = True
                            Return False
                        End If
                    Catch ex As Exception
                        FTLog.Error(ex.Message)
                    Finally
                        FTSyncCommon.ReleaseComObject(TmpNewItem)
                        TmpNewItem = Nothing
                    End Try
                Next
            Catch ex As Exception
                ' Errors while enumerating either folder's hidden items end the method with False,
                ' which makes SyncOutlookFolders return False too.
                FTLog.Error(ex.Message)
                Return False
            Finally
                FTSyncCommon.ReleaseComObject(sourceForm)
                FTSyncCommon.ReleaseComObject(targetForm)
                sourceForm = Nothing
                targetForm = Nothing
                TempCustomFormCol = Nothing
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
        ''' For item types 2 and 7 the two row values are converted to String into the ByRef
        ''' outputs. A column holding the integer MAPIENOTFOUND converts to its decimal text, which
        ''' equals Consts.MAPIENOTFOUND.ToString() and so becomes "". Other types leave both outputs
        ''' unchanged. Failures are rethrown as a plain Exception carrying only the message.
        ''' </summary>
        Private Sub SetCompanyName(DefaultItemType As Long,
                                   ByVal RowLeft As Object,
                                   ByVal RowRight As Object,
                                   ByRef tmpCompanyNameLeft As String, _
                                   ByRef tmpCompanyNameRight As String)
            'get company name for Contacts and Notes
            Try
                If (DefaultItemType = 2 Or DefaultItemType = 7) Then
                    tmpCompanyNameLeft = RowLeft
                    If (tmpCompanyNameLeft = Consts.MAPIENOTFOUND.ToString()) Then tmpCompanyNameLeft = ""
                    tmpCompanyNameRight = RowRight
                    If (tmpCompanyNameRight = Consts.MAPIENOTFOUND.ToString()) Then tmpCompanyNameRight = ""
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Copies the row sensitivity into Sensitivity, turning MAPIENOTFOUND into 0, and replaces
        ''' a Subject that came back as an Integer with String.Empty. Any failure, such as a value
        ''' that cannot convert to Long, is rethrown as a plain Exception carrying only the message.
        ''' </summary>
        Private Sub NormalizeValues(ByRef Sensitivity As Long,
                                    ByRef tempRowSensitivity As Long, ByRef Subject As Object)
            'Check NOT NULL
            Try
                Sensitivity = tempRowSensitivity
                If Sensitivity = Consts.MAPIENOTFOUND Then Sensitivity = 0
                If (TypeName(Subject) = "Integer") Then
                    Subject = String.Empty
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Returns the value when TypeName reports Date. Anything else, such as an integer
        ''' MAPIENOTFOUND, becomes 1 January 4501, the same sentinel the walk treats as equal to
        ''' MAPIENOTFOUND. Because callers compare these dates with greater-than against stored
        ''' times, a missing time on a row compares as later than any stored time before that year.
        ''' </summary>
        Private Function NormalizeDate(ByRef myDate As Object) As Date
            Try
                If (TypeName(myDate) = "Date") Then
                    Return myDate
                Else
                    Return New Date(4501, 1, 1)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Non-string values become "", so callers get a String on every path; errors are logged,
        ''' not thrown.
        ''' </summary>
        Private Function NormalizeMessageClass(ByVal MessageClass As Object) As String
            Try
                If TypeName(MessageClass) = "String" Then
                    Return MessageClass
                End If
                Return ""
            Catch ex As Exception
                FTLog.Error(ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Finds the tblFolders row for this pair of entry IDs under SyncID, marks it Active and
        ''' returns its ID; otherwise it inserts a new active row and returns last_insert_rowid().
        ''' rtn starts at 0 and is -1 after a lookup miss, so an error logged partway returns 0 or
        ''' -1.
        ''' </summary>
        Private Function UpdateTblFolder(ByVal EntryIDLeft As String, ByVal EntryIDRight As String,
                                         ByVal SyncID As Long) As Long
            Dim rtn As Long = 0
            Try
                ' The connection comes from FTDbProvider and is disposed by Using cnt once both
                ' commands finish.
                Dim cnt As SQLite.SQLiteConnection = FTDbProvider.GetSQLConnection()

                Using cnt
                    Using cmd As SQLite.SQLiteCommand = cnt.CreateCommand()
                        Dim rd As SQLite.SQLiteDataReader
                        cnt.Open()
                        'Try first to find the folder name or EntryID1
                        'in the ParentsTable and get the ID the corresponds to it

                        cmd.CommandText = "SELECT ID FROM tblFolders " & _
                                          "WHERE " & _
                                          "EntryID1 = @EntryID1" & _
                                          " AND EntryID2 = @EntryID2" & _
                                          " AND SyncID = " & SyncID
                        ' The entry IDs are bound as parameters, while SyncID, a Long, is
                        ' concatenated as digits. The same two parameters stay on cmd and are
                        ' reused by the INSERT below.
                        cmd.Parameters.AddWithValue("@EntryID1", EntryIDLeft)
                        cmd.Parameters.AddWithValue("@EntryID2", EntryIDRight)
                        rd = cmd.ExecuteReader

                        Using rd
                            ' Only the first matching row is used; if several rows match the pair,
                            ' whichever the reader returns first wins.
                            If rd.Read Then
                                rtn = rd.GetInt64(0)
                            Else
                                rtn = -1
                            End If
                        End Using
                        ' An existing pair is only reactivated, since its entry IDs and SyncID
                        ' already match.
                        If rtn >= 0 Then
                            With cmd
                                .CommandText = "UPDATE tblFolders SET Active = " & 1 & _
                                               " WHERE ID = " & rtn
                                .ExecuteNonQuery()
                            End With
                        Else
                            With cmd
                                .CommandText = "INSERT INTO tblFolders (EntryID1, EntryID2, SyncID, Active)" & _
                                               " VALUES(@EntryID1, @EntryID2, '" & SyncID & "', '" & 1 & "')"
                                .ExecuteNonQuery()
                                ' last_insert_rowid() is per connection, so it must run on this
                                ' same open connection right after the INSERT to return the new
                                ' row's ID.
                                .CommandText = "SELECT last_insert_rowid();"
                                rd = cmd.ExecuteReader
                                Using rd
                                    If rd.Read Then
                                        rtn = rd.GetInt64(0)
                                    End If
                                End Using
                            End With
                        End If
                    End Using
                End Using
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
            Return rtn
        End Function

        ''' <summary>
        ''' Finds items recorded in tblItems for FolderID whose EntryID on this side is no longer in
        ''' Folder (sideNumber 1 reads EntryID1, any other value EntryID2). Each one becomes a
        ''' ClassItemDelete in delCollection. Both lists are sorted and walked in step. The folder
        ''' is read without the item filter, so only removed items, not filtered-out ones, count as
        ''' deleted. Returns False only on cancellation; other errors are logged and it returns
        ''' True.
        ''' </summary>
        Private Function SearchDeletes(ByRef Folder As Redemption.RDOFolder,
                                       ByRef delCollection As Collection, _
                                       ByVal sideNumber As Integer, ByVal FolderID As Long,
                                       ByVal StoreID As Guid, ByVal PairFolderEntryID As String, _
                                       ByVal IsExchangeFolder As Boolean,
                                       ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As Boolean
            Dim tempRowEntryID As String
            Dim tempLong As Long
            Dim tempNumMessages As Long
            Dim percent As Double
            ' A single-column layout: only entry IDs are read, using the same tag choice as
            ' DefineFolderType for Exchange and other folders.
            Dim column(0) As Integer
            Dim tmpItem As ClassItemDelete
            Dim tempRow As Array = Nothing
            Dim tmpTable As New Redemption.MAPITable
            Dim MAPIutils As New Redemption.MAPIUtils
            Dim EntryIDList As New List(Of String)
            Dim entryIDEnumerator As IEnumerator(Of String) = Nothing

            tmpItem = Nothing
            column(0) = 268370178
            Try
                If IsExchangeFolder Then
                    column(0) = 1718616322
                End If
                If Not tmpTable Is Nothing Then
                    If Not Folder Is Nothing Then
                        ' The table is taken straight from Folder.Items, without ApplyFilter or
                        ' Sort; the entry IDs are sorted in memory below instead.
                        tmpTable = Folder.Items.MAPITable()
                    Else
                        Throw New Exception("Folder is Nothing")
                    End If

                    tmpTable.Columns = column
                    tmpTable.GoToFirst()
                    ' Reads every row until GetRow returns Nothing, converting each binary entry
                    ' ID with HrArrayToString, the same conversion the compare walk applies before
                    ' it stores or looks up IDs.
                    Do
                        tempRow = tmpTable.GetRow()
                        If Not tempRow Is Nothing Then
                            EntryIDList.Add(MAPIutils.HrArrayToString(tempRow(0)))
                        End If
                    Loop While Not tempRow Is Nothing
                    ' The list is sorted with the default string comparer, then the enumerator is
                    ' advanced once so Current holds the smallest ID. For an empty folder Current
                    ' is Nothing, the merge loop is skipped, and every tblItems row for this
                    ' FolderID becomes a deletion.
                    EntryIDList.Sort()
                    entryIDEnumerator = EntryIDList.GetEnumerator()
                    entryIDEnumerator.MoveNext()
                Else
                    Throw New Exception("tempTable is Nothing")
                End If


                Using cnt As SQLite.SQLiteConnection = FTDbProvider.GetSQLConnection()
                    Using cmd As SQLite.SQLiteCommand = cnt.CreateCommand()
                        Dim rd As SQLite.SQLiteDataReader
                        Dim tempSQL As String
                        cnt.Open()
                        ' ORDER BY 1 sorts by the first selected column. In the row query that is
                        ' this side's entry ID, giving the ascending order the merge needs; in the
                        ' count query it has no effect.
                        tempSQL = " FROM tblItems" & " WHERE " & _
                                  "FolderID = " & FolderID & " ORDER BY 1 ASC"
                        ' The count is read first and, when it is positive, turned into percent as
                        ' 10 divided by it.
                        cmd.CommandText = "SELECT Count(EntryID1)" & tempSQL
                        rd = cmd.ExecuteReader()
                        Using rd
                            With rd
                                .Read()
                                If .HasRows Then
                                    tempNumMessages = .GetInt32(0)
                                End If
                            End With
                        End Using
                        If (worker.CancellationPending) Then
                            e.Cancel = True
                            Return False
                        End If
                        ' Column 0 is this side's entry ID, column 1 a subject and column 2 the
                        ' pair's entry ID: side 1 reads EntryID1, Subject2 and EntryID2, and any
                        ' other side reads EntryID2, Subject1 and EntryID1.
                        If sideNumber = 1 Then
                            cmd.CommandText = "SELECT EntryID1, Subject2, EntryID2 " & tempSQL
                        Else
                            cmd.CommandText = "SELECT EntryID2, Subject1, EntryID1 " & tempSQL
                        End If

                        rd = cmd.ExecuteReader
                        Using rd
                            ' hasRow tracks whether the reader currently sits on a row; each Read
                            ' moves it forward and returns False past the last row.
                            Dim hasRow As Boolean = rd.Read()
                            tempLong = tempNumMessages
                            If tempLong > 0 Then
                                percent = 10 / tempLong
                            End If
                            With rd
                                ' Merges the sorted folder IDs with the sorted stored IDs.
                                ' Example: folder [A, C], stored [A, B, C]. A matches and both
                                ' advance; C is greater than B, so B is recorded as deleted and
                                ' only the reader advances; C then matches. A folder ID smaller
                                ' than the stored one belongs to an item not yet in tblItems and
                                ' is passed over.
                                While Not entryIDEnumerator.Current Is Nothing And hasRow
                                    tempRowEntryID = .GetString(0)
                                    Select Case entryIDEnumerator.Current
                                        Case tempRowEntryID
                                            entryIDEnumerator.MoveNext()
                                            hasRow = .Read()
                                        Case Is > tempRowEntryID
                                            If delCollection IsNot Nothing Then
                                                ' Each deletion records both entry IDs, the folder
                                                ' pair and the store, and carries the current
                                                ' FilterHash.
                                                tmpItem = New ClassItemDelete(FilterHash)

                                                tmpItem.DeletedItemEntryID = tempRowEntryID
                                                tmpItem.PairItemEntryID = .GetString(2)
                                                tmpItem.Subject = FTDbProvider.GetString(.GetValue(1))
                                                tmpItem.FolderID = FolderID
                                                tmpItem.FolderEntryID = Folder.EntryID
                                                tmpItem.PairFolderEntryID = PairFolderEntryID
                                                tmpItem.StoreGUID = StoreID
                                                Try
                                                    ' Keyed by the pair's entry ID, so a pair item is
                                                    ' queued for deletion once even when several stored
                                                    ' rows point at it; a failing Add is swallowed.
                                                    If Not delCollection.Contains(.GetString(2)) Then
                                                        delCollection.Add(tmpItem, .GetString(2))
                                                    End If
                                                Catch
                                                End Try
                                                tmpItem = Nothing
                                            Else
                                                Throw New Exception("delCollection Is Nothing")
                                            End If
                                            hasRow = .Read()
                                        Case Else
                                            entryIDEnumerator.MoveNext()
                                    End Select
                                    ' The throttling delay runs on every merge step, including
                                    ' steps that only skip a folder ID.
                                    System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                                    If (worker.CancellationPending) Then
                                        e.Cancel = True
                                        Return False
                                    End If
                                End While
                                If (worker.CancellationPending) Then
                                    e.Cancel = True
                                    Return False
                                End If
                                ' Once the folder IDs run out, every remaining stored row has no
                                ' item in the folder and is recorded as deleted. Here an Add
                                ' failure is not swallowed locally: it reaches the outer Catch, is
                                ' logged, and the method still returns True, keeping the deletions
                                ' already added.
                                If entryIDEnumerator.Current Is Nothing And hasRow Then
                                    While hasRow
                                        If delCollection IsNot Nothing Then
                                            tempRowEntryID = .GetString(0)

                                            tmpItem = New ClassItemDelete(FilterHash)
                                            tmpItem.DeletedItemEntryID = tempRowEntryID
                                            tmpItem.Subject = FTDbProvider.GetString(.GetValue(1))
                                            tmpItem.PairItemEntryID = .GetString(2)
                                            tmpItem.FolderID = FolderID
                                            tmpItem.FolderEntryID = Folder.EntryID
                                            tmpItem.PairFolderEntryID = PairFolderEntryID
                                            tmpItem.StoreGUID = StoreID
                                            If Not delCollection.Contains(.GetString(2)) Then
                                                delCollection.Add(tmpItem, .GetString(2))
                                            End If
                                            tmpItem = Nothing
                                        Else
                                            Throw New Exception("delCollection Is Nothing")
                                        End If
                                        hasRow = .Read()

                                        System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                                        If (worker.CancellationPending) Then
                                            e.Cancel = True
                                            Return False
                                        End If
                                    End While
                                End If
                            End With
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                FTLog.Error(ex.Message, Erl)

            Finally
                ' Releases the COM objects and disposes the enumerator whether the method
                ' finished, was cancelled or caught an error.
                FTSyncCommon.ReleaseComObject(tmpItem)
                FTSyncCommon.ReleaseComObject(tmpTable)
                FTSyncCommon.ReleaseComObject(tempRow)
                FTSyncCommon.ReleaseComObject(MAPIutils)

                tmpItem = Nothing
                tmpTable = Nothing
                column = Nothing
                tempRow = Nothing
                MAPIutils = Nothing
                If entryIDEnumerator IsNot Nothing Then entryIDEnumerator.Dispose()
                EntryIDList.Clear()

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
        ''' Fetches the next row of the left table into the ByRef variable, which becomes Nothing at
        ''' the end of the table and so ends the walk loops. Errors are rethrown as a plain
        ''' Exception with only the message, so the HRESULT check in SyncOutlookFolders sees the new
        ''' exception's HRESULT rather than the COM one.
        ''' </summary>
        Private Sub GetRowLeft(ByRef tempTableLeft As Redemption.MAPITable,
                               ByRef tempRowLeft As Array)
            Try
                If Not tempTableLeft Is Nothing Then
                    tempRowLeft = tempTableLeft.GetRow
                Else
                    Throw New Exception("tempTableLeft Is Nothing")
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Right-side twin of GetRowLeft, with the same end-of-table and error behaviour.
        ''' </summary>
        Private Sub GetRowRight(ByRef tempTableRight As Redemption.MAPITable,
                                ByRef tempRowRight As Array)
            Try
                If Not tempTableRight Is Nothing Then
                    tempRowRight = tempTableRight.GetRow
                Else
                    Throw (New Exception("tempTableRight Is Nothing"))
                End If
            Catch ex As Exception
                Throw (New Exception(ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Builds, for one folder's default item type, the property tags to fetch, the sort tags
        ''' and sort orders, all ReDim'd through ByRef so the caller's arrays are replaced, plus a
        ''' name-to-position map. Positions 0, 1 and 2 are always EntryID, LastModificationTime and
        ''' Subject; comparison columns follow from 3, and each layout ends with at least six
        ''' columns the walk never compares. A type outside 0 to 6 matches no Case, leaving the
        ''' arrays as passed and the map with those three names only.
        ''' </summary>
        Private Function DefineFolderType(ByRef Folder As Redemption.RDOFolder,
                                          ByRef Columns() As Integer, ByRef SortCriterias() As Integer,
                                          ByRef SortOrders() As Boolean,
                                          ByVal IsExchangeFolder As Boolean) As Dictionary(Of String, Integer)
            Dim ColumnIterator As Short = -1
            Dim columnIndexes As New Dictionary(Of String, Integer)
            columnIndexes.Add("EntryID", 0)
            columnIndexes.Add("LastModificationTime", 1)
            columnIndexes.Add("Subject", 2)
            '*****************
            '*Specific settings
            '******************
            Dim columnEntryId As Integer = 268370178

            Try
                ' The entry ID tag differs for Exchange folders, matching the choice made in
                ' SearchDeletes.
                If (IsExchangeFolder) Then columnEntryId = 1718616322

                Select Case Folder.DefaultItemType

                    ' Type 1: Columns(10) gives 11 columns and SortCriterias(4) five sort keys,
                    ' the subject tag followed by the columns at positions 3 to 6. Named
                    ' properties come from GetIDsFromNames with a property set GUID and an ID,
                    ' ORed with a type value.
                    Case 1
                        ReDim Columns(10)
                        ReDim SortCriterias(4)
                        Columns(columnIndexes.Item("EntryID")) = columnEntryId
                        Columns(columnIndexes.Item("LastModificationTime")) = 805830720
                        Columns(columnIndexes.Item("Subject")) = 236781599
                        SortCriterias(0) = 236781599
                        If Not Folder Is Nothing Then
                            ' ColumnIterator tracks the next free position.
                            ' SortCriterias(ColumnIterator - 2) puts column 3 in sort slot 1,
                            ' column 4 in slot 2 and so on, since slot 0 already holds the subject
                            ' tag.
                            ColumnIterator = 3
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}",
                                                                             (33293)) Or 64
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}",
                                                                             (33294)) Or 64
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            columnIndexes.Add("CompanyName", ColumnIterator)
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}",
                                                                             (33303)) Or 3
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            columnIndexes.Add("Sensitivity", ColumnIterator)
                            Columns(ColumnIterator) = 3538947
                            SortCriterias(ColumnIterator - 2) = 3538947
                            ColumnIterator += 1

                            columnIndexes.Add("Status", ColumnIterator)
                            Columns(ColumnIterator) = 268304387
                            ColumnIterator += 1

                            columnIndexes.Add("FilterDate", ColumnIterator)
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}",
                                                                             (33334)) Or 64
                            ColumnIterator += 1

                            columnIndexes.Add("MessageClass", ColumnIterator)
                            Columns(ColumnIterator) = 1703966
                            ColumnIterator += 1

                            columnIndexes.Add("UnRead", ColumnIterator)
                            Columns(ColumnIterator) = 235339779
                        Else
                            Throw New Exception("oTempItem Is Nothing")
                        End If
                        ' ReDim leaves all five sort orders False, one for each of the five sort
                        ' keys.
                        ReDim SortOrders(4)

                    ' Type 2 compares the subject and the address and phone columns, and sorts on
                    ' a different set for Exchange. Without Exchange, slots 1 to 7 take positions
                    ' 3 to 9 and slot 8 Sensitivity. With Exchange, SortCriterias(5) holds the
                    ' subject tag, position 3, Email1Address, BusinessTelephoneNumber,
                    ' MobileTelephoneNumber and Sensitivity, placed with the offsets 4, 5 and 6.
                    Case 2
                        ReDim Columns(15)
                        If (IsExchangeFolder) Then
                            ReDim SortCriterias(5)
                        Else
                            ReDim SortCriterias(8)
                        End If

                        Columns(columnIndexes.Item("EntryID")) = columnEntryId
                        Columns(columnIndexes.Item("LastModificationTime")) = 805830720
                        Columns(columnIndexes.Item("Subject")) = 805371934
                        SortCriterias(0) = 236781599

                        ColumnIterator = 3
                        Columns(ColumnIterator) = 974520350
                        SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                        ColumnIterator += 1

                        If Not Folder Is Nothing Then
                            columnIndexes.Add("Email1Address", ColumnIterator)
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}",
                                                                           (32899)) Or 30
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1
                        Else
                            Throw New Exception("oTempItem Is Nothing")
                        End If

                        columnIndexes.Add("Email2Address", ColumnIterator)
                        Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}",
                                                                       (32915)) Or 30
                        If (Not IsExchangeFolder) Then _
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                        ColumnIterator += 1

                        columnIndexes.Add("Email3Address", ColumnIterator)
                        Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}",
                                                                       (32931)) Or 30
                        If (Not IsExchangeFolder) Then
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                        End If
                        ColumnIterator += 1

                        columnIndexes.Add("BusinessTelephoneNumber", ColumnIterator)
                        Columns(ColumnIterator) = 973602846
                        If (Not IsExchangeFolder) Then
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                        Else
                            SortCriterias(ColumnIterator - 4) = Columns(ColumnIterator)
                        End If
                        ColumnIterator += 1

                        columnIndexes.Add("Home2TelephoneNumber", ColumnIterator)
                        Columns(ColumnIterator) = 973668382
                        If (Not IsExchangeFolder) Then
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                        End If
                        ColumnIterator += 1

                        columnIndexes.Add("MobileTelephoneNumber", ColumnIterator)
                        Columns(ColumnIterator) = 974913566
                        If (Not IsExchangeFolder) Then
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                        Else
                            SortCriterias(ColumnIterator - 5) = Columns(ColumnIterator)
                        End If
                        ColumnIterator += 1


                        ' CompanyName reuses the tag already fetched at position 3, here at
                        ' position 10 among the trailing columns that are not compared.
                        columnIndexes.Add("CompanyName", ColumnIterator)
                        Columns(ColumnIterator) = 974520350
                        ColumnIterator += 1

                        columnIndexes.Add("Sensitivity", ColumnIterator)
                        Columns(ColumnIterator) = 3538947
                        If (Not IsExchangeFolder) Then
                            SortCriterias(ColumnIterator - 3) = 3538947
                        Else
                            SortCriterias(ColumnIterator - 6) = Columns(ColumnIterator)
                        End If
                        ColumnIterator += 1

                        columnIndexes.Add("Status", ColumnIterator)
                        Columns(ColumnIterator) = 268304387
                        ColumnIterator += 1

                        columnIndexes.Add("FilterDate", ColumnIterator)
                        Columns(ColumnIterator) = 805830720
                        ColumnIterator += 1

                        columnIndexes.Add("MessageClass", ColumnIterator)
                        Columns(ColumnIterator) = 1703966
                        ColumnIterator += 1

                        columnIndexes.Add("UnRead", ColumnIterator)
                        Columns(ColumnIterator) = 235339779

                        ReDim SortOrders(3)

                    ' Type 3 follows the type 1 pattern with three named properties from its own
                    ' property set. CompanyName points at position 5, the last of them, rather
                    ' than at a column of its own, and Status is fetched with the same named
                    ' property as position 5.
                    Case 3
                        ReDim Columns(10)
                        ReDim SortCriterias(4)

                        Columns(columnIndexes.Item("EntryID")) = columnEntryId
                        Columns(columnIndexes.Item("LastModificationTime")) = 805830720
                        Columns(columnIndexes.Item("Subject")) = 236781599
                        SortCriterias(0) = 236781599

                        If Not Folder Is Nothing Then
                            ColumnIterator = 3
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}",
                                                                             (33029)) Or 64
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}",
                                                                             (33028)) Or 64
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}",
                                                                             (33025)) Or 3
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            columnIndexes.Add("CompanyName", ColumnIterator - 1)

                            columnIndexes.Add("Sensitivity", ColumnIterator)
                            Columns(ColumnIterator) = 3538947
                            SortCriterias(ColumnIterator - 2) = 3538947
                            ColumnIterator += 1

                            columnIndexes.Add("Status", ColumnIterator)
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}",
                                                                             (33025)) Or 3
                            ColumnIterator += 1

                            columnIndexes.Add("FilterDate", ColumnIterator)
                            Columns(ColumnIterator) = 805830720
                            ColumnIterator += 1

                            columnIndexes.Add("MessageClass", ColumnIterator)
                            Columns(ColumnIterator) = 1703966
                            ColumnIterator += 1

                            columnIndexes.Add("UnRead", ColumnIterator)
                            Columns(ColumnIterator) = 235339779
                        Else
                            Throw New Exception("oTempItem Is Nothing")
                        End If
                        ReDim SortOrders(4)


                    ' Type 4 has the same shape as type 3; its FilterDate column repeats the named
                    ' property at position 3.
                    Case 4
                        ReDim Columns(10)
                        ReDim SortCriterias(4)
                        Columns(columnIndexes.Item("EntryID")) = columnEntryId
                        Columns(columnIndexes.Item("LastModificationTime")) = 805830720
                        Columns(columnIndexes.Item("Subject")) = 236781599
                        SortCriterias(0) = 236781599
                        If Not Folder Is Nothing Then
                            ColumnIterator = 3

                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}",
                                                                             (34566)) Or 64
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}",
                                                                             (34568)) Or 64
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}",
                                                                             (34560)) Or 30
                            SortCriterias(ColumnIterator - 2) = Columns(ColumnIterator)
                            ColumnIterator += 1

                            columnIndexes.Add("CompanyName", ColumnIterator - 1)
                            columnIndexes.Add("Sensitivity", ColumnIterator)
                            Columns(ColumnIterator) = 3538947
                            SortCriterias(ColumnIterator - 2) = 3538947
                            ColumnIterator += 1

                            columnIndexes.Add("Status", ColumnIterator)
                            Columns(ColumnIterator) = 268304387
                            ColumnIterator += 1

                            columnIndexes.Add("FilterDate", ColumnIterator)
                            Columns(ColumnIterator) = Folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}",
                                                                             (34566)) Or 64
                            ColumnIterator += 1

                            columnIndexes.Add("MessageClass", ColumnIterator)
                            Columns(ColumnIterator) = 1703966
                            ColumnIterator += 1

                            columnIndexes.Add("UnRead", ColumnIterator)
                            Columns(ColumnIterator) = 235339779
                        Else
                            Throw New Exception("oTempItem Is Nothing")
                        End If
                        ReDim SortOrders(4)

                    ' Type 5 uses fixed positions with no ColumnIterator: nine columns, only
                    ' Subject compared, CompanyName at 3 fetching the subject tag again, and a
                    ' two-key sort on 268435486 then Sensitivity, with both orders False.
                    Case 5

                        ReDim Columns(8)
                        ReDim SortCriterias(1)
                        Columns(columnIndexes.Item("EntryID")) = columnEntryId

                        Columns(columnIndexes.Item("LastModificationTime")) = 805830720
                        Columns(columnIndexes.Item("Subject")) = 236781599

                        columnIndexes.Add("CompanyName", 3)
                        Columns(3) = 236781599

                        columnIndexes.Add("Sensitivity", 4)
                        Columns(4) = 3538947

                        columnIndexes.Add("Status", 5)
                        Columns(5) = 268304387

                        columnIndexes.Add("FilterDate", 6)
                        Columns(6) = 805830720

                        columnIndexes.Add("MessageClass", 7)
                        Columns(7) = 1703966

                        columnIndexes.Add("UnRead", 8)
                        Columns(8) = 235339779

                        SortCriterias(0) = 268435486
                        SortCriterias(1) = 3538947 'The Sensitivity Field
                        SortOrders = New Boolean(1) {False, False}
                    ' Types 0 and 6 share one layout: two fixed tags at positions 3 and 4 in both
                    ' comparison and sort, CompanyName pointing at position 4, and a To column at
                    ' 5 that is sorted on but not compared. They differ in the tag at position 4
                    ' and in the FilterDate tag.
                    Case 0

                        ReDim Columns(10)
                        ReDim SortCriterias(4)
                        Columns(columnIndexes.Item("EntryID")) = columnEntryId
                        Columns(columnIndexes.Item("LastModificationTime")) = 805830720
                        Columns(columnIndexes.Item("Subject")) = 236781599
                        SortCriterias(0) = 236781599
                        ColumnIterator = 3

                        Columns(ColumnIterator) = 203358238
                        SortCriterias(ColumnIterator - 2) = 203358238
                        ColumnIterator += 1

                        Columns(ColumnIterator) = 3735616
                        SortCriterias(ColumnIterator - 2) = 3735616
                        ColumnIterator += 1

                        columnIndexes.Add("CompanyName", ColumnIterator - 1)

                        columnIndexes.Add("To", ColumnIterator)
                        Columns(ColumnIterator) = 235143198
                        SortCriterias(ColumnIterator - 2) = 235143198
                        ColumnIterator += 1

                        columnIndexes.Add("Sensitivity", ColumnIterator)
                        Columns(ColumnIterator) = 3538947
                        SortCriterias(ColumnIterator - 2) = 3538947
                        ColumnIterator += 1

                        columnIndexes.Add("Status", ColumnIterator)
                        Columns(ColumnIterator) = 268304387
                        ColumnIterator += 1

                        columnIndexes.Add("FilterDate", ColumnIterator)
                        Columns(ColumnIterator) = 235274304
                        ColumnIterator += 1

                        columnIndexes.Add("MessageClass", ColumnIterator)
                        Columns(ColumnIterator) = 1703966
                        ColumnIterator += 1

                        columnIndexes.Add("UnRead", ColumnIterator)
                        Columns(ColumnIterator) = 235339779

                        ReDim SortOrders(3)


                    Case 6

                        ReDim Columns(10)
                        ReDim SortCriterias(4)
                        Columns(columnIndexes.Item("EntryID")) = columnEntryId
                        Columns(columnIndexes.Item("LastModificationTime")) = 805830720
                        Columns(columnIndexes.Item("Subject")) = 236781599
                        SortCriterias(0) = 236781599
                        ColumnIterator = 3

                        Columns(ColumnIterator) = 203358238
                        SortCriterias(ColumnIterator - 2) = 203358238
                        ColumnIterator += 1

                        Columns(ColumnIterator) = 805765184
                        SortCriterias(ColumnIterator - 2) = 805765184
                        ColumnIterator += 1

                        columnIndexes.Add("CompanyName", ColumnIterator - 1)

                        columnIndexes.Add("To", ColumnIterator)
                        Columns(ColumnIterator) = 235143198
                        SortCriterias(ColumnIterator - 2) = 235143198
                        ColumnIterator += 1

                        columnIndexes.Add("Sensitivity", ColumnIterator)
                        Columns(ColumnIterator) = 3538947
                        SortCriterias(ColumnIterator - 2) = 3538947
                        ColumnIterator += 1

                        columnIndexes.Add("Status", ColumnIterator)
                        Columns(ColumnIterator) = 268304387
                        ColumnIterator += 1

                        columnIndexes.Add("FilterDate", ColumnIterator)
                        Columns(ColumnIterator) = 805830720
                        ColumnIterator += 1

                        columnIndexes.Add("MessageClass", ColumnIterator)
                        Columns(ColumnIterator) = 1703966
                        ColumnIterator += 1

                        columnIndexes.Add("UnRead", ColumnIterator)
                        Columns(ColumnIterator) = 235339779

                        ReDim SortOrders(3)
                End Select
            Catch ex As Exception
                ' Any failure, including one from GetIDsFromNames, is rethrown as a plain
                ' Exception with only the message and ends the Try of SyncOutlookFolders.
                Throw (New Exception(ex.Message))
            End Try
            Return columnIndexes
        End Function

        ''' <summary>
        ''' Handles a row pair that is equal on every compared column by looking both entry IDs up
        ''' in tblItems under FolderID. If both are stored, each side is checked for a later
        ''' modification time or a changed UnRead and queued as modified. If only the right is
        ''' stored, the left row is a new item (1); if only the left, the right row is new (2); if
        ''' neither, a ClassPair links the rows as a new pair (3). Errors are logged and give 3.
        ''' </summary>
        Private Function EqualsItems(ByVal StoreGUID As Guid,
                                     ByVal SyncDirection As Short,
                                     ByRef LeftEntryID As String,
                                     ByRef LeftLastModTime As Date,
                                     ByRef RightEntryID As String,
                                     ByRef RightLastModTime As Date,
                                     ByVal LeftSubject As String,
                                     ByVal RightSubject As String,
                                     ByVal FolderID As Long,
                                     ByVal FolderLeftEntryID As String,
                                     ByVal FolderRightEntryID As String,
                                     ByVal SensitivityLeft As Long,
                                     ByVal SensitivityRight As Long,
                                     ByRef CategoriesLeft() As Object,
                                     ByRef CategoriesRight() As Object,
                                     ByVal IfConflict As Boolean,
                                     Optional ByVal LeftCompanyName As String = "",
                                     Optional ByVal RightCompanyName As String = "",
                                     Optional ByVal MessageClassLeft As String = "",
                                     Optional ByVal MessageClassRight As String = "",
                                     Optional ByVal UnReadLeft As Short = 0,
                                     Optional ByVal UnReadRight As Short = 0) As Integer
            Dim HasPairLeft As Boolean = False
            Dim RightEntryID2 As String = ""
            Dim HasPairRight As Boolean = False
            Dim RightSubject1 As String = ""
            Dim LeftCompanyName1 As String = ""
            Dim LeftEntryID1 As String = ""
            Dim LeftSubject1 As String = ""
            Dim rightCompanyName1 As String = ""
            Dim RightLastModTime1 As Date
            Dim LeftLastModTime1 As Date
            Dim UnReadLeft1 As Short
            Dim UnReadRight1 As Short

            Dim tmpItem As ClassItem


            ' GetTempDataLeft searches EntryID1 for the left ID and fills LeftEntryID1,
            ' LeftSubject1, LeftLastModTime1 and LeftCompanyName1 from the stored EntryID2,
            ' Subject2, LastModificationTime1 and CompanyName2; GetTempDataRight does the mirror
            ' for the right ID. The Has flags start False and stay False on a miss.
            Try
                'Find the PairItem At The LeftFolder
                GetTempDataLeft(LeftEntryID, HasPairLeft, LeftEntryID1,
                                LeftSubject1, LeftLastModTime1, FolderID, LeftCompanyName1, UnReadLeft1)

                'Check IF is There
                GetTempDataRight(RightEntryID, HasPairRight, RightEntryID2,
                                 RightSubject1, RightLastModTime1, FolderID, rightCompanyName1, UnReadRight1)

                ' Both stored: the right side counts as modified when its time is later than the
                ' stored LastModificationTime2 or its UnRead differs from the value read by the
                ' left lookup, and the left side is checked the same way. Example: right changed
                ' at 10:00 and left at 11:00, both after their stored times. The right item is
                ' queued first, then the later left item replaces it in AddModifiedLeftItem.
                If (HasPairLeft And HasPairRight) Then
                    If SyncDirection <> 1 Then
                        If (RightLastModTime > RightLastModTime1) Or (UnReadRight <> UnReadLeft1) Then
                            tmpItem = New ClassItem(FilterHash)

                            If tmpItem IsNot Nothing Then
                                With tmpItem
                                    .EntryID = RightEntryID
                                    .PairEntryID = LeftEntryID
                                    .RightSubject = RightSubject
                                    .RightCompanyName = RightCompanyName
                                    .LeftSubject = LeftSubject1
                                    .LeftCompanyName = rightCompanyName1
                                    .LastModified = RightLastModTime
                                    .FolderID = FolderID
                                    .FolderLeftEntryID = FolderLeftEntryID
                                    .FolderRightEntryID = FolderRightEntryID
                                    .Sensitivity = SensitivityRight
                                    .Categories = CategoriesRight
                                    .UnRead = UnReadRight
                                    .MessageClass = MessageClassRight
                                    .StoreGuid = StoreGUID
                                End With
                            Else
                                Throw New Exception("tmpItem Is Nothing")
                            End If
                            ' The right change is queued with a literal 0 as IfConflict, so when
                            ' the left change is already queued, a strictly later right time
                            ' replaces it.
                            AddModifiedRightItem(LeftEntryID, RightEntryID, RightLastModTime, tmpItem, 0)
                            tmpItem = Nothing
                        End If
                    End If
                    If SyncDirection <> 2 Then
                        If (LeftLastModTime > LeftLastModTime1) Or (UnReadLeft <> UnReadRight1) Then
                            tmpItem = New ClassItem(FilterHash)

                            'Check the modifications
                            If tmpItem IsNot Nothing Then
                                With tmpItem
                                    .EntryID = LeftEntryID
                                    .PairEntryID = RightEntryID
                                    .LeftSubject = LeftSubject
                                    .LeftCompanyName = LeftCompanyName
                                    .RightSubject = RightSubject1
                                    .RightCompanyName = LeftCompanyName1
                                    .LastModified = LeftLastModTime
                                    .FolderID = FolderID
                                    .FolderLeftEntryID = FolderLeftEntryID
                                    .FolderRightEntryID = FolderRightEntryID
                                    .Sensitivity = SensitivityLeft
                                    .Categories = CategoriesLeft
                                    .UnRead = UnReadLeft
                                    .MessageClass = MessageClassLeft
                                    .StoreGuid = StoreGUID
                                End With
                            Else
                                Throw New Exception("tmpItem Is Nothing")
                            End If
                            ' IfConflict arrives as a Boolean and is widened to Long: False gives
                            ' 0, which allows the replacement, and True gives -1, which blocks it.
                            AddModifiedLeftItem(LeftEntryID, RightEntryID, LeftLastModTime, tmpItem, IfConflict)
                            tmpItem = Nothing
                        End If
                    End If
                    Return 0
                ElseIf (HasPairRight And Not HasPairLeft) Then
                    ' Only the right ID is stored, so the left row has no recorded pair and is
                    ' queued as a new left item unless direction is 2. Returning 1 moves only the
                    ' left cursor, letting the right row meet the next left row.
                    If SyncDirection <> 2 Then
                        tmpItem = New ClassItem(FilterHash)
                        If tmpItem IsNot Nothing Then
                            With tmpItem
                                .EntryID = LeftEntryID
                                .LeftSubject = LeftSubject
                                .LeftCompanyName = LeftCompanyName
                                .LastModified = LeftLastModTime
                                .FolderID = FolderID
                                .FolderLeftEntryID = FolderLeftEntryID
                                .FolderRightEntryID = FolderRightEntryID
                                .MessageClass = MessageClassLeft
                                .StoreGuid = StoreGUID
                            End With
                        Else
                            Throw New Exception("tmpItem Is Nothing")
                        End If
                        If NewItemsLeftCollection Is Nothing Then
                            NewItemsLeftCollection = New Collection
                        End If
                        AddNewItem(tmpItem, NewItemsLeftCollection, LeftEntryID)
                        tmpItem = Nothing
                    End If
                    Return 1
                ElseIf (HasPairLeft And Not HasPairRight) Then
                    ' Mirror case: the right row is new and is queued unless direction is 1, and
                    ' returning 2 moves only the right cursor.
                    If SyncDirection <> 1 Then
                        tmpItem = New ClassItem(FilterHash)
                        If Not tmpItem Is Nothing Then
                            With tmpItem
                                .EntryID = RightEntryID
                                .RightSubject = RightSubject
                                .RightCompanyName = RightCompanyName
                                .LastModified = RightLastModTime
                                .FolderID = FolderID
                                .FolderLeftEntryID = FolderLeftEntryID
                                .FolderRightEntryID = FolderRightEntryID
                                .MessageClass = MessageClassRight
                                .StoreGuid = StoreGUID
                            End With
                        Else
                            Throw New Exception("tmpItem Is Nothing")
                        End If
                        If NewItemsRightCollection Is Nothing Then
                            NewItemsRightCollection = New Collection
                        End If
                        AddNewItem(tmpItem, NewItemsRightCollection, RightEntryID)
                        tmpItem = Nothing
                    End If
                    Return 2
                ElseIf (Not (HasPairLeft Or HasPairRight)) Then
                    ' Neither ID is stored: the two rows match on every compared column, so they
                    ' are linked as a new pair whatever the direction, with the UnRead state
                    ' chosen by SetUnRead and the left message class.
                    Dim tempPair As New ClassPair(FilterHash)

                    If (tempPair IsNot Nothing) Then
                        With tempPair
                            .LeftEntryID = LeftEntryID
                            .RightEntryID = RightEntryID
                            .LeftLastModified = LeftLastModTime
                            .RightLastModified = RightLastModTime
                            .LeftSubject = LeftSubject
                            .LeftCompanyName = LeftCompanyName
                            .RightSubject = RightSubject
                            .RightCompanyName = RightCompanyName
                            .FolderID = FolderID
                            .PrivateLeft = SensitivityLeft
                            .PrivateRight = SensitivityRight
                            .UnRead = SetUnRead(SyncDirection, UnReadLeft, UnReadRight)
                            .MessageClass = MessageClassLeft
                            .FolderLeftEntryID = FolderLeftEntryID
                            .FolderRightEntryID = FolderRightEntryID
                            .StoreGuid = StoreGUID
                        End With
                    Else
                        Throw New Exception("tempPair Is Nothing")
                    End If

                    AddNewPair(tempPair)

                    tempPair = Nothing
                    Return 3
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
            Finally
                tmpItem = Nothing
            End Try
            ' Reached after a logged error; 3 makes the caller consume both rows.
            Return 3
        End Function

        ''' <summary>
        ''' Chooses whose UnRead value a new pair keeps: the right one for direction 1, the left one
        ''' for 0 and 2, and False for any other direction. The Short is returned as a Boolean, so 0
        ''' gives False and any other value True; with the caller's mapping, a row whose UnRead
        ''' column has its lowest bit clear gives True.
        ''' </summary>
        Private Function SetUnRead(ByVal SyncDirection As Short, ByVal UnReadLeft As Short, ByVal UnReadRight As Short) _
            As Boolean
            Try
                Select Case SyncDirection
                    Case 0
                        Return UnReadLeft
                    Case 1
                        Return UnReadRight
                    Case 2
                        Return UnReadLeft
                End Select
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
            Return False
        End Function


        ''' <summary>
        ''' Adds the pair keyed by its left entry ID unless its left or right entry ID is already
        ''' used as a key; And evaluates both Contains calls. Add errors are swallowed, and a
        ''' missing collection is logged.
        ''' </summary>
        Private Sub AddNewPair(ByRef tempPair As ClassPair)
            Try
                If Not NewPairsCollection Is Nothing Then
                    Try
                        If Not NewPairsCollection.Contains(tempPair.LeftEntryID) And
                           Not NewPairsCollection.Contains(tempPair.RightEntryID) Then
                            NewPairsCollection.Add(tempPair, tempPair.LeftEntryID)
                        End If
                    Catch
                    End Try
                Else
                    Throw New Exception("NewPairsCollection Is Nothing")
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Adds the item under EntryID unless that key exists, so the first item queued for an ID
        ''' wins. Duplicate or failing adds are dropped silently; only a missing collection is
        ''' logged.
        ''' </summary>
        Private Sub AddNewItem(ByRef tmpItem As ClassItem, ByRef Collection As Collection, ByVal EntryID As String)
            Try
                If Not Collection Is Nothing Then
                    Try
                        If Not Collection.Contains(EntryID) Then
                            Collection.Add(tmpItem, EntryID)
                        End If
                    Catch
                    End Try
                Else
                    Throw New Exception("Collection Is Nothing")
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Queues a right-side modification keyed by RightEntryID. When the left modified
        ''' collection already holds the pair's left ID, the right change wins only if its time is
        ''' strictly later than that entry's LastModified and IfConflict is 0; it then removes the
        ''' left entry and adds itself. On a tie or an earlier time nothing changes, so the left
        ''' change stays queued.
        ''' </summary>
        Private Sub AddModifiedRightItem(ByVal LeftEntryID As String, ByVal RightEntryID As String,
                                         ByVal RightLastModTime As Date, ByRef tmpItem As ClassItem,
                                         ByVal IfConflict As Long)
            Try
                If Not ModifiedItemsRightCollection Is Nothing Then
                    If ModifiedItemsLeftCollection.Contains(LeftEntryID) Then
                        ' LastModified is read late-bound from the ClassItem already queued on the
                        ' left.
                        If (RightLastModTime > ModifiedItemsLeftCollection.Item(LeftEntryID).LastModified) Then
                            If (IfConflict = 0) Then
                                Try
                                    ModifiedItemsLeftCollection.Remove(LeftEntryID)
                                Catch
                                End Try
                                Try
                                    If Not ModifiedItemsRightCollection.Contains(RightEntryID) Then
                                        ModifiedItemsRightCollection.Add(tmpItem, RightEntryID)
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    Else
                        Try
                            If Not ModifiedItemsRightCollection.Contains(RightEntryID) Then
                                ModifiedItemsRightCollection.Add(tmpItem, RightEntryID)
                            End If
                        Catch
                        End Try
                    End If
                Else
                    Throw New Exception("ModifiedItemsRightCollection Is Nothing")
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Left-side twin of AddModifiedRightItem: keyed by LeftEntryID, and a change already
        ''' queued on the right for RightEntryID is replaced only by a strictly later left time with
        ''' IfConflict 0.
        ''' </summary>
        Private Sub AddModifiedLeftItem(ByVal LeftEntryID As String, ByVal RightEntryID As String,
                                        ByVal LeftLastModTime As Date, ByRef tmpItem As ClassItem,
                                        ByVal IfConflict As Long)
            Try
                If Not ModifiedItemsLeftCollection Is Nothing Then
                    If ModifiedItemsRightCollection.Contains(RightEntryID) Then
                        If (LeftLastModTime > ModifiedItemsRightCollection.Item(RightEntryID).LastModified) Then
                            If (IfConflict = 0) Then
                                Try
                                    ModifiedItemsRightCollection.Remove(RightEntryID)
                                Catch
                                End Try
                                Try
                                    If Not ModifiedItemsLeftCollection.Contains(LeftEntryID) Then
                                        ModifiedItemsLeftCollection.Add(tmpItem, LeftEntryID)
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    Else
                        Try
                            If Not ModifiedItemsLeftCollection.Contains(LeftEntryID) Then
                                ModifiedItemsLeftCollection.Add(tmpItem, LeftEntryID)
                            End If
                        Catch
                        End Try
                    End If
                Else
                    Throw New Exception("ModifiedItemsLeftCollection Is Nothing")
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Handles a right row that found no equal left row in the walk. If tblItems stores this
        ''' right ID for the folder, the item was paired before, and it is queued as modified when
        ''' its time is later than the stored LastModificationTime2 or its UnRead differs. Otherwise
        ''' it is queued as a new right item. Errors are logged, not thrown.
        ''' </summary>
        Private Sub LeftBigger(ByVal StoreGUID As Guid,
                               ByRef RightEntryID As String, ByRef RightLastModTime As Date,
                               ByRef RightSubject As String, ByVal FolderID As Long,
                               ByVal FolderLeftEntryID As String, ByVal FolderRightEntryID As String,
                               ByVal Sensitivity As Long, ByRef Categories() As Object,
                               ByVal IfConflict As Boolean,
                               Optional ByVal RightCompanyName As String = "",
                               Optional ByVal MessageClass As String = "",
                               Optional ByVal UnReadRight As Short = 0)
            Dim tempRightPairIsFound As Boolean = False
            Dim storedLeftEntryID As String = ""
            Dim storedRightLastModTime As Date
            Dim storedLeftSubject As String = ""
            Dim storedLeftCompanyName As String = ""
            Dim tmpItem As ClassItem
            Dim storedUnRead As Short

            Try
                'Find the PairItem At The LeftFolder
                GetTempDataRight(RightEntryID, tempRightPairIsFound,
                                 storedLeftEntryID, storedLeftSubject, storedRightLastModTime, FolderID, storedLeftCompanyName, storedUnRead)
                If tempRightPairIsFound Then
                    ' The stored left entry ID becomes PairEntryID and the key checked against
                    ' left modifications, since the current left row is not this item's pair.
                    If (RightLastModTime > storedRightLastModTime) Or (UnReadRight <> storedUnRead) Then
                        tmpItem = New ClassItem(FilterHash)

                        If tmpItem IsNot Nothing Then
                            With tmpItem
                                .EntryID = RightEntryID
                                .PairEntryID = storedLeftEntryID
                                .RightSubject = RightSubject
                                .RightCompanyName = RightCompanyName
                                .LeftSubject = storedLeftSubject
                                .LeftCompanyName = storedLeftCompanyName
                                .LastModified = RightLastModTime
                                .FolderID = FolderID
                                .FolderLeftEntryID = FolderLeftEntryID
                                .FolderRightEntryID = FolderRightEntryID
                                .Sensitivity = Sensitivity
                                .Categories = Categories
                                .MessageClass = MessageClass
                                .StoreGuid = StoreGUID
                            End With
                        Else
                            Throw New Exception("tmpItem Is Nothing")
                        End If
                        ' IfConflict arrives as a Boolean; widened to Long it is 0 for False and
                        ' -1 for True, and only 0 lets this change replace a queued left change.
                        AddModifiedRightItem(storedLeftEntryID, RightEntryID, RightLastModTime, tmpItem, IfConflict)
                        tmpItem = Nothing
                    End If
                Else
                    ' Not stored: the right item is new and is queued under its right entry ID,
                    ' with the collection created first when it is Nothing.
                    tmpItem = New ClassItem(FilterHash)
                    If tmpItem IsNot Nothing Then
                        With tmpItem
                            .EntryID = RightEntryID
                            .RightSubject = RightSubject
                            .RightCompanyName = RightCompanyName
                            .LastModified = RightLastModTime
                            .FolderID = FolderID
                            .FolderLeftEntryID = FolderLeftEntryID
                            .FolderRightEntryID = FolderRightEntryID
                            .MessageClass = MessageClass
                            .StoreGuid = StoreGUID
                        End With
                    Else
                        Throw New Exception("tmpItem Is Nothing")
                    End If
                    If NewItemsRightCollection Is Nothing Then
                        NewItemsRightCollection = New Collection
                    End If
                    AddNewItem(tmpItem, NewItemsRightCollection, RightEntryID)
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
            Finally
                tmpItem = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Looks up the first tblItems row with this EntryID2 in FolderID, fills the stored
        ''' EntryID1, LastModificationTime2, Subject1, CompanyName1 and UnRead, and sets HasPair1
        ''' True. On a miss every ByRef output keeps the caller's value. Errors are rethrown as a
        ''' plain Exception with only the message.
        ''' </summary>
        Private Sub GetTempDataRight(ByVal RightEntryID As String,
                                     ByRef HasPair1 As Boolean,
                                     ByRef EntryID1 As String, ByRef Subject1 As String,
                                     ByRef LastModificationTime2 As Date, ByVal FolderID As Long,
                                     ByRef CompanyName1 As String,
                                     ByRef UnRead As Short)
            Try
                Using cnt As SQLite.SQLiteConnection = FTDbProvider.GetSQLConnection()
                    Using cmd As SQLite.SQLiteCommand = cnt.CreateCommand()
                        cnt.Open()

                        Dim rd As SQLite.SQLiteDataReader

                        cmd.CommandText = "SELECT EntryID1, LastModificationTime2, Subject1, CompanyName1, UnRead, ID" & _
                                          " FROM tblItems" & _
                                          " WHERE " & _
                                          "(EntryID2 = @EntryID2) " & _
                                          "AND FolderID = " & FolderID
                        ' The entry ID is bound as a parameter, while FolderID, a Long, is
                        ' concatenated as digits.
                        cmd.Parameters.AddWithValue("@EntryID2", RightEntryID)
                        rd = cmd.ExecuteReader()
                        Using rd
                            With rd
                                If .Read() Then
                                    EntryID1 = .GetString(0)
                                    ' Stored times are read as Int64 FILETIME values and turned
                                    ' into UTC dates with Date.FromFileTimeUtc.
                                    LastModificationTime2 = Date.FromFileTimeUtc(.GetInt64(1))
                                    Subject1 = FTDbProvider.GetString(.GetValue(2))
                                    CompanyName1 = FTDbProvider.GetString(.GetValue(3))
                                    ' GetInt16 requires the stored UnRead value to fit a Short.
                                    UnRead = .GetInt16(4)


                                    HasPair1 = True
                                End If
                            End With
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Mirror of LeftBigger for a left row with no equal right row. A left ID stored in
        ''' EntryID1 is checked for a time later than the stored LastModificationTime1 or a changed
        ''' UnRead and queued as modified against the stored right ID; an unstored one is queued as
        ''' a new left item.
        ''' </summary>
        Private Sub RightBigger(ByVal StoreGUID As Guid,
                                ByRef LeftEntryID As String, ByRef LeftLastModTime As Date,
                                ByRef LeftSubject As String, ByVal FolderID As Long,
                                ByVal FolderLeftEntryID As String, ByVal FolderRightEntryID As String,
                                ByVal Sensitivity As Long, ByRef Categories() As Object,
                                ByVal IfConflict As Boolean,
                                Optional ByVal LeftCompanyName As String = "",
                                Optional ByVal MessageClass As String = "",
                                Optional ByVal UnReadLeft As Short = 0)
            Dim tempLeftPairIsFound As Boolean = False
            Dim storedRightEntryID As String = ""
            Dim storedLeftLastModTime As Date
            Dim storedRightSubject As String = ""
            Dim storedRightCompanyName As String = ""
            Dim tmpItem As ClassItem
            Dim storedUnRead As Short
            Try
                'Find the PairItem At The LeftFolder
                GetTempDataLeft(LeftEntryID, tempLeftPairIsFound,
                                storedRightEntryID, storedRightSubject, storedLeftLastModTime, FolderID, storedRightCompanyName, storedUnRead)
                If tempLeftPairIsFound Then
                    If (LeftLastModTime > storedLeftLastModTime) Or (storedUnRead <> UnReadLeft) Then
                        tmpItem = New ClassItem(FilterHash)

                        If tmpItem IsNot Nothing Then
                            With tmpItem
                                .EntryID = LeftEntryID
                                .PairEntryID = storedRightEntryID
                                .LeftSubject = LeftSubject
                                .LeftCompanyName = LeftCompanyName
                                .RightSubject = storedRightSubject
                                .RightCompanyName = storedRightCompanyName
                                .LastModified = LeftLastModTime
                                .FolderID = FolderID
                                .FolderLeftEntryID = FolderLeftEntryID
                                .FolderRightEntryID = FolderRightEntryID
                                .Sensitivity = Sensitivity
                                .Categories = Categories
                                .MessageClass = MessageClass
                                .StoreGuid = StoreGUID
                            End With
                        Else
                            Throw New Exception("tmpItem Is Nothing")
                        End If
                        AddModifiedLeftItem(LeftEntryID, storedRightEntryID, LeftLastModTime,
                                            tmpItem, IfConflict)
                        tmpItem = Nothing
                    End If
                Else
                    tmpItem = New ClassItem(FilterHash)

                    If tmpItem IsNot Nothing Then
                        With tmpItem
                            .EntryID = LeftEntryID
                            .LeftSubject = LeftSubject
                            .LeftCompanyName = LeftCompanyName
                            .LastModified = LeftLastModTime
                            .FolderID = FolderID
                            .FolderLeftEntryID = FolderLeftEntryID
                            .FolderRightEntryID = FolderRightEntryID
                            .MessageClass = MessageClass
                            .StoreGuid = StoreGUID
                        End With
                    Else
                        Throw New Exception("tmpItem Is Nothing")
                    End If
                    If NewItemsLeftCollection Is Nothing Then
                        NewItemsLeftCollection = New Collection
                    End If
                    AddNewItem(tmpItem, NewItemsLeftCollection, LeftEntryID)
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
            Finally
                tmpItem = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Mirror of GetTempDataRight: matches EntryID1 and returns the stored EntryID2,
        ''' LastModificationTime1, Subject2, CompanyName2 and UnRead, setting HasPair2 True only
        ''' when a row is found.
        ''' </summary>
        Private Sub GetTempDataLeft(ByVal LeftEntryID As String,
                                    ByRef HasPair2 As Boolean,
                                    ByRef EntryID2 As String, ByRef Subject2 As String,
                                    ByRef LastModificationTime1 As Date, ByVal FolderID As Long,
                                    ByRef CompanyName2 As String,
                                    ByRef UnRead As Short)
            Try
                Using cnt As SQLite.SQLiteConnection = FTDbProvider.GetSQLConnection()
                    Using cmd As SQLite.SQLiteCommand = cnt.CreateCommand()
                        cnt.Open()

                        Dim rd As SQLite.SQLiteDataReader

                        cmd.CommandText = "SELECT EntryID2, LastModificationTime1, Subject2, CompanyName2, UnRead, ID" & _
                                          " FROM tblItems" & _
                                          " WHERE " & _
                                          "(EntryID1 = @EntryID1) " & _
                                          "AND FolderID = " & FolderID
                        cmd.Parameters.AddWithValue("@EntryID1", LeftEntryID)

                        rd = cmd.ExecuteReader()
                        Using rd
                            With rd
                                If .Read() Then
                                    EntryID2 = .GetString(0)
                                    ' The same FILETIME-to-UTC conversion as in GetTempDataRight.
                                    LastModificationTime1 = Date.FromFileTimeUtc(.GetInt64(1))
                                    Subject2 = FTDbProvider.GetString(.GetValue(2))
                                    CompanyName2 = FTDbProvider.GetString(.GetValue(3))
                                    UnRead = .GetInt16(4)

                                    HasPair2 = True
                                End If
                            End With
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Treats a stored UnRead of -1 as unset: it writes UnReadReal into tblItems for row ID and
        ''' returns it. Any other stored value is returned unchanged and nothing is written. On a
        ''' database error the error is logged and the real value is returned.
        ''' </summary>
        Private Function UpdateUnRead(ByVal UnRead As Short, ByVal UnReadReal As Short, ByVal ID As Long) As Short
            Try
                If UnRead = -1 Then
                    Using cnt As SQLite.SQLiteConnection = FTDbProvider.GetSQLConnection()
                        Using cmd As SQLite.SQLiteCommand = cnt.CreateCommand()
                            cnt.Open()

                            With cmd
                                .CommandText = "UPDATE tblItems SET UnRead = " & UnReadReal & _
                                               " WHERE ID = " & ID
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    Return UnReadReal
                Else
                    Return UnRead
                End If
            Catch ex As Exception
                FTLog.Error(ex.Message)
                Return UnReadReal
            End Try
        End Function

        ''' <summary>
        ''' Builds the filter for an item type: 1 gives an FTAppointmentsFilter, 2 an
        ''' FTContactsFilter, 3 an FTTasksFilter, 4 an FTJournalFilter and 0 an FTMailsFilter. Any
        ''' other type gives Nothing. ignorePrivateItems is passed as the negation of its
        ''' setting. Errors are logged and give Nothing.
        ''' </summary>
        Public Function GetFilterSettings(ByVal DefaultItemType As Integer) As Object
            Try
                ' Negated because the filters take an ignore flag while the setting says whether
                ' private items are synced: SyncPrivateItems True gives ignorePrivateItems False.
                Dim ignorePrivateItems As Boolean = Not (CType(_settings.Items(
                                                                 Enums.OstToPstSettings.SyncPrivateItems.
                                                                 ToString()).Value, Boolean))
                ' Fallback month window for every type that has its own month setting.
                Dim defaultMonths As Integer = _
                    CType(_settings.Items(Enums.OstToPstSettings.SyncInLastMonths.ToString()).Value, Integer)
                Select Case DefaultItemType
                    Case 1
                        ' A type-specific value greater than 0 overrides the default, while 0 or a
                        ' negative value falls back to it. Example: a calendar value of 0 with a
                        ' default of 6 gives 6 and an active date filter, while both at 0 give 0
                        ' and the date filter off.
                        Dim appointmentMonths As Integer = _
                            CType(
                                IIf((CType(_settings.Items(Enums.OstToPstSettings.SyncInLastMonthsCalendar.ToString()).
                                                      Value, Integer) > 0),
                                    _settings.Items(
                                        Enums.OstToPstSettings.SyncInLastMonthsCalendar.ToString()).Value,
                                    defaultMonths), Integer)
                        Dim useAppointmentsFilter As Boolean
                        ' Any non-zero window turns the date filter on; only 0 turns it off.
                        If appointmentMonths = 0 Then
                            useAppointmentsFilter = False
                        Else
                            useAppointmentsFilter = True
                        End If

                        Return New FTAppointmentsFilter(ignorePrivateItems,
                                                        useAppointmentsFilter,
                                                        appointmentMonths, False, Nothing)

                    ' Contacts get no month window, only the private-items flag.
                    Case 2
                        Return New FTContactsFilter(ignorePrivateItems, False, Nothing)
                    ' Tasks use the same fallback rule with their own setting and pass one more
                    ' trailing False to FTTasksFilter.
                    Case 3
                        Dim taskMonths As Integer = _
                            CType(
                                IIf((CType(_settings.Items(Enums.OstToPstSettings.SyncInLastMonthsTasks.ToString()).
                                      Value, Integer) > 0),
                                    _settings.Items(Enums.OstToPstSettings.SyncInLastMonthsTasks.ToString()).Value,
                                    defaultMonths), Integer)
                        Dim useTasksFilter As Boolean
                        If taskMonths = 0 Then
                            useTasksFilter = False
                        Else
                            useTasksFilter = True
                        End If

                        Return New FTTasksFilter(ignorePrivateItems, useTasksFilter, taskMonths, False, Nothing, False)
                    ' Journal entries use the same fallback rule with SyncInLastMonthsJournal.
                    Case 4
                        Dim journalMonths As Integer = _
                            CType(
                                IIf((CType(_settings.Items(Enums.OstToPstSettings.SyncInLastMonthsJournal.ToString()).
                                      Value, Integer) > 0),
                                    _settings.Items(Enums.OstToPstSettings.SyncInLastMonthsJournal.ToString()).Value,
                                    defaultMonths), Integer)
                        Dim useJournalFilter As Boolean
                        If journalMonths = 0 Then
                            useJournalFilter = False
                        Else
                            useJournalFilter = True
                        End If

                        Return New FTJournalFilter(ignorePrivateItems, useJournalFilter, journalMonths, False, Nothing)
                    ' Mail uses the same fallback rule with SyncInLastMonthsMails.
                    Case 0
                        Dim mailsMonths As Integer = _
                            CType(
                                IIf((CType(_settings.Items(Enums.OstToPstSettings.SyncInLastMonthsMails.ToString()).
                                      Value, Integer) > 0),
                                    _settings.Items(Enums.OstToPstSettings.SyncInLastMonthsMails.ToString()).Value,
                                    defaultMonths), Integer)
                        Dim useMailsFilter As Boolean
                        If mailsMonths = 0 Then
                            useMailsFilter = False
                        Else
                            useMailsFilter = True
                        End If

                        Return New FTMailsFilter(ignorePrivateItems, useMailsFilter, mailsMonths, False, Nothing)
                    ' Other types, such as 5 and 6, get no filter; when the left folder has such a
                    ' type, SyncOutlookFolders uses an empty FilterHash.
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
                ' A failing settings conversion is logged and returns Nothing, the same result as
                ' a type without a filter.
                FTLog.Error(ex.Message)
            End Try
            Return Nothing
        End Function

    End Class

End Namespace
