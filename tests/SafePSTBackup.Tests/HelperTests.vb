Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports Microsoft.Win32

''' <summary>
''' Exercises the registry helper in both hives, path validation, the licence and trial check, and
''' the news downloader against a local HTTP server.
''' </summary>
Public Class HelperTests

    <Theory>
    <InlineData(1)>
    <InlineData(0)>
    Public Sub RegistryValueRoundTripsInTheHive(hive As Integer)
        Const key As String = "Software\braveBex\SafePSTBackup.Tests"
        ' Hive 1 selects the current user's hive; any other value falls to the local machine,
        ' which is also the key deleted in the Finally.
        Dim root As RegistryKey = If(hive = 1, Registry.CurrentUser, Registry.LocalMachine)
        Try
            Assert.True(RegistryHelper.WriteRegistryValue(hive, key, "ClientID_PC1", "abc"))
            ' Starting from a string that differs from "abc" ensures the assertion below sees what
            ' the read wrote back.
            Dim value As Object = ""
            Assert.True(RegistryHelper.ReadRegistryValue(hive, key, "ClientID_PC1", value))
            Assert.Equal("abc", value)
            Assert.True(RegistryHelper.FindKeyStartsWith(hive, key, "ClientID_"))
            Assert.True(RegistryHelper.DeleteRegistryKey(hive, key, "ClientID_PC1"))
            ' A sentinel of 30 shows that a failed read of the deleted value leaves the ByRef
            ' argument untouched.
            value = 30
            Assert.False(RegistryHelper.ReadRegistryValue(hive, key, "ClientID_PC1", value))
            Assert.Equal(30, value)
        Finally
            ' Passing False keeps this cleanup from throwing when the key was never created, so an
            ' earlier failure is the one reported.
            root.DeleteSubKeyTree(key, False)
        End Try
    End Sub

    ''' <summary>
    ''' A '|' or '?' anywhere is an illegal character; CON, and lpt1 even with an extension and
    ''' inside a UNC path, count as reserved names.
    ''' </summary>
    <Theory>
    <InlineData("C:\Backup\Outlook|2024", PathHelper.PathErrors.IllegalChars)>
    <InlineData("C:\Backup\a?b", PathHelper.PathErrors.IllegalChars)>
    <InlineData("C:\Backup\CON", PathHelper.PathErrors.ReservedName)>
    <InlineData("\\server\share\lpt1.pst\Backup", PathHelper.PathErrors.ReservedName)>
    Public Sub PathHelperRejectsIllegalPaths(path As String, expected As PathHelper.PathErrors)
        ' DirectoryExists reports the reason through this ByRef argument as well as returning
        ' False.
        Dim err As PathHelper.PathErrors
        Assert.False(PathHelper.DirectoryExists(path, err))
        Assert.Equal(expected, err)
        Assert.False(PathHelper.ValidatePath(path))
    End Sub

    <Fact>
    Public Sub PathHelperReportsAMissingFolderAsNotFound()
        ' A fresh GUID name under the temp folder guarantees the folder does not exist yet.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim err As PathHelper.PathErrors
        Assert.False(PathHelper.DirectoryExists(folder, err))
        Assert.Equal(PathHelper.PathErrors.NotFound, err)
        Directory.CreateDirectory(folder)
        Try
            Assert.True(PathHelper.DirectoryExists(folder, err))
            Assert.Equal(PathHelper.PathErrors.NoError, err)
        Finally
            Directory.Delete(folder)
        End Try
    End Sub

    <Fact>
    Public Sub LicenceIsRefused()
        ' The test expects initiation to succeed while the state never reaches Activated, before
        ' or after an activation attempt with a random key.
        Dim licensing As New ProductLicensing(GetType(HelperTests).Assembly.Location, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, False, "")
        Assert.True(licensing.InitiationSuccessful)
        Assert.NotEqual(ActivationStatus.Activated, licensing.ActivationState)
        licensing.Activate(Guid.NewGuid().ToString())
        Assert.NotEqual(ActivationStatus.Activated, licensing.ActivationState)
        licensing.Deactivate()
        Assert.NotEqual(ActivationStatus.Activated, licensing.ActivationState)
        Assert.False(SmartTrialCounter.IsTrialActive("Software\braveBex\SafePSTBackup", 14))
    End Sub

    <Fact>
    Public Sub NewsListIsParsedAndItsImagesFetched()
        ' Binding to port 0 lets the system pick a free port, which the HTTP listener then reuses
        ' once the probe is stopped.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Dim png As Byte()
        Using banner As New Bitmap(468, 60), stream As New MemoryStream()
            banner.Save(stream, ImageFormat.Png)
            png = stream.ToArray()
        End Using
        ' The first image path is relative and the second rooted; the served paths below show the
        ' first resolved against the list's folder and the second against the host root.
        Dim list As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><products>" &
            "<product image=""b1.png"" title=""First"" url=""http://example.invalid/1"" />" &
            "<product image=""/img/b2.png"" title=""Second"" url=""http://example.invalid/2"" /></products>")

        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Dim served As New List(Of String)
            Dim server As New Thread(
                Sub()
                    ' Exactly three requests are answered: the list and its two images; any path
                    ' ending in ".xml" gets the list, everything else the PNG.
                    For i As Integer = 1 To 3
                        Dim context As HttpListenerContext = listener.GetContext()
                        served.Add(context.Request.Url.AbsolutePath)
                        Dim body As Byte() = If(context.Request.Url.AbsolutePath.EndsWith(".xml"), list, png)
                        context.Response.OutputStream.Write(body, 0, body.Length)
                        context.Response.Close()
                    Next
                End Sub)
            ' As a background thread, a server still blocked in GetContext does not keep the test
            ' process alive.
            server.IsBackground = True
            server.Start()

            Dim downloader As New FTNewsDownloader()
            Dim received As NewsDownloaderEventArgs = Nothing
            Dim done As New ManualResetEventSlim()
            ' The event may arrive on another thread, so the handler only stores the arguments and
            ' signals the test thread.
            AddHandler downloader.OnDataReceived, Sub(sender, e)
                                                      received = e
                                                      done.Set()
                                                  End Sub
            downloader.DownloadMetadata("http://127.0.0.1:" & port & "/SafePSTBackup/products.xml")

            Assert.True(done.Wait(TimeSpan.FromSeconds(30)))
            ' Requests arrive in order: the list first, then its images in list order.
            Assert.Equal({"/SafePSTBackup/products.xml", "/SafePSTBackup/b1.png", "/img/b2.png"}, served)
            Assert.Equal(2, received.ImageList.Count)
            Assert.Equal("First", received.ImageList(0).Title)
            Assert.Equal("http://example.invalid/2", received.ImageList(1).URL)
            ' The banner is 468 by 60 pixels, so a matching size shows the PNG bytes were decoded
            ' into an image.
            Assert.Equal(New Size(468, 60), received.ImageList(1).Image.Size)
        End Using
    End Sub

End Class
