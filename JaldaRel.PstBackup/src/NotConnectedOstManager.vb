' Builds the list-view rows for a set of source files. The constructor only stores a file list,
' which ItemsForConvert exposes. GetOstList works on the list passed to it instead: it creates the
' folder filter manager from the settings folder and turns each file into a row with a three-state
' check box, a location text and an image button. FilterManager stays Nothing until GetOstList has
' run.
Imports JaldaRel.Helpers
Imports JaldaRel.CustomUI
Imports System.IO
Imports System.Drawing

''' <summary>
''' Represents a group of data for not connected ost convertion.
''' </summary>
Public Class NotConnectedOstManager
    Public Sub New(ByVal itemsForConvert As SourceFilesList)
        _itemsForConvert = itemsForConvert
    End Sub

    ''' <summary>
    ''' A new manager replaces this one on every GetOstList call, so filter state read earlier is
    ''' not carried over.
    ''' </summary>
    Private _filterManager As FolderFilterManager
    ''' <summary>
    ''' Gets value of folder filter manager.
    ''' </summary>
    ReadOnly Property FilterManager() As FolderFilterManager
        Get
            Return _filterManager
        End Get
    End Property

    ''' <summary>
    ''' GetOstList returns this very instance. A later call clears the rows that an earlier caller
    ''' still holds.
    ''' </summary>
    Private _listViewItems As List(Of ListViewItemEx)

    Private _itemsForConvert As SourceFilesList

    ''' <summary>
    ''' Item that contains files in the list.
    ''' </summary>
    ReadOnly Property ItemsForConvert() As SourceFilesList
        Get
            Return _itemsForConvert
        End Get
    End Property

    Public Function GetOstList(ByVal fileList As SourceFilesList, ByVal settingsFolder As String, ByVal foldersListIn As String, ByVal dots1 As Bitmap) As List(Of ListViewItemEx)
        _filterManager = New FolderFilterManager(settingsFolder)


        ' The list is created lazily on the first call and emptied on later calls, rather than
        ' being reallocated.
        If _listViewItems Is Nothing Then
            _listViewItems = New List(Of ListViewItemEx)
        Else
            _listViewItems.Clear()
        End If

        Dim listCheckBox As CheckBox
        Dim dialogButton As Button
        Dim locationText As String

        For Each sourceFile In fileList
            ' For example, file a.ost at C:\Mail\a.ost with foldersListIn "in" gives the text
            ' "a.ost in C:\Mail".
            locationText = sourceFile.FileName & " " & foldersListIn & " " & Path.GetDirectoryName(sourceFile.FileFullPath)

            listCheckBox = New CheckBox
            listCheckBox.ThreeState = True
            listCheckBox.Text = sourceFile.FileName
            ' A file whose path has a folder filter on starts as Indeterminate. Any other file
            ' starts fully Checked.
            If _filterManager.IsFilterOn(sourceFile.FileFullPath) Then
                listCheckBox.CheckState = CheckState.Indeterminate
            Else
                listCheckBox.CheckState = CheckState.Checked
            End If
            If ClientSystem.IsWinVistaOrHigher() Then
                listCheckBox.AutoEllipsis = True
            Else
                listCheckBox.AutoEllipsis = False
            End If
            listCheckBox.UseCompatibleTextRendering = True

            Dim listViewItem = New ListViewItemEx(listCheckBox)

            listViewItem.Tag = sourceFile.FileFullPath
            listViewItem.ToolTipText = sourceFile.FileFullPath
            listViewItem.SubItems.Add(locationText)

            dialogButton = New Button()
            dialogButton.Text = String.Empty
            dialogButton.Image = dots1
            dialogButton.UseVisualStyleBackColor = True
            'disable button if file is not exists. 
            dialogButton.Enabled = File.Exists(sourceFile.FileFullPath)
            dialogButton.TextAlign = ContentAlignment.MiddleCenter
            listViewItem.SubItems.Add(dialogButton)
            _listViewItems.Add(listViewItem)
        Next
        ' The caller receives the shared field itself, not a copy.
        Return _listViewItems
    End Function
End Class
