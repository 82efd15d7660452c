' Holds the data for one item as a plain bag of properties: the item's and its counterpart's entry
' IDs, the left and right subjects and company names, the folder identifiers for both sides, and
' flags such as Checked, UnRead and Tag. There is no validation or computation. Every property
' stores and returns its field unchanged, so callers are responsible for keeping values such as
' EntryID and PairEntryID consistent. The only input the constructor requires is the filter hash.
Imports System.Runtime.InteropServices

''' <summary>
''' ComVisible(False) keeps this type out of COM type export even when the assembly itself is
''' COM-visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class ClassItem

    ''' <summary>
    ''' The identifier, subject and company strings start as empty strings, so reading them before
    ''' assignment gives "" rather than Nothing. The folder entry IDs and MessageClass have no
    ''' initializer and start as Nothing.
    ''' </summary>
    Private _EntryID As String = ""
    Private _StoreGUID As Guid = Guid.Empty
    Private _PairEntryID As String = ""
    Private _LeftSubject As String = ""
    Private _RightSubject As String = ""
    Private _LeftCompanyName As String = ""
    Private _RightCompanyName As String = ""
    Private _sensitivity As Long
    ''' <summary>
    ''' Arrays are reference types, so the Categories property hands out and stores this same array.
    ''' A change made through one reference is seen by every holder of it.
    ''' </summary>
    Private _categories() As Object
    Private _LastModified As DateTime
    Private _FolderID As Long
    Private _FolderLeftEntryID As String
    Private _FolderRightEntryID As String
    Private _UnRead As Int16
    ''' <summary>
    ''' Checked starts True, so a newly created item counts as selected until a caller clears it.
    ''' </summary>
    Private _Checked As Boolean = True
    Private _Tag As Int16

    ''' <summary>
    ''' This value is set only through the constructor or the FilterHash setter; no other property
    ''' here derives it.
    ''' </summary>
    Private filterHashValue As String

    Public Property FilterHash() As String
        Get
            Return Me.filterHashValue
        End Get
        Set(ByVal value As String)
            Me.filterHashValue = value
        End Set
    End Property

    Public Property UnRead() As Int16
        Get
            Return _UnRead
        End Get
        Set(ByVal value As Int16)
            _UnRead = value
        End Set
    End Property

    Public Property LeftCompanyName() As String
        Get
            Return _LeftCompanyName
        End Get
        Set(ByVal value As String)
            _LeftCompanyName = value
        End Set
    End Property

    Public Property RightCompanyName() As String
        Get
            Return _RightCompanyName
        End Get
        Set(ByVal value As String)
            _RightCompanyName = value
        End Set
    End Property

    Private _MessageClass As String

    Public Property MessageClass() As String
        Get
            Return _MessageClass
        End Get
        Set(ByVal value As String)
            _MessageClass = value
        End Set
    End Property

    Public Property Categories() As Object()
        Get
            Return _categories
        End Get
        Set(ByVal value As Object())
            _categories = value
        End Set
    End Property

    Public Property Sensitivity() As Long
        Get
            Return _sensitivity
        End Get
        Set(ByVal value As Long)
            _sensitivity = value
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

    Public Property Tag() As Int16
        Get
            Return _Tag
        End Get
        Set(ByVal value As Int16)
            _Tag = value
        End Set
    End Property

    Public Property EntryID() As String
        Get
            Return _EntryID
        End Get
        Set(ByVal value As String)
            _EntryID = value
        End Set
    End Property

    Public Property StoreGuid() As Guid
        Get
            Return _StoreGUID
        End Get
        Set(ByVal value As Guid)
            _StoreGUID = value
        End Set
    End Property

    Public Property PairEntryID() As String
        Get
            Return _PairEntryID
        End Get
        Set(ByVal value As String)
            _PairEntryID = value
        End Set
    End Property

    Public Property LeftSubject() As String
        Get
            Return _LeftSubject
        End Get
        Set(ByVal value As String)
            _LeftSubject = value
        End Set
    End Property

    Public Property RightSubject() As String
        Get
            Return _RightSubject
        End Get
        Set(ByVal value As String)
            _RightSubject = value
        End Set
    End Property

    Public Property LastModified() As DateTime
        Get
            Return _LastModified
        End Get
        Set(ByVal value As DateTime)
            _LastModified = value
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

    Public Property FolderLeftEntryID() As String
        Get
            Return _FolderLeftEntryID
        End Get
        Set(ByVal value As String)
            _FolderLeftEntryID = value
        End Set
    End Property

    Public Property FolderRightEntryID() As String
        Get
            Return _FolderRightEntryID
        End Get
        Set(ByVal value As String)
            _FolderRightEntryID = value
        End Set
    End Property

    ''' <summary>
    ''' The filter hash is the only value a caller must supply. Every other property keeps its field
    ''' default until assigned.
    ''' </summary>
    Public Sub New(ByVal filterHashValue As String)
        Me.filterHashValue = filterHashValue
    End Sub

End Class
