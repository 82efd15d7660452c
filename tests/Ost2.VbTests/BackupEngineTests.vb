Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Reflection
Imports Redemption
Imports Redemption.StubStore
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.PstBackup
Imports JaldaRel.PstBackup.Data.Enums
Imports JaldaRel.PstBackup.Data.CustomExceptions
Imports JaldaRel.PstBackup.Synchronization
Imports JaldaRel.SettingsProvider.Settings
Imports JaldaRel.StoreProvider

''' <summary>
''' The backup engine driven the way FTMainSync drives it: PrepareSynchronization,
''' LoadStores, Sync, Apply and CloseOutlook, on stores of the Redemption stand-in.
''' </summary>
<Collection("StubProfile")>
Public Class BackupEngineTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary folder for the source store, the settings file and the
    ''' destination, so runs never see another test's files; Dispose deletes it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "ost2-backup-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The backup of the source is expected here as mailbox.pst, named after the source file.
    ''' </summary>
    Private ReadOnly _dest As String
    Private ReadOnly _source As String

    ''' <summary>
    ''' NoGC is set before any engine object exists, so every run in the test already has it.
    ''' </summary>
    Public Sub New()
        ' The engine's forced collections wait for finalizers, which under Mono stalls for many
        ' seconds at times while the indexing thread runs; NoGC turns them off.
        FTSyncCommon.NoGC = True
        ' Only the test folder is created, not _dest: creating the destination is left to the
        ' engine, and DestinationNotAvailableAndMissingSourceAreReported checks that it stays
        ' absent when creation is turned off.
        Directory.CreateDirectory(_dir)
        _dest = Path.Combine(_dir, "dest")
        _source = Path.Combine(_dir, "mailbox.ost")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Saving an empty list removes the source that MakeSourceStore registered, so the next
        ' test in the StubProfile collection starts with no stores in the profile.
        Profile.Save(New String() {})
        Try
            Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' A source store in the profile: Inbox (with a subfolder), Contacts, Calendar and Tasks,
    ''' some items in each.
    ''' </summary>
    Private Function MakeSourceStore() As RDOStore
        Dim session As New RDOSession
        Dim store As RDOStore = session.LogonPstStore(_source, 2, "Mailbox")
        Dim root = store.IPMRootFolder
        ' The Inbox gets the default-folder role so that GetDefaultFolder in later steps and
        ' DefaultFolder on the backup copy can find it.
        Dim inbox = AddFolder(root, "Inbox", "IPF.Note", rdoDefaultFolders.olFolderInbox)
        AddItem(inbox, "IPM.Note", "Hello")
        AddItem(inbox, "IPM.Note", "Report")
        ' Kind 0 makes a plain subfolder: AddFolder skips SetAsDefaultFolder for it.
        AddItem(AddFolder(inbox, "Projects", "IPF.Note", 0), "IPM.Note", "Plan")
        AddItem(AddFolder(root, "Contacts", "IPF.Contact", rdoDefaultFolders.olFolderContacts), "IPM.Contact", "Ann")
        AddItem(AddFolder(root, "Calendar", "IPF.Appointment", rdoDefaultFolders.olFolderCalendar), "IPM.Appointment", "Meeting")
        AddItem(AddFolder(root, "Tasks", "IPF.Task", rdoDefaultFolders.olFolderTasks), "IPM.Task", "Call back")
        ' This registers the source as the profile's only store, replacing whatever list was
        ' there.
        Profile.Save({_source})
        ' The open store is returned so a test can change the source between runs.
        Return store
    End Function

    Private Shared Function AddFolder(ByVal parent As RDOFolder, ByVal name As String, ByVal containerClass As String,
                                      ByVal kind As rdoDefaultFolders) As RDOFolder
        Dim folder = parent.Folders.Add(name, containerClass)
        ' SetAsDefaultFolder is only on RDOFolder2, hence the cast.
        If kind <> 0 Then CType(folder, RDOFolder2).SetAsDefaultFolder(kind)
        Return folder
    End Function

    Private Shared Function AddItem(ByVal folder As RDOFolder, ByVal messageClass As String, ByVal subject As String) As RDOMail
        Dim mail = folder.Items.Add(messageClass)
        mail.MessageClass = messageClass
        mail.Subject = subject
        ' The subject is also written to PR_DISPLAY_NAME. BackupTree reads PR_SUBJECT back from
        ' the copy.
        mail.Fields(PropTags.PR_DISPLAY_NAME) = subject
        mail.Save()
        Return mail
    End Function

    ''' <summary>
    ''' Each call overwrites the same Settings.config. `more` is raw XML placed inside MainSettings,
    ''' so WriteSettings("&lt;SyncPrivateItems&gt;False&lt;/SyncPrivateItems&gt;") ends with
    ''' "...&lt;/OSTToConvert&gt;&lt;SyncPrivateItems&gt;False&lt;/SyncPrivateItems&gt;&lt;/MainSettings&gt;&lt;/Settings&gt;".
    ''' A later call without it drops the option again.
    ''' </summary>
    Private Function WriteSettings(Optional ByVal more As String = "", Optional ByVal destination As String = Nothing) As String
        Dim file = Path.Combine(_dir, "Settings.config")
        IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?><Settings><MainSettings>" &
                             "<DestinationPath>" & If(destination, _dest) & "</DestinationPath>" &
                             "<OSTToConvert><OST>" & _source & "</OST></OSTToConvert>" & more & "</MainSettings></Settings>")
        Return file
    End Function

    ''' <summary>
    ''' Calls a private instance method by name. The args array is handed over as is, so ByRef
    ''' parameters are written back into it, which is how RunBackup reads what LoadStores fills in.
    ''' </summary>
    Private Shared Function Invoke(ByVal target As Object, ByVal name As String, ByVal ParamArray args As Object()) As Object
        Try
            Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
        Catch ex As TargetInvocationException
            ' The inner exception is rethrown so Assert.Throws sees the engine's own exception
            ' type rather than the reflection wrapper.
            Throw ex.InnerException
        End Try
    End Function

    Private Shared Function GetField(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>
    ''' One run of the engine as FTMainSync runs it; returns the result of Sync (SubActionSucceed
    ''' also when every store was unchanged) and what LoadStores reported.
    ''' </summary>
    Private Function RunBackup(ByVal settingsFile As String, ByRef notFound As List(Of String), ByRef created As ArrayList,
                               Optional ByRef copied As Integer = 0) As FtSyncStatus
        Dim settings As New FTSettingsProvider(settingsFile, "Ost2")
        Dim common As New FTSyncCommon("Ost2", settings, Nothing)
        Dim main As FTMainSync = common.MainSynchronizer
        ' The worker is never started. Both flags are on because ReportProgress throws when
        ' WorkerReportsProgress is False.
        Dim worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        Dim e As New DoWorkEventArgs(Nothing)
        ' Reset first so the early return for unchanged stores reports 0.
        ' IncrementalRunCopiesOnlyWhatChangedOnce starts it at -1 to prove this.
        copied = 0
        ' The private status starts at SyncStarted before PrepareSynchronization runs.
        ' DestinationNotAvailableAndMissingSourceAreReported reads it back afterwards to see what
        ' the step changed it to.
        main.GetType().GetField("_syncStatus", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(main, FtSyncStatus.SyncStarted)
        Try
            Invoke(main, "PrepareSynchronization", worker, e)
            ' Slots 3 and 4 start as empty lists. After LoadStores they hold the source paths it
            ' could not find and the backup files it created, as the tests below assert.
            Dim args As Object() = {CStr(settings("DestinationPath").Value), worker, e, New List(Of String), New ArrayList}
            Invoke(main, "LoadStores", args)
            notFound = CType(args(3), List(Of String))
            created = CType(args(4), ArrayList)

            ' For each store flagged NothingChanged, both stores are released first and then the
            ' source's file times are put back, so the next run still finds them as this backup
            ' left them. RemoveUnchangedStores then drops them from the dictionary.
            Dim stores = CType(GetField(main, "syncBeRdoStores"), Dictionary(Of Guid, FTSyncBEStore))
            For Each unchanged In stores.Values.Where(Function(s) s.NothingChanged).ToList()
                unchanged.Release()
                FileTimeUtils.RestoreFileTimes(unchanged.LeftStorePath)
            Next
            Invoke(main, "RemoveUnchangedStores", stores)
            ' If every store was unchanged, Sync and Apply are skipped and the run counts as a
            ' success with copied = 0.
            If stores.Count = 0 Then Return FtSyncStatus.SubActionSucceed

            Dim foldersSync = CType(GetField(main, "_outlookFoldersSync"), FTOutlookFoldersSync)
            ' Sync is built on the engine's own folder sync and error list, so the collections it
            ' fills are the ones Apply reads next.
            Dim outlookSync As New FTOutlookSynchronization(CType(GetField(main, "_syncErrors"), FTSyncErrors), common, settings, foldersSync)
            Dim status = outlookSync.Sync(1, stores, worker, e, stores.Count)
            ' The copied count is taken after Sync and before Apply: new plus modified items on
            ' the source side.
            copied = foldersSync.NewItemsLeftCollection.Count + foldersSync.ModifiedItemsLeftCollection.Count
            ' Apply runs only after a successful Sync; any other status is returned without
            ' applying.
            If status = FtSyncStatus.SubActionSucceed Then
                Dim appChange As New FTApplySyncChanges(settings, common, foldersSync)
                appChange.Apply(outlookSync.ItemsCount, stores, status, worker, e, True, stores.Count)
            End If
            Return status
        Finally
            ' This runs even when PrepareSynchronization throws, so Outlook is closed and the
            ' engine disposed on every path.
            Invoke(main, "CloseOutlook")
            main.Dispose()
        End Try
    End Function

    ''' <summary>Saves a folder filter of the source store that leaves the folder out.</summary>
    Private Sub LeaveOut(ByVal settingsFile As String, ByVal folderPath As String)
        ' Call this after WriteSettings, because the filter file lives in that settings provider's
        ' folder. The folder path is relative to the IPM root, as in BackupTree, and the filter is
        ' keyed by the source path as StorageID.
        Dim filters As New FolderFilterManager(New FTSettingsProvider(settingsFile, "Ost2").GetSettingsFolder())
        Dim storeFilter As New StoreFilters With {.StorageID = _source}
        storeFilter.Add(folderPath, False)
        filters.Filters.StoreFilters.Add(storeFilter)
        filters.Save()
    End Sub

    Private Function RunBackup(Optional ByVal settingsFile As String = Nothing, Optional ByRef copied As Integer = 0) As FtSyncStatus
        ' With no file given, default settings are written afresh, and the not-found and created
        ' lists are discarded.
        Return RunBackup(If(settingsFile, WriteSettings()), Nothing, Nothing, copied)
    End Function

    ''' <summary>
    ''' The backup PST read afresh: each folder path below the IPM root with the subjects of its
    ''' items, e.g. "Inbox\Projects: Plan".
    ''' </summary>
    Private Function BackupTree(Optional ByVal name As String = "mailbox.pst") As List(Of String)
        ' The backup file is opened directly from disk, apart from the engine's sessions. A folder
        ' without items yields a line ending in ": ", e.g. "Inbox\Kept: ". Both the subjects and
        ' the lines are sorted, so expected lists must be in sorted order.
        Dim store As Store = Redemption.StubStore.Store.Open(Path.Combine(_dest, name))
        Return store.IpmRoot.Descendants().Select(Function(f) FolderPath(f) & ": " &
            String.Join(",", f.Items.Select(Function(i) CStr(i.Get(PropTags.PR_SUBJECT))).OrderBy(Function(s) s))).OrderBy(Function(s) s).ToList()
    End Function

    Private Shared Function FolderPath(ByVal folder As StoreFolder) As String
        ' The recursion stops below the IPM root. For Projects under Inbox, Inbox's parent is the
        ' root, giving "Inbox" & "\" & "Projects".
        Return If(folder.Parent.IsIpmRoot, "", FolderPath(folder.Parent) & "\") & folder.Name
    End Function

    Private Shared Function Count(ByVal sql As String, ByVal ParamArray values As Object()) As Long
        Using connection As SQLiteConnection = FTDbProvider.GetSQLConnection()
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = sql
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return CLng(command.ExecuteScalar())
            End Using
        End Using
    End Function

#End Region

    <Fact>
    Public Sub FirstBackupCopiesTreeAndRecordsPairs()
        MakeSourceStore()
        Dim notFound As List(Of String) = Nothing
        Dim created As ArrayList = Nothing

        ' On the first run the backup file does not exist yet, so the store is not treated as
        ' unchanged and goes through Sync and Apply.
        Assert.Equal(FtSyncStatus.SubActionSucceed, RunBackup(WriteSettings(), notFound, created))

        Dim backup = Path.Combine(_dest, "mailbox.pst")
        Assert.Equal({backup}, created.Cast(Of String)())
        Assert.Empty(notFound)
        ' Five folders hold the six items. The IPM root itself is not listed.
        Assert.Equal({"Calendar: Meeting", "Contacts: Ann", "Inbox: Hello,Report", "Inbox\Projects: Plan", "Tasks: Call back"}, BackupTree())
        Dim copy = Redemption.StubStore.Store.Open(backup)
        Assert.Equal("Inbox", copy.DefaultFolder(rdoDefaultFolders.olFolderInbox).Name)
        Assert.Equal("IPM.Contact", copy.DefaultFolder(rdoDefaultFolders.olFolderContacts).Items(0).Get(PropTags.PR_MESSAGE_CLASS))

        Dim guid1 = Count("SELECT COUNT(*) FROM tblSync")
        Assert.True(guid1 >= 1)
        ' Six is every item made by MakeSourceStore: Hello, Report, Plan, Ann, Meeting and Call
        ' back. They are counted through folder, sync pair and the store row whose path is the
        ' backup.
        Assert.Equal(6L, Count("SELECT COUNT(*) FROM tblItems i JOIN tblFolders f ON f.ID = i.FolderID JOIN tblSync s ON s.ID = f.SyncID " &
                               "JOIN tblStores t ON t.Guid = s.Guid2 WHERE t.Path = @p0", backup))
        ' The source's row records the hash of its file times, which the next run compares
        ' against.
        Assert.Equal(1L, Count("SELECT COUNT(*) FROM tblStores WHERE Path = @p0 AND Hash = @p1", _source, FileTimeUtils.GetFileTimeHash(_source)))
    End Sub

    <Fact>
    Public Sub IncrementalRunCopiesOnlyWhatChangedOnce()
        Dim store = MakeSourceStore()
        RunBackup()
        Dim copied As Integer = -1
        ' A second run with nothing changed takes the unchanged-store path, so nothing is copied.
        Assert.Equal(FtSyncStatus.SubActionSucceed, RunBackup(copied:=copied))
        Assert.Equal(0, copied)

        Dim inbox = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
        AddItem(inbox, "IPM.Note", "New one")
        Dim hello = inbox.Items.Cast(Of RDOMail)().First(Function(m) m.Subject = "Hello")
        hello.Subject = "Hello again"
        hello.Save()
        Dim report = inbox.Items.Cast(Of RDOMail)().First(Function(m) m.Subject = "Report")
        report.UnRead = False
        report.Save()
        RunBackup()
        ' The second of these two runs must not add anything again. The Inbox line holds each
        ' subject once, and the old "Hello" subject is gone.
        RunBackup()

        Assert.Contains("Inbox: Hello again,New one,Report", BackupTree())
        Dim copy = Redemption.StubStore.Store.Open(Path.Combine(_dest, "mailbox.pst")).DefaultFolder(rdoDefaultFolders.olFolderInbox)
        Dim flags = copy.Items.First(Function(i) CStr(i.Get(PropTags.PR_SUBJECT)) = "Report").Get(PropTags.PR_MESSAGE_FLAGS)
        ' Only the read bit is compared, so other flag bits on the copy don't matter.
        Assert.Equal(PropTags.MsgFlagRead, CInt(flags) And PropTags.MsgFlagRead)
    End Sub

    <Fact>
    Public Sub FolderAndItemChangesAreMirrored()
        Dim store = MakeSourceStore()
        RunBackup()

        Dim root = store.IPMRootFolder
        Dim inbox = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
        AddItem(AddFolder(root, "Archive", "IPF.Note", 0), "IPM.Note", "Old")
        Dim projects = inbox.Folders("Projects")
        projects.Name = "Work"
        ' Renamed and moved to the root, Projects must show up only as "Work: Plan", with no
        ' Inbox\Projects line left behind.
        projects.MoveTo(root)
        inbox.Items.Cast(Of RDOMail)().First(Function(m) m.Subject = "Report").Delete()
        store.GetDefaultFolder(rdoDefaultFolders.olFolderTasks).Delete()
        RunBackup()

        ' DeleteDeletedFolders is off by default, so the backup keeps the deleted Tasks folder.
        Assert.Equal({"Archive: Old", "Calendar: Meeting", "Contacts: Ann", "Inbox: Hello", "Tasks: Call back", "Work: Plan"}, BackupTree())

        ' With it on, folders deleted in the source (here side by side) leave the backup, but not an ignored one.
        AddFolder(inbox, "Kept", "IPF.Note", 0)
        ' This run copies Kept into the backup before it is deleted in the source.
        RunBackup()
        Dim settingsFile = WriteSettings("<DeleteDeletedFolders>True</DeleteDeletedFolders>")
        LeaveOut(settingsFile, "Inbox\Kept")
        For Each name In {"Archive", "Work"}
            root.Folders(name).Delete()
        Next
        inbox.Folders("Kept").Delete()
        ' Only Archive and Work go. Kept stays because its folder is filtered out, and Tasks,
        ' deleted while the option was off, also stays.
        RunBackup(settingsFile)
        Assert.Equal({"Calendar: Meeting", "Contacts: Ann", "Inbox: Hello", "Inbox\Kept: ", "Tasks: Call back"}, BackupTree())
    End Sub

    <Fact>
    Public Sub FiltersLeaveFoldersAndItemsOut()
        Dim store = MakeSourceStore()
        Dim inbox = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
        ' In Outlook's sensitivity values, 2 is private. AddItem has already saved the item, so it
        ' is looked up and saved again.
        AddItem(inbox, "IPM.Note", "Private").Sensitivity = 2
        inbox.Items.Cast(Of RDOMail)().First(Function(m) m.Subject = "Private").Save()
        Dim old = AddItem(inbox, "IPM.Note", "Old news")
        ' Six months back is outside the one-month window set below, while yesterday is inside it.
        ' Hello and Report have no delivery time set and are still expected in the backup.
        old.Fields(PropTags.PR_MESSAGE_DELIVERY_TIME) = Date.Now.AddMonths(-6)
        old.Save()
        Dim fresh = AddItem(inbox, "IPM.Note", "Fresh news")
        fresh.Fields(PropTags.PR_MESSAGE_DELIVERY_TIME) = Date.Now.AddDays(-1)
        fresh.Save()
        Dim form = inbox.HiddenItems.Add("IPM.Microsoft.FolderDesign.FormsDescription")
        form.MessageClass = "IPM.Microsoft.FolderDesign.FormsDescription"
        form.Fields(805371934) = "Custom form"
        form.Save()
        ' Three options are turned off together: private items, mail older than one month, and
        ' custom forms.
        Dim settingsFile = WriteSettings("<SyncPrivateItems>False</SyncPrivateItems><SyncInLastMonthsMails>1</SyncInLastMonthsMails><SyncCustomForms>False</SyncCustomForms>")
        LeaveOut(settingsFile, "Inbox\Projects")
        RunBackup(settingsFile)

        Dim tree = BackupTree()
        ' This matches the whole Inbox line, so both the private item and the old item must be
        ' missing.
        Assert.Contains("Inbox: Fresh news,Hello,Report", tree)
        Assert.DoesNotContain(tree, Function(f) f.StartsWith("Inbox\Projects"))
        Assert.Contains("Contacts: Ann", tree)
        ' With SyncCustomForms off, the form description in the hidden items is not copied.
        Assert.Empty(Redemption.StubStore.Store.Open(Path.Combine(_dest, "mailbox.pst")).DefaultFolder(rdoDefaultFolders.olFolderInbox).HiddenItems)
    End Sub

    <Fact>
    Public Sub DestinationNotAvailableAndMissingSourceAreReported()
        MakeSourceStore()
        ' This run writes settings with CreateDestinationPath off, and _dest was never created.
        Dim settings As New FTSettingsProvider(WriteSettings("<CreateDestinationPath>False</CreateDestinationPath>"), "Ost2")
        Dim main = New FTSyncCommon("Ost2", settings, Nothing).MainSynchronizer
        main.GetType().GetField("_syncStatus", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(main, FtSyncStatus.SyncStarted)
        Dim worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        Assert.Throws(Of DestinationNotAvailableException)(Sub() Invoke(main, "PrepareSynchronization", worker, New DoWorkEventArgs(Nothing)))
        Assert.Equal(FtSyncStatus.DestinationNotAvailable, GetField(main, "_syncStatus"))
        Assert.False(Directory.Exists(_dest))

        Dim gone = Path.Combine(_dir, "gone.ost")
        Dim notFound As List(Of String) = Nothing
        Dim created As ArrayList = Nothing
        ' Rewriting the settings drops CreateDestinationPath, so this run may create the
        ' destination.
        Dim settingsFile = WriteSettings()
        ' A second source that never exists is added next to the real one.
        IO.File.WriteAllText(settingsFile, IO.File.ReadAllText(settingsFile).Replace("</OSTToConvert>", "<OST>" & gone & "</OST></OSTToConvert>"))
        Assert.Equal(FtSyncStatus.SubActionSucceed, RunBackup(settingsFile, notFound, created))
        ' The missing source is reported, yet the run still succeeds and the real source is backed
        ' up.
        Assert.Equal({gone}, notFound)
        Assert.Contains("Inbox: Hello,Report", BackupTree())
    End Sub

End Class
