' Keeps one shared queue of scheduled actions and runs them one at a time against FormMain.
' AddAction inserts at index 0 and DeqeueItem takes from the end, so the oldest entry runs first.
' DoCurrentAction marks the entry in CommandPending and ActionPending before running it. Actions
' that finish at once call ActionCompleted, which clears that state and starts the next entry.
' ActionStart leaves the state set until ActionCompleted or CancelItem is called.
Imports JaldaRel.Settings
Imports SafePSTMonitor.Common.Data

Public Class ScheduledActions
    Private Delegate Sub ActionStartType()
    Private Delegate Sub ActionBreakType()
    Private Delegate Sub ActionReloadConfigType()

#Region "Delegates"
    Private Delegate Function ProfileEnqueueType(ByVal equeueProfileType As Forms.FormMain.EnqueueProfileType, ByVal scheduledBackup As Boolean, ByVal historyBackup As Boolean, ByVal requestStatus As BackupRequestStatus, ByVal startProfile As FTProfile) As Boolean
#End Region

    ''' <summary>
    ''' Newest entry sits at index 0; after AddAction(ActionStart) then AddAction(ActionBreak) the
    ''' list is [ActionBreak, ActionStart] and ActionStart runs first.
    ''' </summary>
    Private Shared ReadOnly ActionStack As New List(Of FTScheduledAction)()

    Public Shared Function AddAction(ByVal action As FTScheduledAction) As Boolean
        ' Refuses a duplicate of the newest comparable entry or, when the queue is empty, of the
        ' running action; False means nothing was added.
        If ActionsPendingCount > 0 Then
            If action = GetLatestAdded() Then Return False
        ElseIf ActionPending IsNot Nothing AndAlso CInt(action) = ActionPending Then
            Return False
        End If

        ' ActionNothing is never queued; it only withdraws a pending unload or shutdown request.
        If action = FTScheduledAction.ActionNothing Then
            RemoveItem(FTScheduledAction.ActionUnloadOnFinish)
            RemoveItem(FTScheduledAction.ActionShutdownOnFinish)
            Return True
        ElseIf action = FTScheduledAction.ActionUnloadOnFinish Then
            ActionStack.Insert(0, action)
            RemoveItem(FTScheduledAction.ActionShutdownOnFinish)
            Return True
        ElseIf action = FTScheduledAction.ActionShutdownOnFinish Then
            ActionStack.Insert(0, action)
            RemoveItem(FTScheduledAction.ActionUnloadOnFinish)
            Return True
        Else
            ActionStack.Insert(0, action)
            Return True
        End If
    End Function

    Public Shared Function GetCurrentAction() As FTScheduledAction
        If ActionsPendingCount > 0 Then
            Return ActionStack(ActionStack.Count - 1)
        Else 'Jakakoli akce ...
            ' With an empty queue ActionReloadConfig is reported, so
            ' DoIfEquals(ActionReloadConfig) can run it with nothing queued.
            Return FTScheduledAction.ActionReloadConfig
        End If
    End Function

    Public Shared Sub ActionCompleted()
        CommandPending = False
        ActionPending = Nothing

        DoCurrentAction()
    End Sub

    Public Shared ReadOnly Property ActionsPendingCount As Integer
        Get
            Return ActionStack.Count
        End Get
    End Property

    Public Shared Property CommandPending As Boolean

    Public Shared Property ActionPending As FTScheduledAction?

    Public Shared Sub DoCurrentAction(Optional ByVal firstInstance As Boolean = False)
        ' While a command runs, the oldest entry still starts if its enum value is greater than
        ' the running one; a lifted comparison against a Nothing ActionPending is not True, so
        ' nothing starts then.
        If CommandPending Then 'Akce jiz bezi/prebiha ...
            'Pokud je vsak v zasobniku akci na strane action().First() akci ktera je vetsi priority nez action
            'act jde Break-u
            If ActionPending < GetCurrentAction() Then
                Dim itemToAction As FTScheduledAction? = DeqeueItem()

                If itemToAction IsNot Nothing Then
                    'V zasobniku je jiz neco na vykonani jde Break-em a jinou akci ...
                    CommandPending = True
                    ActionPending = itemToAction
                    DoAction(itemToAction, firstInstance)
                End If
            End If
        Else
            ' The entry is marked running before DoAction, since DoAction may call
            ' ActionCompleted, which clears the state again and moves on to the next entry.
            Dim itemToAction As FTScheduledAction? = DeqeueItem()

            If itemToAction IsNot Nothing Then
                CommandPending = True
                ActionPending = itemToAction
                DoAction(itemToAction, firstInstance)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the action when it is next and nothing else runs, taking it off the queue, without
    ''' setting CommandPending.
    ''' </summary>
    Public Shared Sub DoIfEquals(ByVal actionToDo As FTScheduledAction)
        If GetCurrentAction.Equals(actionToDo) AndAlso Not CommandPending Then
            DeqeueItem()
            DoAction(actionToDo)
        End If
    End Sub

    Public Shared Function DeqeueItem() As FTScheduledAction?
        If ActionsPendingCount > 0 Then
            Dim itms As FTScheduledAction = ActionStack(ActionStack.Count - 1)

            ActionStack.RemoveAt(ActionStack.Count - 1)

            Return itms
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub RemoveItem(ByVal action As FTScheduledAction)
        If ActionsPendingCount > 0 Then
            ' List.Remove drops only the first match, so the loop removes every copy.
            While ActionStack.Contains(action)
                ActionStack.Remove(action)
            End While
        End If
    End Sub

    Public Shared Sub CancelItem(ByVal action As FTScheduledAction)
        While ActionStack.Contains(action)
            ActionStack.Remove(action)
        End While
        ' Unlike RemoveItem, this also clears the running state, so DoCurrentAction will start the
        ' next entry.
        CommandPending = False
        ActionPending = Nothing
    End Sub


    Private Shared Sub DoAction(ByVal action As FTScheduledAction, Optional ByVal firstInstance As Boolean = False)
        Select Case action
            Case FTScheduledAction.ActionStart
                ' On a first-instance start only the StartImmediately flag is set; the state stays
                ' pending until ActionCompleted or CancelItem is called.
                If firstInstance Then
                    Forms.FormMain.StartImmediately = True
                Else
                    ' Queues profiles with AnyFirst, not scheduled, not history, and with no
                    ' request status or start profile, then starts synchronization; the Boolean
                    ' result is discarded.
                    CType(AddressOf Forms.FormMain.EnqueueBackupProfiles, ProfileEnqueueType)(Forms.FormMain.EnqueueProfileType.AnyFirst, False, False, Nothing, Nothing)
                    CType(AddressOf Forms.FormMain.StartSynchronization, ActionStartType)()
                End If
            Case FTScheduledAction.ActionStop
                ' While FormMain is busy the stop stays pending; otherwise it completes at once.
                If Forms.FormMain.IsBusy Then
                    'Nedelej nic
                Else
                    ActionCompleted()
                End If
            Case FTScheduledAction.ActionBreak
                CType(AddressOf Forms.FormMain.StopSynchronization, ActionBreakType)()
                ActionCompleted()
            Case FTScheduledAction.ActionUnload
                CType(AddressOf Forms.FormMain.StopSynchronization, ActionBreakType)()
                Application.Exit()
            Case FTScheduledAction.ActionReloadConfig
                CType(AddressOf Forms.FormMain.ReloadConfiguration, ActionReloadConfigType)()
                ActionCompleted()
            Case FTScheduledAction.ActionUnloadOnFinish
                Application.Exit() 'Staci volat unload, protoze unload casove narocny neni a drive se nestihne provest ne ulozi config u timeru ...
            Case FTScheduledAction.ActionShutdownOnFinish
                ' Asks Windows to shut down after 15 seconds, then exits the application.
                Process.Start("shutdown", "-s -t 15")
                Application.Exit()
            Case FTScheduledAction.ActionNothing
        End Select
    End Sub

    ''' <summary>
    ''' Finds the newest entry for duplicate checks, skipping an on-finish action at index 0. With
    ''' only that action, or with an empty queue, it returns -5, which AddAction then compares with
    ''' the new action.
    ''' </summary>
    Private Shared Function GetLatestAdded() As FTScheduledAction
        If ActionsPendingCount > 0 Then
            'Unload a Shutdown at se pridat nemuze kdyz je v zasobniku
            If ActionStack(0) = FTScheduledAction.ActionUnloadOnFinish Or ActionStack(0) = FTScheduledAction.ActionShutdownOnFinish Then
                'Tyto akce se pridaji jen na zacatek do zasobniku ...
                'Takze pokud v zasosniku nebudou zadne dalsi, tak se prida jakakoliv akce ...
                If ActionsPendingCount > 1 Then
                    Return ActionStack(1)
                End If
            Else
                Return ActionStack(0)
            End If
        End If

        Return -5
    End Function
End Class
