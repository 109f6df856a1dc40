''' <summary>
''' Backup history request item connection test action
''' </summary>
Public Enum ConnectionTestDialogActions As Integer
    ''' <summary>
    ''' A field of this type that is never assigned holds None.
    ''' </summary>
    None = 0

    ActionContinue = 1

    ActionCancel = 2

    ActionTimeout = 3
End Enum
