Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.JaldaRel.FileSystem

    ''' <summary>
    ''' Keeps the times of files that the backup opens (opening a PST through MAPI changes them), to
    ''' put them back afterwards, so that a store nobody changed keeps its times and its hash.
    ''' </summary>
    Public NotInheritable Class FileTimeUtils

        Private Shared ReadOnly _times As New Dictionary(Of String, Date())(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Keeps the times of path, unless they are kept already (the first ones of a run count).
        ''' </summary>
        Public Shared Sub SaveFileTimes(ByVal path As String)
            SyncLock _times
                If Not _times.ContainsKey(path) AndAlso File.Exists(path) Then _times.Add(path, ReadTimes(path))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Puts back the times kept for path, if any.
        ''' </summary>
        Public Shared Sub RestoreFileTimes(ByVal path As String)
            Dim times As Date() = Nothing
            SyncLock _times
                If Not _times.TryGetValue(path, times) Then Return
            End SyncLock
            WriteTimes(path, times)
        End Sub

        Public Shared Sub ClearFileTimes()
            SyncLock _times
                _times.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' A hash of the file's creation and write times and its length: it changes when the file
        ''' changes.
        ''' </summary>
        Public Shared Function GetFileTimeHash(ByVal path As String) As String
            Dim info As New FileInfo(path)
            Dim text As String = String.Format("{0}|{1}|{2}", info.CreationTimeUtc.Ticks, info.LastWriteTimeUtc.Ticks, info.Length)
            Using md5 As MD5 = MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
            End Using
        End Function

        Friend Shared Function ReadTimes(ByVal path As String) As Date()
            Return {File.GetCreationTimeUtc(path), File.GetLastWriteTimeUtc(path), File.GetLastAccessTimeUtc(path)}
        End Function

        Friend Shared Sub WriteTimes(ByVal path As String, ByVal times As Date())
            File.SetCreationTimeUtc(path, times(0))
            File.SetLastWriteTimeUtc(path, times(1))
            File.SetLastAccessTimeUtc(path, times(2))
        End Sub

    End Class

End Namespace
