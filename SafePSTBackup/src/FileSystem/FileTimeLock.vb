Imports System.IO

Namespace Global.JaldaRel.FileSystem

    ''' <summary>
    ''' Keeps the times of a file while it is open in a Using block and puts them back at its end.
    ''' </summary>
    Public Class FileTimeLock
        Implements IDisposable

        Private ReadOnly _path As String
        Private ReadOnly _times As Date()

        Public Sub New(ByVal path As String)
            _path = path
            If File.Exists(path) Then _times = FileTimeUtils.ReadTimes(path)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _times IsNot Nothing Then FileTimeUtils.WriteTimes(_path, _times)
        End Sub

    End Class

End Namespace
