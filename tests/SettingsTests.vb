Imports System.IO
Imports Xunit

Public Class SettingsTests
    ''' <summary>
    ''' A GUID in "N" form gives each test its own config path.
    ''' </summary>
    Private ReadOnly path As String = IO.Path.Combine(IO.Path.GetTempPath(), $"talvavel-{Guid.NewGuid():N}.config")

    <Fact>
    Public Sub MissingFileGivesTheDefaults()
        Dim loaded = Settings.LoadFromXml(path)
        Assert.Equal("Indigo", loaded.Theme)
        Assert.Equal(7, loaded.SoonDays)
        ' Loading a missing file yields defaults without creating the file.
        Assert.False(File.Exists(path))
    End Sub

    <Fact>
    Public Sub UpdateKeepsUserValuesAndZerosAndFillsNils()
        ' Zero and False are chosen so that kept user values can be told apart from defaults after
        ' the update.
        Dim saved As New Settings With {.Theme = "Red", .SoonDays = 0, .AppLeft = 0, .Tgb_Nendo = False}
        saved.SaveToXml(path)
        ' The empty ChEMIS element is turned into an xsi:nil one, which the update must fill so it
        ' loads as an empty string.
        File.WriteAllText(path, File.ReadAllText(path).Replace("<ChEMIS />", "<ChEMIS xsi:nil=""true"" />"))
        Settings.UpdateXmlFile(path)
        Dim loaded = Settings.LoadFromXml(path)
        Assert.Equal("Red", loaded.Theme)
        Assert.Equal(0, loaded.SoonDays)
        Assert.Equal(0.0, loaded.AppLeft)
        Assert.False(loaded.Tgb_Nendo)
        Assert.Equal("", loaded.ChEMIS)
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub MalformedFileIsLeftAsItWas()
        File.WriteAllText(path, "<Settings><Theme>Red")
        ' Truncated XML makes the update throw, and the file must keep its exact content.
        Assert.ThrowsAny(Of InvalidOperationException)(Sub() Settings.UpdateXmlFile(path))
        Assert.Equal("<Settings><Theme>Red", File.ReadAllText(path))
        File.Delete(path)
    End Sub
End Class
