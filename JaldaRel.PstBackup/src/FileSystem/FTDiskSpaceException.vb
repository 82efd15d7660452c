Namespace Global.JaldaRel.FileSystem

    ''' <summary>
    ''' Thrown when the destination disk is full (MAPI_E_NOT_ENOUGH_DISK); it ends the whole run.
    ''' </summary>
    <Serializable>
    Public Class FTDiskSpaceException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

End Namespace
