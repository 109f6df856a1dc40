Imports System.Xml

Public Class ErrorCounterTests
    <Fact>
    Public Sub CountersAreSavedInErrorCounterConfigAndReadBack()
        ' Reload must bring back the saved values, so these are set and saved first, before their
        ' text in the file is checked.
        FTErrorCounter.Default.Other = 4
        FTErrorCounter.Default.DestinationRequiredSpace = 2
        FTErrorCounter.Default.Save()

        Dim provider As New SafePSTBackup.Settings.FTErrorCounterProvider()
        Dim document As New XmlDocument()
        ' XmlDocument reads the file directly, so the check covers the saved layout: each counter
        ' is an element under Settings/MainSettings holding its value as text.
        document.Load(Path.Combine(provider.GetAppSettingsPath(), provider.GetAppSettingsFilename()))
        Assert.Equal("4", document.SelectSingleNode("Settings/MainSettings/Other").InnerText)
        Assert.Equal("2", document.SelectSingleNode("Settings/MainSettings/DestinationRequiredSpace").InnerText)

        ' Setting 9 and then reloading must give back 4, which shows that Reload reads the saved
        ' file instead of keeping the last value set.
        FTErrorCounter.Default.Other = 9
        FTErrorCounter.Default.Reload()
        Assert.Equal(4, FTErrorCounter.Default.Other)
    End Sub
End Class
