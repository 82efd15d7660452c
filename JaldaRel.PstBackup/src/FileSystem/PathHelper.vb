Imports System.IO

Namespace Global.JaldaRel.FileSystem

    ''' <summary>
    ''' Checks of folder paths taken from the settings.
    ''' </summary>
    Public NotInheritable Class PathHelper

        ''' <summary>
        ''' Why a folder path can't be used. Success is 0, so callers may test for a nonzero value.
        ''' </summary>
        Public Enum PathErrors
            Success = 0
            EmptyPath
            InvalidPath
            DirectoryNotFound
        End Enum

        ''' <summary>
        ''' True for a rooted path without invalid characters.
        ''' </summary>
        Public Shared Function ValidatePath(ByVal path As String) As Boolean
            If String.IsNullOrEmpty(path) OrElse path.Trim.Length = 0 Then Return False
            If path.IndexOfAny(IO.Path.GetInvalidPathChars()) >= 0 Then Return False
            Try
                Return IO.Path.IsPathRooted(path) AndAlso IO.Path.GetFullPath(path).Length > 0
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True when the folder exists; otherwise error says why not.
        ''' </summary>
        Public Shared Function DirectoryExists(ByVal path As String, ByRef [error] As PathErrors) As Boolean
            If String.IsNullOrEmpty(path) OrElse path.Trim.Length = 0 Then
                [error] = PathErrors.EmptyPath
                Return False
            End If
            If Not ValidatePath(path) Then
                [error] = PathErrors.InvalidPath
                Return False
            End If
            If Not Directory.Exists(path) Then
                [error] = PathErrors.DirectoryNotFound
                Return False
            End If
            [error] = PathErrors.Success
            Return True
        End Function

    End Class

End Namespace
