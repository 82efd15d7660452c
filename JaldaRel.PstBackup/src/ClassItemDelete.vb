' Describes one deleted item and its paired counterpart: the entry IDs of the item and its pair,
' the folder and paired-folder entry IDs, the folder ID, store GUID, subject, company name, and a
' Checked selection flag. Like ClassItem, it is pure data with pass-through properties, and its
' constructor takes only the filter hash.
Imports System.Runtime.InteropServices

<System.Runtime.InteropServices.ComVisible(False)> Public Class ClassItemDelete

    ''' <summary>
    ''' Every string field starts as an empty string and the store GUID starts as Guid.Empty, so an
    ''' unset instance never returns Nothing for these. FolderID starts at zero.
    ''' </summary>
    Private _DeletedItemEntryID As String = ""
    Private _PairItemEntryID As String = ""
    Private _storeGuid As Guid = Guid.Empty
    Private _Subject As String = ""
    Private _FolderID As Long
    Private _FolderEntryID As String = ""
    Private _PairFolderEntryID As String = ""
    Private _CompanyName As String = ""
    ''' <summary>
    ''' Checked defaults to True, so a new deletion entry is selected until a caller clears the
    ''' flag.
    ''' </summary>
    Private _Checked As Boolean = True
    Private filterHashValue As String

    Public Property FilterHash() As String
        Get
            Return Me.filterHashValue
        End Get
        Set(ByVal value As String)
            Me.filterHashValue = value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return _CompanyName
        End Get
        Set(ByVal value As String)
            _CompanyName = value
        End Set
    End Property

    Public Property Checked() As Boolean
        Get
            Return _Checked
        End Get
        Set(ByVal value As Boolean)
            _Checked = value
        End Set
    End Property

    Public Property DeletedItemEntryID() As String
        Get
            Return _DeletedItemEntryID
        End Get
        Set(ByVal value As String)
            _DeletedItemEntryID = value
        End Set
    End Property

    Public Property StoreGUID() As Guid
        Get
            Return Me._storeGuid
        End Get
        Set(ByVal value As Guid)
            Me._storeGuid = value
        End Set
    End Property

    Public Property PairItemEntryID() As String
        Get
            Return _PairItemEntryID
        End Get
        Set(ByVal value As String)
            _PairItemEntryID = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            _Subject = value
        End Set
    End Property

    Public Property FolderID() As Long
        Get
            Return _FolderID
        End Get
        Set(ByVal value As Long)
            _FolderID = value
        End Set
    End Property

    Public Property FolderEntryID() As String
        Get
            Return _FolderEntryID
        End Get
        Set(ByVal value As String)
            _FolderEntryID = value
        End Set
    End Property

    Public Property PairFolderEntryID() As String
        Get
            Return _PairFolderEntryID
        End Get
        Set(ByVal value As String)
            _PairFolderEntryID = value
        End Set
    End Property

    ''' <summary>
    ''' Only the filter hash is needed at construction; the other properties stay at their defaults
    ''' until they are assigned.
    ''' </summary>
    Public Sub New(ByVal filterHashValue As String)
        Me.filterHashValue = filterHashValue
    End Sub

End Class
