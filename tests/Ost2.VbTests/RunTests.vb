Imports System.ComponentModel
Imports System.Xml
Imports JaldaRel.Helpers
Imports JaldaRel.Licensing.Wrapper
Imports JaldaRel.PstBackup
Imports JaldaRel.PstBackup.Data.Enums
Imports JaldaRel.SettingsProvider.Settings
Imports Ost2Pst.Data.Classes
Imports Ost2Pst.Data.Enums

' The log, the settings of FTSyncCommon and the stand-in profile are one per process: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The run (FTMainSync.Synchronize) and the start (Sub Main). The start runs as its own process,
''' with its own application-data folder holding the stand-in profile.
''' </summary>
<Collection("StubProfile")>
Public Class RunTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test gets its own folder.
    ''' The Guid in "N" form is 32 hex digits with no separators.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "ost2-run-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Stores from MakeStore and files that the tests write by hand go under "in". Settings,
        ' the application-data folder and the destination sit beside it in _dir.
        Directory.CreateDirectory(Path.Combine(_dir, "in"))
    End Sub

    ''' <summary>
    ''' A store file of the stand-in format: Inbox with two mails and a subfolder, and Calendar.
    ''' An .ost file's IPM root is IPM_SUBTREE.
    ''' </summary>
    Private Function MakeStore(ByVal name As String) As String
        Dim file = Path.Combine(_dir, "in", name)
        ' id Mod 10 fills both the item id and the last digit of the day in the timestamp, so
        ' items 11 to 14 get ids 1 to 4 and four different days. The subject text goes under tag
        ' 0037001F, which Subjects reads back.
        Dim item = Function(id As Integer, cls As String, subject As String) String.Format(
            "<item id=""{0}""><prop tag=""001A001F"">{1}</prop><prop tag=""0037001F"">{2}</prop><prop tag=""30080040"">2026-12-0{0}T10:00:00Z</prop></item>",
            id Mod 10, cls, subject)
        ' The doubled braces around {0} give literal braces around the Guid. Hello and Second go
        ' in Inbox, Nested in Projects below it, and Meeting in Calendar. This is why every
        ' converted store is expected to hold four subjects.
        IO.File.WriteAllText(file, String.Format(
            "<store guid=""{{{0}}}"" name=""{1}""><folder id=""1"" name=""Root""><folder id=""2"" name=""{2}"" ipmRoot=""true"" class=""IPF.Note"">" &
            "<folder id=""3"" name=""Inbox"" class=""IPF.Note"" default=""6"">{3}{4}<folder id=""4"" name=""Projects"" class=""IPF.Note"">{5}</folder></folder>" &
            "<folder id=""5"" name=""Calendar"" class=""IPF.Appointment"" default=""9"">{6}</folder></folder></folder></store>",
            Guid.NewGuid(), Path.GetFileNameWithoutExtension(name), If(name.EndsWith(".ost"), "IPM_SUBTREE", "Top of Personal Folders"),
            item(11, "IPM.Note", "Hello"), item(12, "IPM.Note", "Second"), item(13, "IPM.Note", "Nested"), item(14, "IPM.Appointment", "Meeting")))
        Return file
    End Function

    ''' <summary>
    ''' mainSettings is pasted in as raw XML, and every source path becomes one OST element. Each
    ''' call rewrites the same Settings.config, so a second call in a test replaces the first
    ''' settings.
    ''' </summary>
    Private Function WriteSettings(ByVal mainSettings As String, ByVal ParamArray sources As String()) As String
        Dim file = Path.Combine(_dir, "Settings.config")
        IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?><Settings><MainSettings>" & mainSettings &
                             "<OSTToConvert>" & String.Concat(sources.Select(Function(s) "<OST>" & s & "</OST>")) & "</OSTToConvert></MainSettings></Settings>")
        Return file
    End Function

    ''' <summary>Runs the start with the settings file; the profile holds the given stores.</summary>
    Private Function RunStart(ByVal settingsFile As String, ByVal profileStores As String(), ByRef output As String) As Integer
        Dim appData = Path.Combine(_dir, "appdata")
        ' profile.xml is rewritten on each start, so the profile lists only the stores passed in
        ' this call.
        Directory.CreateDirectory(Path.Combine(appData, "StubOutlook"))
        IO.File.WriteAllText(Path.Combine(appData, "StubOutlook", "profile.xml"),
                             "<profile>" & String.Concat(profileStores.Select(Function(s) "<store path=""" & s & """/>")) & "</profile>")
        ' The child process is the assembly holding FTSyncCommon, run under mono. CodeBase is a
        ' file URI and LocalPath turns it into a plain path. Both arguments are quoted so that
        ' spaces in the temp path survive.
        Dim info As New ProcessStartInfo("mono", """" & New Uri(GetType(FTSyncCommon).Assembly.CodeBase).LocalPath & """ """ & settingsFile & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' Mono takes the application-data folder from XDG_CONFIG_HOME, which is why the log and
        ' the error counter are read under _dir/appdata.
        info.EnvironmentVariables("XDG_CONFIG_HOME") = appData
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using run = Process.Start(info)
            ' Reading standard output to its end before WaitForExit keeps the child from blocking
            ' on a full pipe.
            output = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return run.ExitCode
        End Using
    End Function

    Private Function ReadLog() As String
        Return IO.File.ReadAllText(Path.Combine(_dir, "appdata", "braveBex", "Ost2", "Logs", "Ost2_Free.log"))
    End Function

    Private Function ErrorCount(ByVal counter As String) As String
        Dim doc As New XmlDocument()
        doc.Load(Path.Combine(_dir, "appdata", "braveBex", "Ost2", "Settings", "ErrorCounter.config"))
        ' A counter that is missing from the file gives Nothing from SelectSingleNode, and
        ' InnerText then throws, which fails the test.
        Return doc.SelectSingleNode("Settings/MainSettings/" & counter).InnerText
    End Function

    Private Shared Function Subjects(ByVal storeFile As String) As String()
        Dim doc As New XmlDocument()
        doc.Load(storeFile)
        ' Sorting makes the comparison independent of the folder order inside the store.
        Return doc.SelectNodes("//item/prop[@tag='0037001F']").Cast(Of XmlNode).Select(Function(n) n.InnerText).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub BackupRunFromTheStartWritesBackupAndConvertedFile()
        Dim profileStore = MakeStore("mailbox.pst")
        Dim offline = MakeStore("offline.ost")
        Dim dest = Path.Combine(_dir, "dest")
        ' There are three sources: the store that the profile also lists, an OST the profile does
        ' not hold, and a path that does not exist.
        Dim settings = WriteSettings("<DestinationPath>" & dest & "</DestinationPath>", profileStore, offline, Path.Combine(_dir, "in", "missing.ost"))
        Dim output As String = Nothing
        ' A local log over 10 MB: the run keeps only its lines of the last 30 days.
        Directory.CreateDirectory(Path.Combine(_dir, "appdata", "braveBex", "Ost2", "Logs"))
        ' Each old line is 115 characters with its line feed, so 120000 of them make about 13.8
        ' MB, over the 10 MB mark. The last line is dated one day back, which falls inside the 30
        ' days.
        IO.File.WriteAllText(Path.Combine(_dir, "appdata", "braveBex", "Ost2", "Logs", "Ost2_Free.log"),
                             String.Concat(Enumerable.Repeat("2020-01-01 10:00:00 INFO old line " & New String("x"c, 80) & vbLf, 120000)) &
                             DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " INFO recent line" & vbLf)

        Assert.Equal(0, RunStart(settings, {profileStore}, output))
        Assert.DoesNotContain("old line", ReadLog())
        Assert.Contains("recent line", ReadLog())
        Dim lines = output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Standard output gives the status first and then one line per written file. The missing
        ' source writes no line.
        Assert.Equal({"SyncComplete", Path.Combine(dest, "mailbox.pst"), Path.Combine(dest, "offline.pst")}, lines)
        Dim expected = {"Hello", "Meeting", "Nested", "Second"}
        Assert.Equal(expected, Subjects(Path.Combine(dest, "mailbox.pst")))
        Assert.Equal(expected, Subjects(Path.Combine(dest, "offline.pst")))
        Assert.Contains("Source file(s) not found: " & Path.Combine(_dir, "in", "missing.ost"), ReadLog())

        ' Nothing changed: the profile store is skipped; the OST is converted again, into a new file.
        Assert.Equal(0, RunStart(settings, {profileStore}, output))
        Assert.Contains("backup skipped", ReadLog())
        ' offline.pst from the first run is still in dest, so this file comes out as offline0.pst,
        ' and mailbox.pst is absent from the output.
        Assert.Equal({"SyncComplete", Path.Combine(dest, "offline0.pst")}, output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub MissingDestinationEndsTheRunAndCorruptFileIsSkipped()
        Dim output As String = Nothing
        ' Empty main settings leave no DestinationPath, so the start ends with exit code 1 before
        ' any conversion.
        Dim settings = WriteSettings("", MakeStore("offline.ost"))
        Assert.Equal(1, RunStart(settings, {}, output))
        Assert.Equal("DestinationNotAvailable", output.Trim())
        ' The double space is where the empty destination path is written.
        Assert.Contains("destination folder  is not available", ReadLog())
        Assert.Equal("1", ErrorCount("DestinationFolder"))

        Dim corrupt = Path.Combine(_dir, "in", "corrupt.ost")
        ' Text that is not XML cannot be read as a store at all.
        IO.File.WriteAllText(corrupt, "not a store")
        Dim dest = Path.Combine(_dir, "dest")
        ' offline.ost is the store made at the start of this test. Settings.config is now replaced
        ' with a destination and three sources.
        settings = WriteSettings("<DestinationPath>" & dest & "</DestinationPath>", corrupt, Path.Combine(_dir, "in", "offline.ost"), MakeStore("other.ost"))
        Assert.Equal(0, RunStart(settings, {}, output))
        Assert.Contains("corrupt.ost is corrupted", ReadLog())
        ' The corrupt file leaves nothing in dest, and it neither stops the other two conversions
        ' nor changes the exit code from 0.
        Assert.Equal({"offline.pst", "other.pst"}, Directory.GetFiles(dest).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.Equal(4, Subjects(Path.Combine(dest, "other.pst")).Length)
    End Sub

    <Fact>
    Public Sub WithoutLicenceOnlyFreeSettingsMayRun()
        Dim output As String = Nothing
        ' SyncCustomForms is the only setting given besides the destination. With it and no
        ' activation, the start is expected to fail before anything is converted.
        Dim settings = WriteSettings("<DestinationPath>" & Path.Combine(_dir, "dest") & "</DestinationPath><SyncCustomForms>False</SyncCustomForms>",
                                     MakeStore("offline.ost"))
        Assert.Equal(1, RunStart(settings, {}, output))
        Assert.Equal("SyncStartFailed", output.Trim())
        Assert.Contains("The product is not activated", ReadLog())
        Assert.Equal("1", ErrorCount("Activation"))
        Assert.False(IO.File.Exists(Path.Combine(_dir, "dest", "offline.pst")))

        ' This provider reads a Settings.config that holds only an activation code and an empty
        ' source list.
        Dim provider As New FTSettingsProvider(WriteSettings("<ActivationCode>ABC-123</ActivationCode>"), "Ost2")
        Dim common As New FTSyncCommon("Ost2", provider, Nothing)
        FTSyncCommon.oLib4Team = New CLib4Team()
        ' A stored code alone still leaves the state Missing. GetActivationCode(False) returns the
        ' text as stored, while the call without an argument returns something other than that
        ' text.
        Assert.Equal(ActivationStatus.Missing, common.ActivationState())
        Assert.Equal("ABC-123", FTSyncCommon.GetActivationCode(False))
        Assert.NotEqual("ABC-123", FTSyncCommon.GetActivationCode())
    End Sub

    ''' <summary>In the process: the worker's stages, the result handed to FTSyncCommon, and cancelling.</summary>
    <Fact>
    Public Sub RunReportsStagesAndHandsItsResultOrStops()
        Dim offline = MakeStore("offline.ost")
        Dim settings As New FTSettingsProvider(WriteSettings("<DestinationPath>" & Path.Combine(_dir, "dest") & "</DestinationPath>", offline), "Ost2")
        ' The OST manager reads its folder filters from the same settings folder that the provider
        ' uses.
        Dim ostManager As New Ost2Pst.Manager.OstManager(New FolderFilterManager(settings.GetSettingsFolder()))
        Dim stages As New List(Of String)
        Dim common As New FTSyncCommon("Ost2", settings, ostManager)
        Dim finished As New Threading.AutoResetEvent(False)
        Dim worker = common.MainSynchronizer.Worker
        ' Each report is recorded as Stage:FileName. The list is locked because this handler runs
        ' on the worker's thread while the test thread reads the list later.
        AddHandler worker.ProgressChanged, Sub(s, e)
                                               Dim report = CType(e.UserState, ProgressReport)
                                               SyncLock stages
                                                   stages.Add(report.Stage.ToString() & ":" & report.FileName)
                                               End SyncLock
                                           End Sub
        ' An AutoResetEvent clears itself after a successful WaitOne, so the same event serves
        ' both runs below.
        AddHandler worker.RunWorkerCompleted, Sub(s, e) finished.Set()

        ' The worker's handlers then run on its own thread, in order, before it ends.
        Dim context = Threading.SynchronizationContext.Current
        ' The context must be current when the run starts, because a worker of this kind captures
        ' the current context at that point. It is restored in Finally so that this thread keeps
        ' its old context afterwards.
        Threading.SynchronizationContext.SetSynchronizationContext(New InlineContext())
        Try
            common.MainSynchronizer.Synchronize(False)
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(context)
        End Try
        ' The wait is bounded at 120000 ms, two minutes, so a hung run fails the test instead of
        ' blocking it.
        Assert.True(finished.WaitOne(120000))
        Assert.True(common.SyncResultRecieved)
        Assert.Equal(FtSyncStatus.SyncComplete, common.SyncStatus)
        Assert.Equal(0, common.SyncErrors.Failed)
        SyncLock stages
            ' ReadingInitialData carries an empty file name, so the recorded entry ends in the
            ' colon.
            Assert.Contains("ReadingInitialData:", stages)
            Assert.Contains("CopyingNotConItems:offline.pst", stages)
        End SyncLock

        ' This second run starts under the test thread's own context. IsBusy is checked at once,
        ' while the run is still going, and then the run is cancelled.
        common.MainSynchronizer.Synchronize(False)
        Assert.True(common.IsBusy)
        worker.CancelAsync()
        Assert.True(finished.WaitOne(120000))
        ' After a cancel, the status is SyncStopped and both the shared Synchronizing flag and
        ' IsBusy are cleared.
        Assert.Equal(FtSyncStatus.SyncStopped, common.SyncStatus)
        Assert.False(FTSyncCommon.Synchronizing)
        Assert.False(common.IsBusy)
    End Sub

    ''' <summary>
    ''' Post runs the callback at once on the posting thread instead of queuing it to the thread
    ''' pool as the base SynchronizationContext does. Send is inherited.
    ''' </summary>
    Private Class InlineContext
        Inherits Threading.SynchronizationContext

        Public Overrides Sub Post(ByVal d As Threading.SendOrPostCallback, ByVal state As Object)
            d(state)
        End Sub
    End Class

End Class
