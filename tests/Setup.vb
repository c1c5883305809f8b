''' <summary>
''' The settings and servers of a test run: the run folder stands for drive C, the update
''' server serves stubs/update-server on UpdateServer, and nothing answers on PrimaryServer.
''' </summary>
Public Module Setup

    Public Const UpdateServer As String = "http://127.0.0.1:8088/"
    Public Const UnreachableServer As String = "http://127.0.0.1:8089/"
    Public Const UnreachableHost As String = "host.invalid"

    ''' <summary>
    ''' Leaves only the settings that the installed product keeps, and points every server at
    ''' this machine: the ping host is unreachable unless a test says otherwise.
    ''' </summary>
    Public Sub ResetSettings()
        Try
            DeleteSetting("ObnoRio", "Config")
        Catch ex As ArgumentException
        End Try
        SaveSetting("ObnoRio", "Config", "Version", "3.10.260601")
        SaveSetting("ObnoRio", "Config", "PingServer", UnreachableHost)
        SaveSetting("ObnoRio", "Config", "TimeServer", "127.0.0.1")
        SaveSetting("ObnoRio", "Config", "SecondaryServer", UpdateServer)
        SaveSetting("ObnoRio", "Config", "PrimaryServer", UnreachableServer)
    End Sub

End Module
