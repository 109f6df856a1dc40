Imports JaldaRel.Log
Imports SafePSTMonitor.Common.Enums
Imports SafePSTMonitor.Common.Interfaces

Namespace Forms
	''' <summary>
	''' Forwards ILogger calls to the static FTLog.
	''' </summary>
	Public Class FTLogger
		Implements ILogger

		#Region "LOGGER, ILOGGER"
		''' <summary>
		''' Gets the name of current running application.
		''' </summary>
		''' <remarks>Always returns an empty string.</remarks>
		Public ReadOnly Property ApplicationName() As String Implements ILogger.ApplicationName
			Get
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Always False, whatever FTLog is configured to do.
		''' </summary>
		Public ReadOnly Property DebugModeEnabled() As Boolean Implements ILogger.DebugModeEnabled
			Get
				Return False
			End Get
		End Property

		''' <summary>
		''' Writes a log entry based on specified exception and error type.
		''' </summary>
		''' <param name="exception">The exception to be logged.</param>
		''' <param name="type">The event type.</param>
		Public Sub Log(ByVal exception As System.Exception, ByVal type As LogErrorTypes) Implements ILogger.Log
			' Only LogErrorTypes.None is written as information; every other type is written as an
			' error. Only Message is written, without stack trace or inner exceptions, and
			' exception must not be Nothing because Message is read directly.
			If type = LogErrorTypes.None Then
				If Not String.IsNullOrEmpty(exception.Message) Then
					FTLog.Information(exception.Message)
				End If
			Else
				If Not String.IsNullOrEmpty(exception.Message) Then
					FTLog.[Error](exception.Message)
				End If
			End If
		End Sub

		''' <summary>
		''' Writes a log entry based on specified string and error type.
		''' </summary>
		''' <param name="message">The message to be logged.</param>
		''' <param name="type">The event type.</param>
		Public Sub Log(ByVal message As String, ByVal type As LogErrorTypes) Implements ILogger.Log
			' A null or empty message writes nothing, whatever the type.
			If type = LogErrorTypes.None Then
				If Not String.IsNullOrEmpty(message) Then
					FTLog.Information(message)
				End If
			Else
				If Not String.IsNullOrEmpty(message) Then
					FTLog.[Error](message)
				End If
			End If
		End Sub

		''' <summary>
		''' Writes a log event based on specified exception and error type.
		''' </summary>
		''' <param name="excepton">The exception to be logged.</param>
		''' <param name="type">The event type.</param>
		Public Sub LogEvent(ByVal excepton As System.Exception, ByVal type As LogErrorTypes) Implements ILogger.LogEvent

		End Sub

		''' <summary>
		''' Writes a log event based on specified string and error type.
		''' </summary>
		''' <param name="message">The message to be logged.</param>
		''' <param name="type">The event type.</param>
		Public Sub LogEvent(ByVal message As String, ByVal type As LogErrorTypes) Implements ILogger.LogEvent

		End Sub

		''' <summary>
		''' Writes a Debug log entry based on specified message.
		''' </summary>
		''' <param name="message">The message to be logged.</param>
		Public Sub Debug(ByVal message As String) Implements ILogger.Debug
			' Unlike Log, this call has no empty check, so a null or empty message still goes to
			' FTLog.Debug.
			FTLog.Debug(message)
		End Sub

		#End Region
	End Class
End Namespace
