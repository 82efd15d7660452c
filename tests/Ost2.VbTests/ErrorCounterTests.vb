Imports JaldaRel.SettingsProvider.Settings

Public Class ErrorCounterTests

    ''' <summary>
    ''' Runs in a fresh AppDomain: new shared state, as in a new process, and no other test's
    ''' product short name.
    ''' </summary>
    Public Class Counter
        Inherits MarshalByRefObject

        ''' <summary>
        ''' The settings provider for the short name is created before FTErrorCounter.Default is
        ''' touched. A negative value only reads.
        ''' </summary>
        Public Function SaveAndRead(ByVal settingsFile As String, ByVal shortName As String, ByVal value As Integer) As Integer
            Dim p As New FTSettingsProvider(settingsFile, shortName)
            If value >= 0 Then
                FTErrorCounter.Default.Other = value
                FTErrorCounter.Default.Save()
            End If
            Return FTErrorCounter.Default.Other
        End Function
    End Class

    ''' <summary>
    ''' Counter derives from MarshalByRefObject, so the call runs inside the new domain. Unloading
    ''' it afterwards discards its shared state, so the second call reads the counter back from the
    ''' file and not from memory.
    ''' </summary>
    Private Shared Function InNewDomain(ByVal settingsFile As String, ByVal shortName As String, ByVal value As Integer) As Integer
        Dim domain = AppDomain.CreateDomain(shortName, Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        Try
            Dim c = CType(domain.CreateInstanceAndUnwrap(GetType(Counter).Assembly.FullName, GetType(Counter).FullName), Counter)
            Return c.SaveAndRead(settingsFile, shortName, value)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    <Fact>
    Public Sub SavedCounterLandsInProductSettingsFolderAndReadsBack()
        ' A unique short name gives the counter its own folder under ApplicationData.
        Dim shortName = "Ost2Counter" & Guid.NewGuid().ToString("N")
        Dim settingsFile = Path.Combine(Path.GetTempPath(), shortName & ".config")

        InNewDomain(settingsFile, shortName, 3)

        Dim counterFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex", shortName, "Settings", "ErrorCounter.config")
        Assert.Contains("<Other>3</Other>", File.ReadAllText(counterFile))
        ' Passing -1 only reads, so the 3 must come from the saved file.
        Assert.Equal(3, InNewDomain(settingsFile, shortName, -1))
    End Sub

End Class
