' Describes one queued backup run: its profile, whether it is scheduled, whether it is a history
' backup, and a backup request status. All values are set once in the constructor and exposed
' read-only. Equals and the = and <> operators compare the profile, the scheduled flag and the
' history flag but ignore the request status. So two runs with the same profile and the same flags
' count as equal whatever their status.
Imports JaldaRel.Settings
Imports SafePSTMonitor.Common.Data

Namespace Synchronization
''' <summary>
''' This object is used for backupservice synchronization processing
''' </summary>
Public Class SyncItem
    Implements IEquatable(Of SyncItem)

    Public Sub New(scheduled As Boolean, historyBackup As Boolean, profile As FTProfile, backupRquestStatus As BackupRequestStatus)
        _scheduled = scheduled
        _historyBackup = historyBackup
        _profile = profile
        _backupRequestStatus = backupRquestStatus
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, which overwrites every one of them, so
    ''' these defaults are never observed.
    ''' </summary>
    Private _scheduled As Boolean = False

    Public ReadOnly Property Schduled As Boolean
        Get
            Return _scheduled
        End Get
    End Property

    Private _historyBackup As Boolean = False

    Public ReadOnly Property HistoryBackup As Boolean
        Get
            Return _historyBackup
        End Get
    End Property

    Private _profile As FTProfile = Nothing

    Public ReadOnly Property Profile As FTProfile
        Get
            Return _profile
        End Get
    End Property

    Private _backupRequestStatus As BackupRequestStatus

    ''' <summary>
    ''' The name of the queued profile.
    ''' </summary>
    Public ReadOnly Property ProfileName As String
        Get
            ' Profile may be Nothing, since Equals allows it, and then this line throws
            ' NullReferenceException.
            Return Profile.Name
        End Get
    End Property

    Public ReadOnly Property BackupRequestStatus As BackupRequestStatus
        Get
            Return _backupRequestStatus
        End Get
    End Property


    ''' <summary>
    ''' This method compares two Sync items for equalty
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    Public Overloads Function Equals(other As SyncItem) As Boolean Implements IEquatable(Of SyncItem).Equals
        ' other must not be Nothing, because other.Profile would throw; the Object overload and
        ' both operators check for Nothing before calling.
        If (Profile Is Nothing And other.Profile IsNot Nothing) Or (Profile IsNot Nothing And other.Profile Is Nothing) Then
            Return False
        End If

        ' By here both profiles are Nothing or both are set, so Profile.Equals is only reached
        ' with a non-null Profile. Example: same profile, both scheduled, one history backup and
        ' one not gives a profile match and a Schduled match, then HistoryBackup differs, so the
        ' result is False.
        If (Profile Is Nothing And other.Profile Is Nothing) OrElse Profile.Equals(other.Profile) Then
            If Schduled.Equals(other.Schduled) Then
                If HistoryBackup.Equals(other.HistoryBackup) Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function


    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Dim objAsSyncItem = TryCast(obj, SyncItem)
        ' Objects that are not a SyncItem give False rather than an exception.
        If objAsSyncItem Is Nothing Then Return False
        Return Equals(objAsSyncItem)
    End Function

    Public Shared Operator =(syncItem1 As SyncItem, syncItem2 As SyncItem) As Boolean
        If syncItem1 Is Nothing OrElse syncItem2 Is Nothing Then
            ' With at least one operand Nothing, Object.Equals returns True only when both are
            ' Nothing.
            Return System.Object.Equals(syncItem1, syncItem2)
        End If

        Return syncItem1.Equals(syncItem2)
    End Operator

    Public Shared Operator <>(syncItem1 As SyncItem, syncItem2 As SyncItem) As Boolean
        If syncItem1 Is Nothing OrElse syncItem2 Is Nothing Then
            ' Mirrors the = operator, so a <> b is always Not (a = b).
            Return Not System.Object.Equals(syncItem1, syncItem2)
        End If

        Return Not syncItem1.Equals(syncItem2)
    End Operator

End Class
End Namespace
