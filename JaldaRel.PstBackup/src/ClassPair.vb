''' <summary>
''' Records two sides of one pairing. Each Left/Right property pair carries the same kind of value
''' for each side: entry ID, subject, last-modified time, company name, a Long value and a folder
''' entry ID. Shared properties hold the message class, an unread value, a folder number and a store
''' GUID. Only the filter hash is supplied at construction; every other property is filled in
''' through its setter afterwards. No property checks or converts its value, so the class requires
''' no order of calls.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ClassPair
    ''' <summary>
    ''' Only the filter hash is required. Until their setters run, the other strings stay Nothing,
    ''' the numbers 0, the dates DateTime.MinValue and the store GUID Guid.Empty.
    ''' </summary>
    Public Sub New(ByVal filterHashValue As String)
        Me.filterHashValue = filterHashValue
    End Sub

    ''' <summary>
    ''' The constructor and FilterHash share this field. Inside the constructor, Me.filterHashValue
    ''' tells the field apart from the parameter of the same name.
    ''' </summary>
    Private filterHashValue As String

    ''' <summary>
    ''' The setter replaces the hash with no check, so a pair can hold a different hash from the one
    ''' it was constructed with.
    ''' </summary>
    Public Property FilterHash() As String
        Get
            Return filterHashValue
        End Get
        Set(ByVal value As String)
            filterHashValue = value
        End Set
    End Property
    Public Property MessageClass() As String
        Get
            Return _MessageClass
        End Get
        Set(ByVal value As String)
            _MessageClass = value
        End Set
    End Property
    Private _MessageClass As String

    ''' <summary>
    ''' Stored as any Short. This class does not limit it to a true/false range.
    ''' </summary>
    Public Property UnRead() As Short
        Get
            Return _UnRead
        End Get
        Set(ByVal value As Short)
            _UnRead = value
        End Set
    End Property
    Private _UnRead As Short

    Public Property LeftCompanyName() As String
        Get
            Return _LeftCompanyName
        End Get
        Set(ByVal value As String)
            _LeftCompanyName = value
        End Set
    End Property
    Private _LeftCompanyName As String

    Public Property RightCompanyName() As String
        Get
            Return _RightCompanyName
        End Get
        Set(ByVal value As String)
            _RightCompanyName = value
        End Set
    End Property

    Private _RightCompanyName As String

    ''' <summary>
    ''' The setter stores the Long unchanged. Its Right counterpart is declared next, and both
    ''' backing fields come after the two properties.
    ''' </summary>
    Public Property PrivateLeft() As Long
        Get
            Return _PrivateLeft
        End Get
        Set(ByVal value As Long)
            _PrivateLeft = value
        End Set
    End Property
    Public Property PrivateRight() As Long
        Get
            Return _PrivateRight
        End Get
        Set(ByVal value As Long)
            _PrivateRight = value
        End Set
    End Property


    Private _PrivateLeft As Long

    Private _PrivateRight As Long

    Public Property LeftEntryID() As String
        Get
            Return _LeftEntryID
        End Get
        Set(ByVal value As String)
            _LeftEntryID = value
        End Set
    End Property
    Private _LeftEntryID As String

    Public Property RightEntryID() As String
        Get
            Return _RightEntryID
        End Get
        Set(ByVal value As String)
            _RightEntryID = value
        End Set
    End Property
    Private _RightEntryID As String

    ''' <summary>
    ''' Date is the Visual Basic alias of System.DateTime, so the Date property and its DateTime
    ''' field need no conversion.
    ''' </summary>
    Public Property LeftLastModified() As Date
        Get
            Return _LeftLastModified
        End Get
        Set(ByVal value As Date)
            _LeftLastModified = value
        End Set
    End Property
    Private _LeftLastModified As DateTime

    Public Property RightLastModified() As Date
        Get
            Return _RightLastModified
        End Get
        Set(ByVal value As Date)
            _RightLastModified = value
        End Set
    End Property
    Private _RightLastModified As DateTime

    Public Property LeftSubject() As String
        Get
            Return _LeftSubject
        End Get
        Set(ByVal value As String)
            _LeftSubject = value
        End Set
    End Property
    Private _LeftSubject As String

    Public Property RightSubject() As String
        Get
            Return _RightSubject
        End Get
        Set(ByVal value As String)
            _RightSubject = value
        End Set
    End Property
    Private _RightSubject As String


    Public Property FolderID() As Long
        Get
            Return _FolderID
        End Get
        Set(ByVal value As Long)
            _FolderID = value
        End Set
    End Property
    Private _FolderID As Long

    ''' <summary>
    ''' The GUID stays Guid.Empty unless it is assigned, because the constructor never sets it.
    ''' </summary>
    Public Property StoreGuid() As Guid
        Get
            Return _StoreGUID
        End Get
        Set(ByVal value As Guid)
            _StoreGUID = value
        End Set
    End Property
    Private _StoreGUID As Guid

    ''' <summary>
    ''' These folder entry IDs are kept apart from the item entry IDs in LeftEntryID and
    ''' RightEntryID, so each side holds both its own ID and its folder's ID.
    ''' </summary>
    Public Property FolderLeftEntryID() As String
        Get
            Return _FolderLeftEntryID
        End Get
        Set(ByVal value As String)
            _FolderLeftEntryID = value
        End Set
    End Property
    Private _FolderLeftEntryID As String
    Public Property FolderRightEntryID() As String
        Get
            Return _FolderRightEntryID
        End Get
        Set(ByVal value As String)
            _FolderRightEntryID = value
        End Set
    End Property
    Private _FolderRightEntryID As String

End Class
