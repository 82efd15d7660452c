Namespace Global.JaldaRel.Stats

    ''' <summary>
    ''' Counters of one run, for all stores (Totals) and for each source store.
    ''' </summary>
    Public NotInheritable Class FTStatistics

        Private Shared ReadOnly _stores As New Dictionary(Of Guid, StatItem)
        Private Shared ReadOnly _totals As New StatItem

        Public Shared ReadOnly Property Totals() As StatItem
            Get
                Return _totals
            End Get
        End Property

        ''' <summary>
        ''' The counters of a store, created on first use; the same object on every call.
        ''' </summary>
        Public Shared Function Store(ByVal storeGuid As Guid) As StatItem
            SyncLock _stores
                Dim item As StatItem = Nothing
                If Not _stores.TryGetValue(storeGuid, item) Then
                    item = New StatItem
                    _stores.Add(storeGuid, item)
                End If
                Return item
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' One set of run counters.
    ''' </summary>
    Public Class StatItem
        Public TotalFoldersCount As Long
        Public TotalItemsFoundCount As Long
        Public TotalCustomFormsCount As Long
        Public NewItemsCount As Long
        Public ChangedItemsCount As Long
        Public DeletedItemsCount As Long
        Public ErrItemsCount As Long
    End Class

End Namespace
