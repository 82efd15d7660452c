Imports System.IO
Imports JaldaRel.PstBackup.Data.Enums

''' <summary>
''' Tells Outlook data files on disk apart.
''' </summary>
Public Class ConnectedOstManager

    ''' <summary>
    ''' A .pst file is Pst; a .ost file that can be opened for reading is DownloadableOstFile
    ''' (it can be converted), one that can't (locked or empty) is Ost; anything else is Unknown.
    ''' </summary>
    Public Shared Function GetOutlookFileType(ByVal filePath As String) As OutlookFileType
        Select Case Path.GetExtension(filePath).ToLowerInvariant()
            Case ".pst"
                Return OutlookFileType.Pst
            Case ".ost"
                Try
                    Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        If stream.Length > 0 Then Return OutlookFileType.DownloadableOstFile
                    End Using
                Catch
                End Try
                Return OutlookFileType.Ost
            Case Else
                Return OutlookFileType.Unknown
        End Select
    End Function

End Class
