Imports System.IO

''' <summary>
''' One source file (OST/PST) of a conversion: its path, whether it is attached to the Outlook
''' profile, and where its share of the progress ends.
''' </summary>
Public Class FilesToConvert

    Public Sub New(ByVal fileFullPath As String, ByVal isConnected As Boolean)
        Me.FileFullPath = fileFullPath
        Me.IsConnected = isConnected
    End Sub

    Public Property FileFullPath As String

    Public ReadOnly Property FileName() As String
        Get
            Return Path.GetFileName(FileFullPath)
        End Get
    End Property

    Public Property IsConnected As Boolean

    ''' <summary>
    ''' The cumulative progress value (0-100) at which this file's part ends.
    ''' </summary>
    Public Property PercentageValue As Byte

End Class
