Imports System.IO

Namespace Global.JaldaRel.FileSystem

    Public NotInheritable Class FreeSpaceHelper

        ''' <summary>
        ''' The space free to the user on the drive that holds path, in MB. False when path is on no
        ''' known drive (a \\server\share path) or the drive can't be read.
        ''' </summary>
        Public Shared Function GetFreeSpace(ByVal path As String, ByRef free As ULong) As Boolean
            Try
                Dim fullPath As String = System.IO.Path.GetFullPath(path)
                Dim drive As DriveInfo = DriveInfo.GetDrives().Where(Function(d) fullPath.StartsWith(d.RootDirectory.FullName, StringComparison.OrdinalIgnoreCase)).OrderByDescending(Function(d) d.RootDirectory.FullName.Length).FirstOrDefault()
                If drive Is Nothing Then Return False
                free = CULng(drive.AvailableFreeSpace \ (1024 * 1024))
                Return True
            Catch
                Return False
            End Try
        End Function

    End Class

End Namespace
