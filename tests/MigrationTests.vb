Imports Xunit

' Runs the built MigrateAudio.exe as users do, on a made-up Users folder.
Public Class MigrationTests
    ''' <summary>
    ''' Each profile's app folder lies at this relative path under its profile folder.
    ''' </summary>
    Private Const AppDir As String = "AppData/Local/Calritra Express"

    <Fact>
    Public Sub MigratesEveryProfileAndConvertsTheAdminFromOld()
        Dim users As String = IO.Path.Combine(NewFolder(), "Users")
        Dim alice As String = IO.Path.Combine(users, "alice", AppDir)
        Dim bob As String = IO.Path.Combine(users, "bob", AppDir)
        ' The admin's profile folder differs from the user name in case and suffix, as Windows may name it.
        Dim admin As String = IO.Path.Combine(users, "admin.CORP", AppDir)
        ' FullSettings gives alice the prefix a, so her columns read a1, aMic, aOut, and so on.
        WriteSettings(alice, "AudioSettings.xml", FullSettings("a", "70", "1"))
        ' Bob's volume is the word loud, which the migration must carry over without failing.
        WriteSettings(bob, "AudioSettings.xml", FullSettings("b", "loud", "2"))
        ' Carol has a profile with AppData\Local but no app folder, so there is nothing to migrate
        ' for her.
        IO.Directory.CreateDirectory(IO.Path.Combine(users, "carol", "AppData", "Local"))
        WriteSettings(admin, "AudioSettings.xml", FullSettings("new", "10", "0"))
        ' The admin has both a current file (prefix new) and an earlier copy in Old (prefix old).
        WriteSettings(IO.Path.Combine(admin, "Old"), "AudioSettings.xml", FullSettings("old", "30", "3"))

        ' The assembly that defines AudioSettingsXML is the program launched under mono, with the
        ' admin's profile folder name as its one argument.
        Dim start As New ProcessStartInfo("mono", """" & GetType(AudioSettingsXML).Assembly.Location & """ admin.CORP")
        ' EnvironmentVariables only reach the child process when UseShellExecute is False.
        start.UseShellExecute = False
        start.EnvironmentVariables("USER") = "Admin"
        ' HOME and XDG_DATA_HOME point the child's home and local data into the made-up admin
        ' profile rather than the real user's.
        start.EnvironmentVariables("HOME") = IO.Path.Combine(users, "admin.CORP")
        start.EnvironmentVariables("XDG_DATA_HOME") = IO.Path.Combine(users, "admin.CORP", "AppData", "Local")
        ' MONO_IOMAP set to all makes Mono match file paths regardless of case, so
        ' AudioSettings.xml and audiosettings.xml can resolve to one file.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(start)
            program.WaitForExit()
            ' A zero exit code is required before any file is inspected.
            Assert.Equal(0, program.ExitCode)
        End Using

        ' Each profile is backed up into Old and rewritten with the schema inline.
        Assert.True(IO.File.Exists(IO.Path.Combine(alice, "Old", "AudioSettings.xml")))
        Assert.Contains("xs:schema", IO.File.ReadAllText(IO.Path.Combine(alice, "audiosettings.xml")))
        Dim aliceSettings As New AudioSettingsXML(alice)
        Assert.Equal({"a1", "a2", "aMic", "aSpk", "aIn", "aOut"},
                     {aliceSettings.InputDeviceID, aliceSettings.OutputDeviceID, aliceSettings.InputDevice,
                      aliceSettings.OutputDevice, aliceSettings.InputLine, aliceSettings.OutputLine})
        ' Alice's values pass through unchanged. Her outputVolume of 60 is the fixed value from
        ' FullSettings.
        Assert.Equal({70, 60, 1}, {aliceSettings.InputVolume, aliceSettings.OutputVolume, aliceSettings.InputChannel})

        Dim bobSettings As New AudioSettingsXML(bob)
        ' Bob's device and channel are kept, but loud reads back as 50, the same fallback the unit
        ' tests check.
        Assert.Equal({"bMic", "50", "2"}, {bobSettings.InputDevice, bobSettings.InputVolume.ToString(), bobSettings.InputChannel.ToString()})

        ' No app folder is created for carol.
        Assert.False(IO.Directory.Exists(IO.Path.Combine(users, "carol", AppDir)))

        ' The admin's current file takes Old's values; Old itself is not overwritten by a backup.
        Dim adminSettings As New AudioSettingsXML(admin)
        ' The admin's current file held the new values but now reads the old ones.
        Assert.Equal({"old1", "old2", "oldMic", "oldSpk", "oldIn", "oldOut"},
                     {adminSettings.InputDeviceID, adminSettings.OutputDeviceID, adminSettings.InputDevice,
                      adminSettings.OutputDevice, adminSettings.InputLine, adminSettings.OutputLine})
        ' Each number traces to Old: volume 30, the fixed outputVolume 60, and channel 3.
        Assert.Equal({30, 60, 3}, {adminSettings.InputVolume, adminSettings.OutputVolume, adminSettings.InputChannel})
        ' Old still holds oldMic, so backing up the admin's new file did not replace it.
        Assert.Equal("oldMic", New AudioSettingsXML(IO.Path.Combine(admin, "Old")).InputDevice)
    End Sub
End Class
