Imports JaldaRel.PstBackup
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Tests that change the stand-in profile (a file per process) run one at a time in this collection.
''' </summary>
<Collection("StubProfile")>
Public Class PstAttachTests

    <Fact>
    Public Sub ConnectPstAddsFilesToProfileAndShowsTheirInboxes()
        Dim dir = Path.Combine(Path.GetTempPath(), "ost2-attach-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Random suffixes keep the store names, and so the Inbox parents checked below, apart from
        ' other runs.
        Dim names = {"Attached A " & Guid.NewGuid().ToString("N"), "Attached B " & Guid.NewGuid().ToString("N")}
        Dim files As New ArrayList()
        For Each name In names
            Dim file = Path.Combine(dir, name & ".pst")
            Dim session As New Redemption.RDOSession()
            ' ValidateIPMTree gives each new file its standard folders, among them the Inbox the
            ' explorer check looks for.
            session.LogonPstStore(file, Nothing, name).ValidateIPMTree()
            ' Logging off lets go of the file before ConnectPst attaches it.
            session.Logoff()
            files.Add(file)
        Next

        Try
            PstFileAddToOutlookManager.ConnectPst(files)

            Dim profile As New Redemption.RDOSession()
            profile.Logon()
            Dim attached = profile.Stores.Cast(Of Redemption.RDOStore)().OfType(Of Redemption.RDOPstStore)().Select(Function(s) s.PstPath).ToList()
            profile.Logoff()
            ' Subset checks that every file passed in is now a PST store in the profile; other
            ' stores may be there as well.
            Assert.Subset(New HashSet(Of String)(attached), New HashSet(Of String)(files.Cast(Of String)()))

            Dim explorer = New Outlook.Application().ActiveExplorer()
            Assert.NotNull(explorer)
            Assert.True(explorer.ActivateCount > 0)
            ' Each attached store's Inbox was selected, which expands its tree.
            Dim shownInboxes = explorer.ShownFolders.Where(Function(f) f.Name = "Inbox").Select(Function(f) CType(f.Parent, Outlook.MAPIFolder).Name)
            Assert.Subset(New HashSet(Of String)(shownInboxes), New HashSet(Of String)(names))
        Finally
            ' The profile is put back to every path except the two attached here, even when an
            ' assertion fails.
            Redemption.StubStore.Profile.Save(Redemption.StubStore.Profile.StorePaths().Where(Function(p) Not files.Contains(p)).ToList())
        End Try
    End Sub

End Class
