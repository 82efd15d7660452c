''' <summary>
''' Holds a store GUID, a left and a right entry ID and a folder number, all set by the constructor
''' and changeable later through their setters. It also holds an item count that starts at 0 and
''' changes only when a caller assigns it. The constructor assigns through the properties, so any
''' logic added to a setter also runs at construction. Empty or Nothing entry IDs are kept as given.
''' </summary>
Public Class FTFoldersPair

    Public Sub New(ByVal StoreGUID As Guid, ByVal EntryIDLeft As String, ByVal EntryIDRight As String, ByVal FolderID As Integer)
        Me.StoreGUID = StoreGUID
        Me.EntryIDLeft = EntryIDLeft
        Me.EntryIDRight = EntryIDRight
        Me.FolderID = FolderID

    End Sub

    Public Property EntryIDLeft() As String
        Get
            Return _EntryIDLeft
        End Get
        Set(ByVal value As String)
            _EntryIDLeft = value
        End Set
    End Property
    Private _EntryIDLeft As String
    Public Property EntryIDRight() As String
        Get
            Return _EntryIDRight
        End Get
        Set(ByVal value As String)
            _EntryIDRight = value
        End Set
    End Property
    Private _EntryIDRight As String
    Public Property StoreGUID() As System.Guid
        Get
            Return _storeGuid
        End Get
        Set(ByVal value As System.Guid)
            _storeGuid = value
        End Set
    End Property
    Private _storeGuid As System.Guid

    Public Property FolderID() As Integer
        Get
            Return _FolderID
        End Get
        Set(ByVal value As Integer)
            _FolderID = value
        End Set
    End Property
    Private _FolderID As Integer

    Public Property ItemsCount() As Integer
        Get
            Return _ItemsCount
        End Get
        Set(ByVal value As Integer)
            _ItemsCount = value
        End Set
    End Property
    Private _ItemsCount As Integer = 0

End Class
