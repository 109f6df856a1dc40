Imports System.Collections.ObjectModel

Namespace Global.JaldaRel.CustomUI

    ''' <summary>
    ''' A banner box: shows the banners of ImageList one after the other, each for
    ''' TransitionInterval seconds, or the default banner while the list is empty. A click opens
    ''' the banner's page.
    ''' </summary>
    Public Class ImageSlide
        Inherits PictureBox

        Private WithEvents _timer As New Timer()
        Private ReadOnly _toolTip As New ToolTip()
        Private _index As Integer = -1
        Private _url As String

        Public Property DefaultImage As Image
        Public Property DefaultTitle As String
        Public Property DefaultURL As String
        Public Property ImageCursor As Cursor = Cursors.Hand
        Public Property TransitionInterval As Integer = 20
        Public Property ImageList As Collection(Of FTAdStruct)

        ''' <summary>
        ''' Shows the first banner and starts the rotation.
        ''' </summary>
        Public Sub StartAnimation()
            _index = -1
            ShowNext()
            _timer.Interval = TransitionInterval * 1000
            _timer.Start()
        End Sub

        Private Sub ShowNext() Handles _timer.Tick
            If ImageList Is Nothing OrElse ImageList.Count = 0 Then
                ShowBanner(DefaultImage, DefaultTitle, DefaultURL)
            Else
                _index = (_index + 1) Mod ImageList.Count
                ShowBanner(ImageList(_index).Image, ImageList(_index).Title, ImageList(_index).URL)
            End If
        End Sub

        Private Sub ShowBanner(ByVal banner As Image, ByVal title As String, ByVal url As String)
            Image = banner
            _url = url
            _toolTip.SetToolTip(Me, title)
            Cursor = If(String.IsNullOrEmpty(url), Cursors.Default, ImageCursor)
        End Sub

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            MyBase.OnClick(e)
            Try
                If Not String.IsNullOrEmpty(_url) Then Process.Start(_url)
            Catch ex As Exception

            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                _timer.Dispose()
                _toolTip.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
