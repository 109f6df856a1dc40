Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports JaldaRel.CustomUI
Imports JaldaRel.Log

Namespace Global.JaldaRel.Helpers

    Public Class NewsDownloaderEventArgs
        Inherits EventArgs

        Public Sub New(ByVal imageList As Collection(Of FTAdStruct))
            Me.ImageList = imageList
        End Sub

        Public ReadOnly Property ImageList As Collection(Of FTAdStruct)
    End Class

    ''' <summary>
    ''' Downloads the banner list and its images. The list is XML whose product elements carry the
    ''' attributes image (the banner's address, absolute or relative to the list), title and url
    ''' (the page the banner opens):
    ''' &lt;products&gt;&lt;product image="b1.png" title="..." url="http://..." /&gt;&lt;/products&gt;
    ''' </summary>
    Public Class FTNewsDownloader

        ''' <summary>
        ''' Raised on the thread that called DownloadMetadata, once the list and all its images are
        ''' in. Nothing is raised when the download fails.
        ''' </summary>
        Public Event OnDataReceived As EventHandler(Of NewsDownloaderEventArgs)

        ''' <summary>
        ''' Starts the download in the background and returns at once.
        ''' </summary>
        Public Sub DownloadMetadata(ByVal url As String)
            Dim context As SynchronizationContext = SynchronizationContext.Current
            ThreadPool.QueueUserWorkItem(
                Sub(state)
                    Dim ads As Collection(Of FTAdStruct) = Download(url)
                    If ads Is Nothing Then Return
                    Dim args As New NewsDownloaderEventArgs(ads)
                    If context Is Nothing Then
                        RaiseEvent OnDataReceived(Me, args)
                    Else
                        context.Post(Sub(s) RaiseEvent OnDataReceived(Me, args), Nothing)
                    End If
                End Sub)
        End Sub

        Private Shared Function Download(ByVal url As String) As Collection(Of FTAdStruct)
            Try
                Using client As New WebClient()
                    Dim listUri As New Uri(url)
                    Dim list As XDocument = XDocument.Load(New MemoryStream(client.DownloadData(listUri)))
                    Dim ads As New Collection(Of FTAdStruct)
                    For Each product As XElement In list.Descendants("product")
                        Dim imageData As Byte() = client.DownloadData(New Uri(listUri, CStr(product.Attribute("image"))))
                        ads.Add(New FTAdStruct With {.Image = Image.FromStream(New MemoryStream(imageData)),
                                                     .Title = CStr(product.Attribute("title")),
                                                     .URL = CStr(product.Attribute("url"))})
                    Next
                    Return ads
                End Using
            Catch ex As Exception
                FTLog.Debug("News download from " & url & " failed: " & ex.Message)
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
