' Shows a modal warning that the connection is slow and lets the user continue, cancel, or wait
' for a countdown to close it. ShowNewDialog is the only way to create the form; it shows the form
' and disposes of it afterwards. The buttons and the timer record their outcome in _result, and
' the FormClosing handler copies that into DialogResult, so ShowDialog returns OK, Cancel or
' Abort. When the do-not-show-again box is checked, Continue and Cancel also turn off the
' connection test on the passed settings and set SkipBackup to No or Yes.
Imports JaldaRel.Settings
Imports JaldaRel.Helpers
Imports System.Windows.Forms

Namespace Forms
Public Class FormConnectionSlow

    Private Sub New(ByVal connectionSettings As FTConnection)
        Me.InitializeComponent()
        _connectionSettings = connectionSettings
    End Sub

    ''' <summary>
    ''' Outcome chosen by a button or the timer and applied on closing; Load sets it to Cancel, so
    ''' closing the window any other way also returns Cancel.
    ''' </summary>
    Dim _result As DialogResult
    Dim _timeOutText As String

    Private Sub FormConnectionSlowLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _result = DialogResult.Cancel
        _timeOutText = Texts.FormConnectionSlow.timeOutText

        FillText()

        iconBox.Image = GetBitmap(SystemIcons.Warning)

        ' Countdown counted in timer ticks: after the first tick the label reads 59, and after the
        ' 60th tick the dialog closes with Abort.
        _timeOut = 60
        timeoutTimer.Start()
    End Sub

    Private Sub FillText()
        Text = Texts.FormConnectionSlow.Text
        lblBody.Text = Texts.FormConnectionSlow.lblBodyText
        btnContinue.Text = Texts.FormConnectionSlow.btnContinueText
        btnCancel.Text = Texts.FormConnectionSlow.btnCancelText
        doNotShowAgain.Text = Texts.FormConnectionSlow.doNotShowAgainText
        lblNote.Text = Texts.FormConnectionSlow.lblNoteText
    End Sub

    Private Sub BtnContinueClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click
        _result = DialogResult.OK

        If doNotShowAgain.Checked Then
            _connectionSettings.RunConnectionTest = False
            _connectionSettings.SkipBackup = SafePSTMonitor.Common.SpbClient.Data.Enums.SkipBackup.No
        End If

        Me.Close()
    End Sub

    Dim _timeOut As Int32 = 60
    Private Sub TimeoutTimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timeoutTimer.Tick
        '
        ' Actions triggered by ticking clock
        '
        ' Closing window if time is up
        _timeOut -= 1
        If _timeOut <= 0 Then
            timeoutTimer.Stop()
            _result = DialogResult.Abort
            Close()
            Return
        End If
        ' Changing the countdown label
        lblAutoClose.Text = String.Format(_timeOutText, _timeOut.ToString())
    End Sub

    ''' <summary>
    ''' Draws the icon at its own size onto a new bitmap so it can be used as an Image; only the
    ''' Graphics is disposed here, and the bitmap goes to the caller.
    ''' </summary>
    Private Function GetBitmap(ByRef pic As Drawing.Icon) As Drawing.Bitmap
        Dim bm As New Drawing.Bitmap(pic.Width, pic.Height)
        Dim bg As Drawing.Graphics = Drawing.Graphics.FromImage(bm)
        bg.DrawIcon(pic, 0, 0)
        bg.Dispose()
        Return bm
    End Function

    Private ReadOnly _connectionSettings As FTConnection
    ''' <summary>
    ''' The constructor is private, so callers go through here. Using disposes of the form once
    ''' ShowDialog returns, while the button handlers write their changes to the passed settings
    ''' object.
    ''' </summary>
    Public Shared Function ShowNewDialog(ByRef connection As FTConnection) As DialogResult
        Using iFrm As New FormConnectionSlow(connection)
            Return iFrm.ShowDialog()
        End Using
    End Function

    Private Sub BtnCancelClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If doNotShowAgain.Checked Then
            _connectionSettings.RunConnectionTest = False
            _connectionSettings.SkipBackup = SafePSTMonitor.Common.SpbClient.Data.Enums.SkipBackup.Yes
        End If
        Me.Close()
    End Sub

    Private Sub FormConnectionSlowFormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Me.DialogResult = _result
    End Sub

    ''' <summary>
    ''' Clears the box on every click, then asks through a message box whether to open a web page.
    ''' Any failure to start the browser is ignored.
    ''' </summary>
    Private Sub doNotShowAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles doNotShowAgain.Click
        doNotShowAgain.Checked = False
        If MessageBox.Show(Texts.Warnings.ShowExchangeMessage, Texts.Warnings.ShowExchangeMessageCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
            Try
                Process.Start("http://www.pst-vendor.example/Enterprise.aspx")
            Catch
            End Try
        End If
    End Sub
End Class
End Namespace
