' Writes the settings files that the tests start from.
Module TestFiles
    ''' <summary>A new empty folder; its name is hex only, so no profile name appears in it.</summary>
    Function NewFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Writes one Audio row with the given columns into dir\fileName.</summary>
    Sub WriteSettings(ByVal dir As String, ByVal fileName As String, ByVal ParamArray columns As String())
        Dim xml As New Text.StringBuilder("<NewDataSet><Audio>")
        For i As Integer = 0 To columns.Length - 1 Step 2
            xml.AppendFormat("<{0}>{1}</{0}>", columns(i), columns(i + 1))
        Next
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, fileName), xml.Append("</Audio></NewDataSet>").ToString())
    End Sub

    ''' <summary>All nine columns, named by the profile's prefix, e.g. inputDevice = "aMic".</summary>
    Function FullSettings(ByVal prefix As String, ByVal volume As String, ByVal channel As String) As String()
        Return {"inputDeviceID", prefix & "1", "outputDeviceID", prefix & "2",
                "inputDevice", prefix & "Mic", "outputDevice", prefix & "Spk",
                "inputLine", prefix & "In", "outputLine", prefix & "Out",
                "inputVolume", volume, "outputVolume", "60", "inputChannel", channel}
    End Function
End Module
