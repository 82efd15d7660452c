Imports System.Text
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Represents a list of old pst/ost files.
''' </summary>
Public Class SourceFilesList
    Inherits KeyedCollection(Of String, FilesToConvert)

    Public Sub New()
        Me.GetAllConnected = False
    End Sub

    Public Sub New(ByVal fileListSplitSymbol As String)
        _splitSymbol = fileListSplitSymbol
        Me.GetAllConnected = False
    End Sub

    ''' <summary>
    ''' The initializer runs before the constructor body, so a symbol passed to the constructor
    ''' replaces this default.
    ''' </summary>
    Private ReadOnly _splitSymbol As String = ";"

    Private _allFilesLengthinKb As Integer

    Private _GetAllConnected As Boolean

    Public Property GetAllConnected() As Boolean
        Get
            Return _GetAllConnected
        End Get
        Set(ByVal value As Boolean)
            _GetAllConnected = value
        End Set
    End Property
    ''' <summary>
    ''' Gets total size of all files in kb's.
    ''' </summary>
    Public ReadOnly Property GetAllFilesSizesInKb() As Integer
        Get
            Return _allFilesLengthinKb
        End Get
    End Property

    Public Shadows ReadOnly Property Count() As Integer
        Get
            Return Items.Count
        End Get
    End Property


    ''' <summary>
    ''' Each access builds a new list that uses the default separator and has GetAllConnected False.
    ''' </summary>
    Public ReadOnly Property GetConnectedFiles() As SourceFilesList
        Get
            Return GetListByConnection(True)
        End Get
    End Property

    Public ReadOnly Property GetNotConnectedFiles() As SourceFilesList
        Get
            Return GetListByConnection(False)
        End Get
    End Property

    ''' <summary>
    ''' Returns string representation of all files in list or empty string.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        ' Only the first path is returned, because the loop exits after one item and the separator
        ' is never added.
        If Me.Count > 0 Then
            Dim value As New StringBuilder()
            For Each file In Me
                If value.Length > 0 Then value.Append(_splitSymbol & " ")
                value.Append(file.FileFullPath)
                Exit For 'yes! on search this items don't use it!
            Next
            Return value.ToString()
        End If
        Return String.Empty
    End Function


    ''' <summary>
    ''' Calculates precentage range for all files in list.
    ''' </summary>
    Public Sub CalculatePercentageValues()
        ' Then, iterate through the files to be converted and set their percentage value
        Dim totalDivider As Decimal = 0
        For Each file In Me
            ' A file that no longer exists throws here, because FileInfo.Length requires the file.
            totalDivider += CDec(New FileInfo(file.FileFullPath).Length / 1024)
        Next

        ' Values are cumulative: three equal files give 33, 66 and 99, and the last one is then
        ' raised to 100.
        Dim intAllFilesSum As Byte = 0
        For Each file In Me
            file.PercentageValue = intAllFilesSum + CByte(New FileInfo(file.FileFullPath).Length / 1024 / Convert.ToDouble(totalDivider) * 100)
            intAllFilesSum = file.PercentageValue
        Next

        ' Rounding with CByte can leave the final total at 99 or 101, so the last file is always
        ' set to end at exactly 100. An empty list has no last file.
        If Me.Count > 0 AndAlso ((intAllFilesSum < 100) Or (intAllFilesSum > 100)) Then
            'Set the percentage of the last element to 100%
            Me.Item(Me.Dictionary.Count - 1).PercentageValue = 100
        End If

        'Store files length value
        _allFilesLengthinKb = Convert.ToInt32(totalDivider)
    End Sub

    ''' <summary>
    ''' The full path is the key, so adding the same path twice throws ArgumentException.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As FilesToConvert) As String
        Return item.FileFullPath
    End Function

    Protected Function GetListByConnection(ByVal isConnected As Boolean) As SourceFilesList
        Dim result = New SourceFilesList
        For Each item As FilesToConvert In Me
            If item.IsConnected = isConnected Then
                result.Add(item)
            End If
        Next
        Return result
    End Function

End Class
