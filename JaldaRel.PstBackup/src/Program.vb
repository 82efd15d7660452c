Imports JaldaRel.Helpers
Imports JaldaRel.Licensing.Wrapper
Imports JaldaRel.PstBackup.Data.Classes
Imports JaldaRel.PstBackup.Data.Enums
Imports JaldaRel.SettingsProvider.Settings

''' <summary>
''' The start: one backup run with the settings file given as the only argument (else the
''' settings provider's own default place). Prints the final status and the files written and
''' exits 0 only when the run is complete.
''' </summary>
Public Module Program

    Public Function Main(ByVal args() As String) As Integer
        Dim settings As New FTSettingsProvider(If(args.Length > 0, args(0), Nothing), "Ost2")
        FTSyncCommon.oLib4Team = New CLib4Team()
        Dim ostManager As Ost2Pst.Interfaces.IOstManager = New Ost2Pst.Manager.OstManager(New FolderFilterManager(settings.GetSettingsFolder()))
        Dim syncCommon As New FTSyncCommon("Ost2", settings, ostManager)
        Dim finished As New Threading.ManualResetEvent(False)
        Dim result As ConvertResult = Nothing

        AddHandler syncCommon.MainSynchronizer.Worker.RunWorkerCompleted,
            Sub(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs)
                If Not e.Cancelled AndAlso e.Error Is Nothing Then result = CType(e.Result, ConvertResult)
                finished.Set()
            End Sub
        syncCommon.MainSynchronizer.Synchronize(False)
        finished.WaitOne()

        Console.WriteLine(syncCommon.SyncStatus.ToString())
        If result IsNot Nothing AndAlso result.FileNamesList IsNot Nothing Then
            For Each fileName As String In result.FileNamesList
                Console.WriteLine(fileName)
            Next
        End If
        Return If(syncCommon.SyncStatus = FtSyncStatus.SyncComplete, 0, 1)
    End Function

End Module
