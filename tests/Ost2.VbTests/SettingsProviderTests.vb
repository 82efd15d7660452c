Imports System.Collections.Specialized
Imports System.Xml
Imports JaldaRel.SettingsProvider.Settings

Public Class SettingsProviderTests

    ''' <summary>
    ''' Each call makes a new temp folder, so the two tests never share a file.
    ''' </summary>
    Private Shared Function WriteSettings(ByVal mainSettings As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ost2-settings-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file = Path.Combine(dir, "Settings.config")
        IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?><Settings><MainSettings>" & mainSettings & "</MainSettings></Settings>")
        Return file
    End Function

    <Fact>
    Public Sub ReadsFileOverDefaultsAndAnswersFilters()
        ' FailuresLimit holds text that is not a number, and the OST list has a padded name and a
        ' duplicate.
        Dim file = WriteSettings("<DestinationPath>/backup/dest</DestinationPath><CreateDestinationPath>False</CreateDestinationPath>" &
                                 "<SyncInLastMonths>6</SyncInLastMonths><FailuresLimit>many</FailuresLimit>" &
                                 "<OSTToConvert><OST>a.ost</OST><OST> b.ost </OST><OST>a.ost</OST></OSTToConvert>")
        Dim p As New FTSettingsProvider(file, "Ost2")

        Assert.Equal("/backup/dest", p("DestinationPath").Value)
        Assert.Equal(False, p("CreateDestinationPath").Value)
        Assert.Equal(6, p("SyncInLastMonths").Value)
        ' The unreadable "many" falls back to the default of 10, and the setting then reports
        ' itself as default.
        Assert.Equal(10, p("FailuresLimit").Value)
        Assert.True(p("FailuresLimit").IsDefault)
        ' The list comes back trimmed, with the duplicate dropped, in first-seen order.
        Assert.Equal({"a.ost", "b.ost"}, CType(p("OSTToConvert").Value, StringCollection).Cast(Of String)())
        ' Settings that are absent from the file take their defaults: SyncPrivateItems is True and
        ' SkipFolders is empty.
        Assert.Equal(True, p("SyncPrivateItems").Value)
        Assert.Empty(CType(p("SkipFolders").Value, StringCollection))

        Assert.False(p.FreeParamsOnly())
        Assert.False(p.AllFiltersOff())
        Assert.False(p.GlobalFiltersOff())
        Dim filters = p.GetItemsFilters()
        ' The map is true where a filter is active. SyncInLastMonths is set to 6, while
        ' SyncInLastMonthsMails is absent and SyncPrivateItems at True filters nothing.
        Assert.True(filters("SyncInLastMonths"))
        Assert.False(filters("SyncInLastMonthsMails"))
        Assert.False(filters("SyncPrivateItems"))
    End Sub

    <Fact>
    Public Sub SavesChangedFreeSettingsAndReloadsThem()
        Dim file = WriteSettings("<DestinationPath>/old</DestinationPath><SkipNonLocalOSTs>False</SkipNonLocalOSTs>" &
                                 "<OSTToConvert><OST>a.ost</OST></OSTToConvert>")
        Dim p As New FTSettingsProvider(file, "Ost2")
        ' A destination, SkipNonLocalOSTs at False and one source keep the file within the free
        ' settings.
        Assert.True(p.FreeParamsOnly())

        p("DestinationPath").Value = "/new"
        p("SkipNonLocalOSTs").Value = True
        p("OSTToConvert").Value = New StringCollection()
        p("SyncInLastMonths").Value = 3
        p.Save()

        Dim doc As New XmlDocument()
        doc.Load(file)
        Assert.Equal("/new", doc.SelectSingleNode("Settings/MainSettings/DestinationPath").InnerText)
        Assert.Equal("True", doc.SelectSingleNode("Settings/MainSettings/SkipNonLocalOSTs").InnerText)
        ' An empty source list is saved as a single asterisk.
        Assert.Equal("*", doc.SelectSingleNode("Settings/MainSettings/OSTToConvert").InnerText)
        ' SyncInLastMonths, set to 3 before Save, is expected to have no element in the saved
        ' file.
        Assert.Null(doc.SelectSingleNode("Settings/MainSettings/SyncInLastMonths"))

        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("/new", "/changed"))
        ' Reload reads the edited file again, so the change made by hand shows up.
        p.Reload()
        Assert.Equal("/changed", p("DestinationPath").Value)
        Assert.Equal(True, p("SkipNonLocalOSTs").Value)
        Assert.Equal({"*"}, CType(p("OSTToConvert").Value, StringCollection).Cast(Of String)())
        ' The absent element reads back as 0. Together with the asterisk source list, this makes
        ' AllFiltersOff and GlobalFiltersOff true.
        Assert.Equal(0, p("SyncInLastMonths").Value)
        Assert.True(p.AllFiltersOff())
        Assert.True(p.GlobalFiltersOff())
    End Sub

End Class
