' Holds the results of a connection test as plain settable properties, with no logic or validation
' of its own.
Imports Microsoft.VisualBasic
Imports JaldaRel.Network
Imports JaldaRel.Network.ConnectionTests
Imports SafePSTMonitor.Common.SpbClient.Data.Enums

Public Class ConnectionTestResults
    Public Property Type As SafePSTMonitor.Common.SpbClient.Data.Enums.ConnectionType
    Public Property Ping As Double
    Public Property PingAllowed As Double
    Public Property Utilization As Double
    Public Property UtilizationAllowed As Double
    Public Property Speed As Double
    ''' <summary>
    ''' Calculated and used limits are independent; nothing here keeps them equal.
    ''' </summary>
    Public Property TimeLimitCalculated As TimeSpan
    Public Property TimeLimitUsed As TimeSpan
    Public Property UserAction As ConnectionTestDialogActions
    Public Property UpdateSize As Double
End Class
