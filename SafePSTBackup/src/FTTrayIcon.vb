' Drives the tray icon through FormMain.SetTrayIcon, either showing one static icon or cycling
' through three animation frames. Init creates the timer disabled with a 150 ms interval and shows
' icon 0. It must run before SetIcon or Animate, because both use the timer. SetIcon(1) loads
' frames 3 to 5 into _image and enables the timer, whose ticks step _i through that array. Any
' other value shows a static icon and stops the timer.
Imports JaldaRel.Log

<Runtime.InteropServices.ComVisible(False)> _
Public Class FTTrayIcon
    ''' <summary>
    ''' Holds the three animation frames; New Icon(2) {} gives indexes 0 to 2.
    ''' </summary>
    Private ReadOnly _image As Icon() = New Icon(2) {}
    Private WithEvents Timer As Timer
    ''' <summary>
    ''' Kept across ticks and never reset, so a restarted animation resumes at the frame where it
    ''' stopped.
    ''' </summary>
    Private _i As Integer = 0

    Public Sub Init()
        Try
            Me.Timer = New Timer()
            Me.Timer.Enabled = False
            Me.Timer.Interval = 150

            SetIcon(0)
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    Public Sub SetIcon(ByVal value As Int16)
        Try
            If value = 1 Then
                Animate()
            Else
                Forms.FormMain.SetTrayIcon(GetSyncIcon(value))
                Me.Timer.Enabled = False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub Animate()
        Try
            Dim i As Int16
            For i = 0 To 2
                _image(i) = GetSyncIcon(i + 3)
            Next

            i = 0
            Me.Timer.Enabled = True
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        Try
            Forms.FormMain.SetTrayIcon(_image(_i))

            _i += 1
            ' Wraps after the last frame: with three frames, index 2 is shown, _i becomes 3 and is
            ' reset to 0.
            If _i = _image.Length Then _i = 0
        Catch
        End Try
    End Sub

    Private Function GetSyncIcon(ByVal direction As Integer) As Icon
        Try
            Select Case direction
                Case 0 'Sync
                    Return My.Resources._16
                Case 1 'Softstop
                    Return My.ResourcesTray.ResourceTrayAnimation._1_rotate1
                Case 2 'Fatal eror
                    Return My.Resources.tray_failed
                Case 3 'Do
                    Return My.ResourcesTray.ResourceTrayAnimation._1_rotate1
                Case 4 'Do
                    Return My.ResourcesTray.ResourceTrayAnimation._1_rotate2
                Case 5 'Do
                    Return My.ResourcesTray.ResourceTrayAnimation._1_rotate3
                Case Else
                    Return Nothing
            End Select
        Catch
            Return Nothing
        End Try
    End Function
End Class
