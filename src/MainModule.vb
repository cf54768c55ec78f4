''' <summary>
''' Copies audio settings for one application across all user profiles on the machine. The first
''' command-line argument names one profile. Main finds the folder that holds the profiles and
''' builds each profile's Calritra Express folder path. For every other profile, it first copies the
''' current AudioSettings.xml into an Old subfolder. ConvertAudioSettings then loads the settings
''' from the folder and from its Old subfolder, copies the nine values from the Old copy onto the
''' current one, and saves.
''' </summary>
Module MainModule

    Sub Main(ByVal args As String())
        ' args(0) must exist; without an argument this indexing throws before any profile is
        ' touched.
        Dim strAdminName As String = args(0)
        Dim localAppData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        ' The local AppData path is cut around the current user's profile folder. For example,
        ' C:\Users\bob\AppData\Local splits into "C:\Users\" and "\AppData\Local".
        Dim profileDir As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile)
        ' GetDirectoryName gives the parent of the profile folder, e.g. C:\Users, and the trailing
        ' backslash lets profile names be appended directly.
        Dim lsUsersDir As String = IO.Path.GetDirectoryName(profileDir) & "\"
        ' This yields the AppData tail only when the local AppData path begins with the profile
        ' path.
        Dim lsAppRest As String = localAppData.Substring(profileDir.Length)

        Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(lsUsersDir)
        Dim lsNewAppDir As String
        ' Every folder directly under the users folder is treated as a profile, whether or not it
        ' holds a settings folder.
        For Each profile As IO.DirectoryInfo In di.GetDirectories
            ' This rebuilds the same AppData tail under every sibling profile, e.g.
            ' C:\Users\alice\AppData\Local\Calritra Express.
            lsNewAppDir = lsUsersDir & profile.Name & lsAppRest & "\Calritra Express"
            ' An exception for one profile, such as a missing file or denied access, is swallowed
            ' so the loop goes on with the next profile.
            Try
                ' The named profile gets no new backup, so it reads from whatever Old folder
                ' already exists; if there is none, the constructor throws and the profile is
                ' skipped.
                If profile.Name = strAdminName Then
                    ConvertAudioSettings(lsNewAppDir)
                Else
                    If IO.Directory.Exists(lsNewAppDir) Then
                        If Not IO.Directory.Exists(lsNewAppDir & "\Old") Then
                            IO.Directory.CreateDirectory(lsNewAppDir & "\Old")
                        End If
                        If IO.File.Exists(lsNewAppDir & "\AudioSettings.xml") Then
                            ' Overwrite is True, so a rerun replaces an earlier backup, and the
                            ' conversion that follows reads back the values the current file
                            ' already has.
                            IO.File.Copy(lsNewAppDir & "\AudioSettings.xml", _
                                         lsNewAppDir & "\Old\AudioSettings.xml", _
                                          True)
                        End If
                        ConvertAudioSettings(lsNewAppDir)
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Both files are opened before anything changes; if either cannot be read, the exception
    ''' reaches the caller's catch and nothing is written.
    ''' </summary>
    Private Sub ConvertAudioSettings(ByVal userDir As String)
        ' AudioSettings.xml
        Dim audioNewSettings As New AudioSettingsXML(userDir)
        Dim audioOldSettings As New AudioSettingsXML(userDir & "\Old")
        ' Each value comes from the Old file, or from the default the constructor set when the Old
        ' file lacked that value.
        audioNewSettings.InputDevice = audioOldSettings.InputDevice
        audioNewSettings.InputDeviceID = audioOldSettings.InputDeviceID
        audioNewSettings.InputLine = audioOldSettings.InputLine
        audioNewSettings.InputVolume = audioOldSettings.InputVolume

        audioNewSettings.OutputDevice = audioOldSettings.OutputDevice
        audioNewSettings.OutputDeviceID = audioOldSettings.OutputDeviceID
        audioNewSettings.OutputLine = audioOldSettings.OutputLine
        audioNewSettings.OutputVolume = audioOldSettings.OutputVolume

        audioNewSettings.InputChannel = audioOldSettings.InputChannel

        ' Only the current folder's file is rewritten; the Old copy is left unchanged.
        audioNewSettings.Save()
    End Sub

End Module

''' <summary>
''' Wraps the first row of the first table read from a folder's audiosettings.xml, holding its nine
''' settings as typed fields that Save writes back to the same row and file.
''' </summary>
Public Class AudioSettingsXML
    Private Audio_XMLPath As String
    ''' <summary>
    ''' Keeps the whole loaded document so Save rewrites the row while keeping the other tables and
    ''' columns.
    ''' </summary>
    Private audio_ds As DataSet
    Private audio_dr As DataRow

    ' AudioSettings
    Private m_inputDeviceID As String = ""
    Private m_outputDeviceID As String = ""
    Private m_inputDevice As String = ""
    Private m_outputDevice As String = ""
    Private m_inputLine As String = ""
    Private m_outputLine As String = ""
    Private m_inputVolume As Integer = 0
    Private m_outputVolume As Integer = 0
    Private m_inputChannel As Integer = 0

    Public Property InputDeviceID() As String
        Get
            Return m_inputDeviceID
        End Get
        Set(ByVal value As String)
            m_inputDeviceID = value
        End Set
    End Property
    Public Property OutputDeviceID() As String
        Get
            Return m_outputDeviceID
        End Get
        Set(ByVal value As String)
            m_outputDeviceID = value
        End Set
    End Property
    Public Property InputDevice() As String
        Get
            Return m_inputDevice
        End Get
        Set(ByVal value As String)
            m_inputDevice = value
        End Set
    End Property
    Public Property OutputDevice() As String
        Get
            Return m_outputDevice
        End Get
        Set(ByVal value As String)
            m_outputDevice = value
        End Set
    End Property
    Public Property InputLine() As String
        Get
            Return m_inputLine
        End Get
        Set(ByVal value As String)
            m_inputLine = value
        End Set
    End Property
    Public Property OutputLine() As String
        Get
            Return m_outputLine
        End Get
        Set(ByVal value As String)
            m_outputLine = value
        End Set
    End Property
    Public Property InputVolume() As Integer
        Get
            Return m_inputVolume
        End Get
        Set(ByVal value As Integer)
            m_inputVolume = value
        End Set
    End Property
    Public Property OutputVolume() As Integer
        Get
            Return m_outputVolume
        End Get
        Set(ByVal value As Integer)
            m_outputVolume = value
        End Set
    End Property
    Public Property InputChannel() As Integer
        Get
            Return m_inputChannel
        End Get
        Set(ByVal value As Integer)
            m_inputChannel = value
        End Set
    End Property


    '' Constructor, Save
    Public Sub Save()
        ' Each column must already exist in the loaded table; assigning to a missing column throws
        ' before the file is written.
        audio_ds.Tables(0).Rows(0)("inputDeviceID") = m_inputDeviceID
        audio_ds.Tables(0).Rows(0)("outputDeviceID") = m_outputDeviceID
        audio_ds.Tables(0).Rows(0)("inputDevice") = m_inputDevice
        audio_ds.Tables(0).Rows(0)("outputDevice") = m_outputDevice
        audio_ds.Tables(0).Rows(0)("inputLine") = m_inputLine
        audio_ds.Tables(0).Rows(0)("outputLine") = m_outputLine
        ' Integers are stored as text, e.g. 50 becomes "50".
        audio_ds.Tables(0).Rows(0)("inputVolume") = m_inputVolume.ToString()
        audio_ds.Tables(0).Rows(0)("outputVolume") = m_outputVolume.ToString()
        audio_ds.Tables(0).Rows(0)("inputChannel") = m_inputChannel.ToString()
        ' WriteSchema embeds the schema in the file so a later ReadXml rebuilds the same columns.
        audio_ds.WriteXml(Audio_XMLPath, XmlWriteMode.WriteSchema)
    End Sub

    Public Sub New(ByVal xmlPath As String)
        Audio_XMLPath = xmlPath & "\audiosettings.xml"
        audio_ds = New DataSet()
        audio_ds.ReadXml(Audio_XMLPath)
        ' The file must contain at least one table with at least one row; otherwise this throws
        ' and no object is built.
        audio_dr = audio_ds.Tables(0).Rows(0)
        ' AudioSettings
        Try
            ' Each field is read in its own Try, so a missing column falls back to that field's
            ' default alone; a DBNull value becomes an empty string here rather than the default.
            m_inputDeviceID = audio_dr("inputDeviceID").ToString()
        Catch exc As Exception
            m_inputDeviceID = "0"
        End Try
        Try
            m_outputDeviceID = audio_dr("outputDeviceID").ToString()
        Catch exc As Exception
            m_outputDeviceID = "0"
        End Try
        Try
            m_inputDevice = audio_dr("inputDevice").ToString()
        Catch exc As Exception
            m_inputDevice = "Default"
        End Try
        Try
            m_outputDevice = audio_dr("outputDevice").ToString()
        Catch exc As Exception
            m_outputDevice = "Default"
        End Try
        Try
            m_inputLine = audio_dr("inputLine").ToString()
        Catch exc As Exception
            m_inputLine = "Microphone"
        End Try
        Try
            m_outputLine = audio_dr("outputLine").ToString()
        Catch exc As Exception
            m_outputLine = "Speakers"
        End Try
        Try
            ' CInt throws on a DBNull or non-numeric value, e.g. an empty inputVolume, which
            ' leaves the default 50.
            m_inputVolume = CInt(audio_dr("inputVolume"))
        Catch exc As Exception
            m_inputVolume = 50
        End Try
        Try
            m_outputVolume = CInt(audio_dr("outputVolume"))
        Catch exc As Exception
            m_outputVolume = 50
        End Try
        Try
            m_inputChannel = CInt(audio_dr("inputChannel"))
        Catch exc As Exception
            m_inputChannel = 0
        End Try
    End Sub
End Class
