Namespace Global.JaldaRel.Helpers

    Public NotInheritable Class FTComObjects

        ''' <summary>
        ''' Releases a COM object (a no-op for any other object) and clears the caller's variable.
        ''' </summary>
        Public Shared Sub ReleaseComObject(ByRef reference As Object)
            Global.JaldaRel.PstBackup.FTSyncCommon.ReleaseComObject(reference)
        End Sub

    End Class

End Namespace
