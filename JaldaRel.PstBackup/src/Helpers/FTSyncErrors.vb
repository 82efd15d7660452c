Namespace Global.JaldaRel.Helpers

    ''' <summary>
    ''' The result of one run: stores backed up, stores that failed, and the number of errors
    ''' logged.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class FTSyncErrors
        Public Succeed As Integer
        Public Failed As Integer
        Public Errors As Integer
        Public FailedStores As New List(Of FTFailedStore)
    End Class

    ''' <summary>
    ''' A store whose backup failed, with the message and how many runs in a row it has failed.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class FTFailedStore
        Public ReadOnly StoreGuid As Guid
        Public ReadOnly StorePath As String
        Public ReadOnly Message As String
        Public ReadOnly ErrorCount As Integer

        Public Sub New(ByVal storeGuid As Guid, ByVal storePath As String, ByVal message As String, ByVal errorCount As Integer)
            Me.StoreGuid = storeGuid
            Me.StorePath = storePath
            Me.Message = message
            Me.ErrorCount = errorCount
        End Sub
    End Class

End Namespace
