Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports JaldaRel.Helpers
Imports JaldaRel.Database

Module ModuleMains
#Region "Constants"
    ''' <summary>
    ''' Standard MAPI HRESULT for an object that does not exist.
    ''' </summary>
    Public Const MAPI_E_NOT_FOUND As Integer = &H8004010F
    Public ProductShortname As String = "SafePSTBackup"
    ''' <summary>
    ''' CallGarbageCollection forces a collection only when this is True.
    ''' </summary>
    Public NoGC As Boolean = False
    ''' <summary>
    ''' The backup's threads wait for pending finalizers one at a time: Mono wakes only one of the
    ''' threads that wait at once, and the others only after some later collection.
    ''' </summary>
    Public ReadOnly FinalizersWait As New Object
    Public ThreadSleepTime = 10
#End Region

    Sub PerformanceOutput(ByVal message As String)
    End Sub

    ''' <summary>
    ''' Try object release.
    ''' </summary>
    ''' <param name="obj"></param>
    Public Sub ReleaseObj(ByVal obj As Object)
        ' For an Object() array, each element is released first. The array itself then fails
        ' FinalReleaseComObject, as does any non-COM object, and that failure is swallowed.
        ' Setting obj to Nothing only clears the local parameter.
        If obj Is Nothing Then Return
        Try
            If TypeOf obj Is Object() Then
                Dim objects As Object() = DirectCast(obj, Object())
                For Each item In objects
                    ReleaseObj(item)
                Next
            End If
            Marshal.FinalReleaseComObject(obj)
        Catch ex As Exception
            'Do nothing
        Finally
            'deallocations
            obj = Nothing
        End Try
    End Sub

    Public Sub ReleaseComObject(ByVal obj As Object)
        ReleaseObj(obj)
    End Sub

    Public Sub CallGarbageCollection(Optional ByVal flags As Integer = 0)
        'flags for future releases of .net framework
        Try
            If NoGC = True Then
                System.GC.Collect()
                ' Waiting for finalizers lets COM wrappers queued for finalization be released
                ' before returning.
                System.GC.WaitForPendingFinalizers()
            End If
        Catch
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Clears the stored schedule value in the registry and in the database. The overload without
    ''' parameters clears only the registry value.
    ''' </summary>
    Public Sub ResetScheduledTime(ByVal profileName As String, ByVal historyBackup As Boolean)
        'clean registry also
        RegistryHelper.DeleteRegistryKey(1, "Software\braveBex\" & ProductShortname, "date[1]")

        FTDbProvider.ResetSyncSchedule(profileName, historyBackup)
    End Sub

    Public Sub ResetScheduledTime()
        'clean registry also
        RegistryHelper.DeleteRegistryKey(1, "Software\braveBex\" & ProductShortname, "date[1]")
    End Sub
End Module

''' <summary>
''' Values are implicit, 0 to 7 in declaration order, so reordering members changes their numeric
''' values.
''' </summary>
Public Enum FTScheduledAction
    ActionReloadConfig

    ActionUnloadOnFinish

    ActionShutdownOnFinish

    ActionNothing

    ActionStart

    ActionStop

    ActionBreak

    ActionUnload
End Enum
