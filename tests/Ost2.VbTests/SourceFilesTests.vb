Imports System.Drawing
Imports System.Windows.Forms
Imports JaldaRel.CustomUI
Imports JaldaRel.Helpers
Imports JaldaRel.PstBackup

Public Class SourceFilesTests

    Private Shared Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ost2-sources-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' VB array bounds are inclusive, so New Byte(kb * 1024 - 1) holds exactly kb KB of zeros.
    ''' </summary>
    Private Shared Function WriteFile(ByVal dir As String, ByVal name As String, ByVal kb As Integer) As String
        Dim file = Path.Combine(dir, name)
        IO.File.WriteAllBytes(file, New Byte(kb * 1024 - 1) {})
        Return file
    End Function

    <Fact>
    Public Sub ListSplitsByConnectionAndSharesProgressBySize()
        Dim dir = NewFolder()
        Dim first = WriteFile(dir, "first.ost", 1)
        Dim second = WriteFile(dir, "second.pst", 1)
        Dim third = WriteFile(dir, "third.ost", 4)
        Dim list As New SourceFilesList()
        ' The flag marks a file as connected: only second.pst is passed True, and
        ' GetConnectedFiles returns only that file.
        list.Add(New FilesToConvert(first, False))
        list.Add(New FilesToConvert(second, True))
        list.Add(New FilesToConvert(third, False))

        ' ToString gives the full path of the first file, and the indexer below looks files up by
        ' full path.
        Assert.Equal(first, list.ToString())
        Assert.Equal("second.pst", list(second).FileName)
        Assert.Equal({second}, list.GetConnectedFiles.Select(Function(f) f.FileFullPath))
        Assert.Equal({first, third}, list.GetNotConnectedFiles.Select(Function(f) f.FileFullPath))

        ' 1, 1 and 4 KB of 6 KB: 17, 17 + 17 and 34 + 67 = 101, which the last file brings back to 100.
        list.CalculatePercentageValues()
        Assert.Equal(Of Byte)({17, 34, 100}, list.Select(Function(f) f.PercentageValue))
        ' The total is 1 + 1 + 4 KB.
        Assert.Equal(6, list.GetAllFilesSizesInKb)
    End Sub

    <Fact>
    Public Sub EmptyListGivesEmptyString()
        Dim list As New SourceFilesList()
        Assert.Equal(String.Empty, list.ToString())
        ' On an empty list, CalculatePercentageValues is expected to finish without error even
        ' though the total size is zero.
        list.CalculatePercentageValues()
        Assert.Equal(0, list.GetAllFilesSizesInKb)
    End Sub

    <Fact>
    Public Sub OstListRowsShowFilterAndMissingFiles()
        Dim dir = NewFolder()
        Dim settingsFolder = Path.Combine(dir, "Settings")
        Dim filtered = WriteFile(dir, "filtered.ost", 1)
        Dim plain = WriteFile(dir, "plain.ost", 1)
        Dim missing = Path.Combine(dir, "gone", "missing.ost")
        Dim filters As New FolderFilterManager(settingsFolder)
        ' A filter for filtered.ost that excludes Inbox is saved to the settings folder that
        ' GetOstList is given.
        filters.Filters.StoreFilters.Add(New StoreFilters With {.StorageID = filtered})
        filters.Filters(filtered).Add("Inbox", False)
        filters.Save()

        Dim list As New SourceFilesList()
        For Each file In {filtered, plain, missing}
            ' All three sources are not connected, and missing.ost points into a folder that was
            ' never created.
            list.Add(New FilesToConvert(file, False))
        Next
        Dim manager As New NotConnectedOstManager(list)
        ' "in" is the word that joins file name and folder in the second column, as the last
        ' assertion shows.
        Dim rows = manager.GetOstList(list, settingsFolder, "in", New Bitmap(16, 16))

        Assert.Equal({filtered, plain, missing}, rows.Select(Function(r) CStr(r.Tag)))
        ' A store with a saved filter shows an indeterminate box, while a plain or missing store
        ' is fully checked.
        Assert.Equal({"Indeterminate", "Checked", "Checked"}, rows.Select(Function(r) CheckBoxOf(r).CheckState.ToString()))
        ' The button in the third column is disabled only for the file that does not exist.
        Assert.Equal({True, True, False}, rows.Select(Function(r) ButtonOf(r).Enabled))
        Dim row = DirectCast(rows(2), ListViewItem)
        Assert.Equal(missing, row.ToolTipText)
        Assert.Equal("missing.ost", CheckBoxOf(rows(2)).Text)
        Assert.Equal("missing.ost in " & Path.Combine(dir, "gone"), row.SubItems(1).Text)
    End Sub

    ''' <summary>
    ''' Each cell is a ListViewSubItemEx holding a control: column 0 holds a check box and column 2
    ''' a button.
    ''' </summary>
    Private Shared Function CellControl(ByVal row As ListViewItemEx, ByVal index As Integer) As Control
        Return DirectCast(DirectCast(row, ListViewItem).SubItems(index), ListViewSubItemEx).Control
    End Function

    Private Shared Function CheckBoxOf(ByVal row As ListViewItemEx) As CheckBox
        Return DirectCast(CellControl(row, 0), CheckBox)
    End Function

    Private Shared Function ButtonOf(ByVal row As ListViewItemEx) As Button
        Return DirectCast(CellControl(row, 2), Button)
    End Function

End Class
