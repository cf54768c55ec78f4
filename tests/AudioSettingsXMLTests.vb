Imports Xunit

Public Class AudioSettingsXMLTests
    <Fact>
    Public Sub MissingOrNonNumericValuesFallBackToDefaults()
        Dim dir As String = NewFolder()
        ' Only three columns are written, each with a value that does not parse as a number. The
        ' six text columns are absent, so both kinds of fallback are tested at once.
        WriteSettings(dir, "audiosettings.xml", "inputVolume", "loud", "outputVolume", "", "inputChannel", "x")
        Dim settings As New AudioSettingsXML(dir)
        ' Absent text columns come back as these fixed defaults, not as empty strings.
        Assert.Equal({"0", "0", "Default", "Default", "Microphone", "Speakers"},
                     {settings.InputDeviceID, settings.OutputDeviceID, settings.InputDevice,
                      settings.OutputDevice, settings.InputLine, settings.OutputLine})
        ' An empty outputVolume falls back to 50 just as the word loud does. A non-numeric channel
        ' falls back to 0.
        Assert.Equal({50, 50, 0}, {settings.InputVolume, settings.OutputVolume, settings.InputChannel})
    End Sub

    <Fact>
    Public Sub SaveWritesChangedValuesBack()
        Dim dir As String = NewFolder()
        ' FullSettings gives inputDevice aMic and inputVolume 70, which are never edited, so the
        ' reload also shows that untouched values survive Save.
        WriteSettings(dir, "audiosettings.xml", FullSettings("a", "70", "1"))
        Dim settings As New AudioSettingsXML(dir)
        settings.OutputDevice = "Headset"
        settings.OutputVolume = 15
        settings.InputChannel = 2
        settings.Save()

        ' A fresh instance reads from disk, so these checks see what Save wrote rather than the
        ' first object's fields.
        Dim saved As New AudioSettingsXML(dir)
        Assert.Equal({"aMic", "Headset"}, {saved.InputDevice, saved.OutputDevice})
        Assert.Equal({70, 15, 2}, {saved.InputVolume, saved.OutputVolume, saved.InputChannel})
    End Sub

    <Fact>
    Public Sub FolderWithoutSettingsFileThrows()
        ' The constructor reads the file at once, so a missing file fails during construction.
        Assert.Throws(Of IO.FileNotFoundException)(Function() New AudioSettingsXML(NewFolder()))
    End Sub

    <Fact>
    Public Sub SaveRefusesFileLackingAColumnAndLeavesItUnchanged()
        Dim dir As String = NewFolder()
        WriteSettings(dir, "audiosettings.xml", "inputDevice", "aMic", "inputVolume", "70")
        Dim before As String = IO.File.ReadAllText(IO.Path.Combine(dir, "audiosettings.xml"))
        Dim settings As New AudioSettingsXML(dir)
        ' Reading a file missing columns still succeeds, and outputLine takes its default.
        Assert.Equal("Speakers", settings.OutputLine)
        Assert.Throws(Of ArgumentException)(Sub() settings.Save())
        ' Comparing the whole text shows that Save threw before writing anything.
        Assert.Equal(before, IO.File.ReadAllText(IO.Path.Combine(dir, "audiosettings.xml")))
    End Sub
End Class
