Imports Redemption

Namespace Global.JaldaRel.StoreProvider

    ''' <summary>
    ''' One source store (left) opened for a backup and its backup PST (right), with the GUIDs
    ''' that key them in the database and the source file's path.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class FTSyncBEStore

        Private _leftStore As RDOStore
        Private _rightStore As RDOStore
        Private _rightSession As RDOSession

        Friend Sub New(ByVal leftStore As RDOStore, ByVal rightStore As RDOStore, ByVal rightSession As RDOSession,
                       ByVal leftStorePath As String, ByVal srcGuid As Guid, ByVal destGuid As Guid, ByVal nothingChanged As Boolean)
            _leftStore = leftStore
            _rightStore = rightStore
            _rightSession = rightSession
            Me.LeftStorePath = leftStorePath
            Me.SRCGuid = srcGuid
            Me.DESTGuid = destGuid
            Me.NothingChanged = nothingChanged
        End Sub

        Public ReadOnly Property LeftStore() As RDOStore
            Get
                Return _leftStore
            End Get
        End Property

        Public ReadOnly Property RightStore() As RDOStore
            Get
                Return _rightStore
            End Get
        End Property

        Public ReadOnly Property SRCGuid() As Guid
        Public ReadOnly Property DESTGuid() As Guid
        Public ReadOnly Property LeftStorePath() As String

        ''' <summary>
        ''' True when the source file's times are as the last backup left them and its backup
        ''' PST already existed.
        ''' </summary>
        Public ReadOnly Property NothingChanged() As Boolean

        ''' <summary>
        ''' Lets go of both stores and closes the backup PST's session.
        ''' </summary>
        Public Sub Release()
            Global.JaldaRel.PstBackup.FTSyncCommon.ReleaseComObject(_leftStore)
            Global.JaldaRel.PstBackup.FTSyncCommon.ReleaseComObject(_rightStore)
            If _rightSession IsNot Nothing Then
                Try
                    _rightSession.Logoff()
                Catch
                End Try
                Global.JaldaRel.PstBackup.FTSyncCommon.ReleaseComObject(_rightSession)
            End If
        End Sub

    End Class

End Namespace
