' Indexes folder pairs on a second BackgroundWorker while the main synchronization worker keeps
' adding pairs. AddToIndex places a pair on a locked queue and starts the worker if it is idle.
' The worker drains the queue through SyncOutlookFolders, passing the main worker and its DoWork
' arguments so that cancellation reaches both. When the main side has nothing more to add, it
' calls WaitForFinish, which sets FinishedAdding, blocks until the worker reports completion, and
' rethrows any exception the worker captured.
Imports JaldaRel.Log
Imports JaldaRel.Texts
Imports System.ComponentModel
Imports System.Threading
Imports Redemption
Imports JaldaRel.FileSystem

Namespace Synchronization

''' <summary>
''' An immutable record of one pair to index: the direction, both folders, the sync ID and the left
''' store GUID.
''' </summary>
Public Structure IndexingItem
    Public ReadOnly SyncDirection As Short
    Public ReadOnly _leftFolder As RDOFolder
    Public ReadOnly _rightFolder As RDOFolder
    Public ReadOnly _syncId As Integer
    Public ReadOnly LeftStoreGuid As Guid

    Public Sub New(ByVal syncDirection As Short, ByRef LeftFolder As RDOFolder, ByRef RightFolder As RDOFolder, ByVal syncID As Integer, ByVal LeftStoreGUID As Guid)
        Me.SyncDirection = syncDirection
        Me._leftFolder = LeftFolder
        Me._rightFolder = RightFolder
        Me._syncId = syncID
        Me.LeftStoreGuid = LeftStoreGUID
    End Sub
End Structure

Public Class IndexingWorker
    ''' <summary>
    ''' The queue is shared by the adding thread and the worker; every Enqueue and Dequeue runs
    ''' under SyncLock on the queue itself.
    ''' </summary>
    Private queue As New Queue(Of IndexingItem)()

    Private WithEvents worker As BackgroundWorker
    Public Event indexingWorkerCompleted(ByVal exception As Exception)
    Public resultException As Exception

    Private ReadOnly _outlookFoldersSync As FTOutlookFoldersSync
    Private ReadOnly _mainWorker As BackgroundWorker
    Private ReadOnly _mainWorkerE As System.ComponentModel.DoWorkEventArgs
    Private _FinishedAdding As Boolean
    ''' <summary>
    ''' True means no run is active. Run clears it before starting the worker, and both completion
    ''' handlers set it back.
    ''' </summary>
    Private _indexingCompleted As Boolean = True

    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return Not Me.IndexingCompleted
        End Get
    End Property

    Public Sub New(ByVal outlookFoldersSync As FTOutlookFoldersSync, ByVal mainWorker As BackgroundWorker, ByVal mainWorkerE As System.ComponentModel.DoWorkEventArgs)
        Me._outlookFoldersSync = outlookFoldersSync
        Me._mainWorker = mainWorker
        Me._mainWorkerE = mainWorkerE
        Me.worker = New BackgroundWorker()
        Me.worker.WorkerSupportsCancellation = True
        AddHandler indexingWorkerCompleted, AddressOf worker_indexingWorkerCompleted
    End Sub

    Private Property FinishedAdding() As Boolean
        Get
            Return Me._FinishedAdding
        End Get
        Set(ByVal value As Boolean)
            Me._FinishedAdding = value
        End Set
    End Property

    Private Property IndexingCompleted() As Boolean
        Get
            Return Me._indexingCompleted
        End Get
        Set(ByVal value As Boolean)
            Me._indexingCompleted = value
        End Set
    End Property

    Public Sub AddToIndex(ByVal SyncDirection As Short, ByRef LeftFolder As RDOFolder, ByRef RightFolder As RDOFolder, ByVal syncID As Integer, ByVal LeftStoreGUID As Guid)
        SyncLock queue
            queue.Enqueue(New IndexingItem(SyncDirection, LeftFolder, RightFolder, syncID, LeftStoreGUID))
        End SyncLock

        Try
            FTLog.Debug("Indexing Thread: New Folder Pair Enqueued " & "(" & CType(LeftFolder, RDOFolder2).FolderPath & ", " & CType(RightFolder, RDOFolder2).FolderPath & ") Items in Queue = " & queue.Count.ToString())
        Catch
        End Try
        ' Run is tried after every add; it does nothing while a run is already active.
        Run()
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork

        Try
            ' The loop continues while the queue has items or WaitForFinish has not yet been
            ' called, so an empty queue alone does not end the run.
            While (queue.Count > 0 Or (Not (FinishedAdding)))
                Dim item As Nullable(Of IndexingItem) = Nothing

                SyncLock queue
                    If queue.Count > 0 Then
                        Try
                            item = queue.Dequeue()
                            FTLog.Debug("Indexing Thread: Folder Pair Dequeued " & "(" & CType(item.Value._leftFolder, RDOFolder2).FolderPath & ", " & CType(item.Value._rightFolder, RDOFolder2).FolderPath & ") Items in Queue = " & queue.Count.ToString())
                        Catch
                        End Try

                    End If
                End SyncLock


                If item IsNot Nothing Then

                    Try
                        FTLog.Debug("Indexing Thread: Starting Indexng for folder Pair " & "(" & CType(item.Value._leftFolder, RDOFolder2).FolderPath & ", " & CType(item.Value._rightFolder, RDOFolder2).FolderPath & ") Items in Queue = " & queue.Count.ToString())
                    Catch
                    End Try
                    ' A False result from SyncOutlookFolders cancels this worker and stops
                    ' processing; any pairs still queued stay in the queue.
                    If Not (_outlookFoldersSync.SyncOutlookFolders(item.Value.SyncDirection, item.Value._leftFolder, item.Value._rightFolder, item.Value._syncId, item.Value.LeftStoreGuid, _mainWorker, _mainWorkerE)) Then

                        e.Cancel = True
                        Exit While
                    End If
                End If
                ' Cancellation of the main worker is copied to both the main DoWork arguments and
                ' this worker's arguments before the loop exits.
                If _mainWorker.CancellationPending Then
                    _mainWorkerE.Cancel = True
                    e.Cancel = True

                    Exit While
                End If
            End While
        Catch ex As FTDiskSpaceException
            RaiseEvent indexingWorkerCompleted(ex)
            Exit Sub
        Catch ex As Exception
            FTLog.Error(String.Format(LogTexts.Errors_IndexingCriticalFailure, ex.Message))
            RaiseEvent indexingWorkerCompleted(ex)
            Exit Sub
        End Try
        FTLog.Debug("Indexing Thread: All queue items have been processed. Quiting...")

        ' A normal finish reports Nothing, which clears any exception stored by an earlier run.
        RaiseEvent indexingWorkerCompleted(Nothing)
    End Sub

    Private Sub Run()
        ' The worker starts only when no run is active, the queue is non-empty, the main worker is
        ' not cancelling and the BackgroundWorker is idle. If RunWorkerAsync throws, the flag is
        ' restored so a later add can retry.
        If (Me.IndexingCompleted AndAlso (Me.queue.Count > 0 And Not _mainWorker.CancellationPending And Not (Me.worker.IsBusy))) Then
            Try
                Me.IndexingCompleted = False
                Me.worker.RunWorkerAsync()
            Catch ex As Exception
                Me.IndexingCompleted = True
            End Try
        End If
    End Sub

    Public Sub WaitForFinish()
        ' FinishedAdding is never reset, so any run started after this point ends as soon as the
        ' queue is empty. If no run was ever started, IndexingCompleted is still True and the 500
        ' ms polling loop returns at once.
        FinishedAdding = True
        FTLog.Debug("Indexing Thread: Main synchronization thread informed that it's waiting for indexing to complete.")
        While (Not (IndexingCompleted))
            System.Threading.Thread.Sleep(500)
        End While
        FTLog.Debug("Indexing Thread: Indexing has been complete. Returning to Main synchronization thread.")
        If Me.resultException IsNot Nothing Then
            Throw Me.resultException
        End If
    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        Me.IndexingCompleted = True
    End Sub

    Private Sub worker_indexingWorkerCompleted(ByVal result As Exception)
        Me.resultException = result
        Me.IndexingCompleted = True
    End Sub
End Class
End Namespace
