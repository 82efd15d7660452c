Imports System.IO

''' <summary>
''' Builds the full directory list once with ScanAllDirectories, then SearchFiles works through it
''' in batches, remembering where the last batch stopped.
''' </summary>
Public Class OutlookFileSearcher

    Private ReadOnly _fileExtension As String
    Private ReadOnly _directoriesStore As List(Of String)

    ''' <summary>
    ''' While false, calls with a root directory append to the store instead of clearing it, which
    ''' lets the all-drives scan collect every drive.
    ''' </summary>
    Private _resetFlag As Boolean
    Private _lastSearchDirectoryIndex As Integer

    Public Sub New(ByVal fileExtension As String)
        _fileExtension = fileExtension
        _directoriesStore = New List(Of String)
        _resetFlag = True
        _lastSearchDirectoryIndex = 0
    End Sub

    Public ReadOnly Property AllDirectoriesCount() As Integer
        Get
            Return _directoriesStore.Count
        End Get
    End Property

    Public ReadOnly Property DirectoriesLeftCount() As Integer
        Get
            Return _directoriesStore.Count - _lastSearchDirectoryIndex
        End Get
    End Property

    Public Sub ScanAllDirectories()
        ScanAllDirectories(Nothing)
    End Sub

    ''' <summary>
    ''' Breadth-first walk: the store itself acts as the queue, and index points to the directory
    ''' whose subdirectories are read next.
    ''' </summary>
    Public Sub ScanAllDirectories(ByVal rootDirectory As String)
        If String.IsNullOrEmpty(rootDirectory) Then

            'Clear all directories before scanning from 0 
            _directoriesStore.Clear()
            'Disable reset flag because this is first scanning operation
            _resetFlag = False

            'No root directory, so look through all drives
            Dim drives() As String = System.Environment.GetLogicalDrives()
            For Each drive In drives
                'Add directory and all subdirectories to the list
                ScanAllDirectories(drive)
            Next
            _resetFlag = True
            Return
        End If

        If _resetFlag Then
            _directoriesStore.Clear()
        End If

        'Add new root directory
        _directoriesStore.Add(rootDirectory)

        Dim index As Integer = _directoriesStore.Count - 1
        Dim directories() As String = TryToReadDirectory(rootDirectory)

        'While stack is note empty we must look through all directories while we do not find all subdirectories
        While (directories IsNot Nothing AndAlso directories.Length > 0) OrElse _directoriesStore.Count > index + 1
            If directories IsNot Nothing AndAlso directories.Length > 0 Then
                _directoriesStore.AddRange(directories)
            End If
            'Begin to scan next directory from index
            index += 1

            directories = TryToReadDirectory(_directoriesStore.Item(index))
        End While
        'Reset last search directory index now we can safely search to the end of the list
        _lastSearchDirectoryIndex = 0
    End Sub

    Public Function SearchFiles() As List(Of String)
        Return SearchFiles(0)
    End Function

    ''' <summary>
    ''' A range of 0 or less means every remaining directory; a range above the remaining count is
    ''' cut down to it. With 10 directories left and range 4, indexes 0 to 3 are searched and the
    ''' next call starts at 4.
    ''' </summary>
    Public Function SearchFiles(ByVal range As Integer) As List(Of String)

        Dim result = New List(Of String)
        If Me.DirectoriesLeftCount < 1 Then Return result

        ' A range of 0 also gives -1 here, so it searches everything that is left.
        Dim end_ As Integer = range - 1
        'If range is negative, set end to the last element in the list
        If end_ < 0 Then end_ = Me.DirectoriesLeftCount - 1
        'End must be in the list and in the range
        If range > Me.DirectoriesLeftCount Then
            end_ = Me.DirectoriesLeftCount - 1
        End If

        end_ += _lastSearchDirectoryIndex

        'Search in directories from begin and to end
        For index As Integer = _lastSearchDirectoryIndex To end_
            ' An exception skips the rest of that directory; paths already added from it stay in
            ' the result.
            Try
                For Each filePath In Directory.GetFiles(_directoriesStore.Item(index))
                    If ConnectedOstManager.GetOutlookFileType(filePath) = Data.Enums.OutlookFileType.DownloadableOstFile Then

                        result.Add(filePath)
                    End If
                Next
            Catch
            End Try
        Next
        'Update last search directory index
        _lastSearchDirectoryIndex = end_ + 1
        Return result
    End Function

    ''' <summary>
    ''' Any error, such as denied access or a vanished directory, returns Nothing, which the scan
    ''' treats as having no subdirectories.
    ''' </summary>
    Private Function TryToReadDirectory(ByVal directoryToSearchIn As String) As String()
        Try
            Return Directory.GetDirectories(directoryToSearchIn)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
