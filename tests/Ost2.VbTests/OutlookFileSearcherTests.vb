Imports JaldaRel.PstBackup

Public Class OutlookFileSearcherTests

    <Fact>
    Public Sub ScanThenSearchInBatchesFindsConvertibleOstFilesOnly()
        Dim root = Path.Combine(Path.GetTempPath(), "ost2-scan-" & Guid.NewGuid().ToString("N"))
        ' Scanning root covers four directories: root, a, a\b and c.
        Directory.CreateDirectory(Path.Combine(root, "a", "b"))
        Directory.CreateDirectory(Path.Combine(root, "c"))
        Dim mail = Path.Combine(root, "a", "mail.ost")
        Dim deep = Path.Combine(root, "a", "b", "deep.OST")
        File.WriteAllText(mail, "store")
        File.WriteAllText(deep, "store")
        File.WriteAllText(Path.Combine(root, "archive.pst"), "store")
        File.WriteAllText(Path.Combine(root, "c", "notes.txt"), "text")
        ' A zero-byte .ost is created on purpose; the search must not return it.
        File.WriteAllText(Path.Combine(root, "c", "empty.ost"), String.Empty)

        Dim searcher As New OutlookFileSearcher(".ost")
        searcher.ScanAllDirectories(root)
        Assert.Equal(4, searcher.AllDirectoriesCount)
        Assert.Equal(4, searcher.DirectoriesLeftCount)

        ' A batch of 3 leaves one directory. A call with no argument takes the rest, and a call
        ' with none left returns an empty list.
        Dim found = searcher.SearchFiles(3)
        Assert.Equal(1, searcher.DirectoriesLeftCount)
        found.AddRange(searcher.SearchFiles())
        Assert.Equal(0, searcher.DirectoriesLeftCount)
        Assert.Empty(searcher.SearchFiles(2))

        ' deep.OST is found, so the extension match ignores case.
        Assert.Equal({deep, mail}, found.OrderBy(Function(f) f))

        ' A second scan of a root replaces the list and starts the batches again.
        searcher.ScanAllDirectories(Path.Combine(root, "a"))
        ' Scanning "a" covers only a and a\b.
        Assert.Equal(2, searcher.AllDirectoriesCount)
        Assert.Equal({deep, mail}, searcher.SearchFiles().OrderBy(Function(f) f))
    End Sub

End Class
