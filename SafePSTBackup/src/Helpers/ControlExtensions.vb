Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Global.JaldaRel.Helpers

    Public Module ControlExtensions

        Public Enum EventName
            Click
        End Enum

        ''' <summary>
        ''' Runs func with the control on the control's own thread, and returns its result.
        ''' </summary>
        <Extension()>
        Public Function InvokeEx(Of T As Control, TResult)(ByVal control As T, ByVal func As Func(Of T, TResult)) As TResult
            If control.InvokeRequired Then
                Return DirectCast(control.Invoke(func, control), TResult)
            End If
            Return func(control)
        End Function

        ''' <summary>
        ''' True when a handler is attached to the item's event. The key of the event is a static
        ''' field of ToolStripItem: EventClick in .NET Framework, ClickEvent in Mono.
        ''' </summary>
        <Extension()>
        Public Function HasEventHandler(ByVal item As ToolStripItem, ByVal ev As EventName) As Boolean
            Dim flags As BindingFlags = BindingFlags.Static Or BindingFlags.NonPublic
            Dim keyField As FieldInfo = If(GetType(ToolStripItem).GetField("Event" & ev.ToString(), flags), GetType(ToolStripItem).GetField(ev.ToString() & "Event", flags))
            Dim events As EventHandlerList = DirectCast(GetType(Component).GetProperty("Events", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(item, Nothing), EventHandlerList)
            Return events(keyField.GetValue(Nothing)) IsNot Nothing
        End Function

    End Module

End Namespace
