''' <summary>
''' The settings and servers of a test run: the run folder stands for drive C, the update
''' server serves stubs/update-server on UpdateServer, the daytime server answers on port 13
''' and nothing answers on PrimaryServer.
''' </summary>
Public Module Setup

    Public Const UpdateServer As String = "http://127.0.0.1:8088/"
    Public Const UnreachableServer As String = "http://127.0.0.1:8089/"
    Public ReadOnly TimeServer As New DaytimeServer()

    ''' <summary>
    ''' Leaves only the setting that the installed product keeps, and points every server at
    ''' this machine, the ping host included, so there is a connection.
    ''' </summary>
    Public Sub ResetSettings()
        Try
            DeleteSetting("ObnoRio", "Config")
        Catch ex As ArgumentException
        End Try
        SaveSetting("ObnoRio", "Config", "Version", "3.10.260601")
        SaveSetting("ObnoRio", "Config", "PingServer", "127.0.0.1")
        SaveSetting("ObnoRio", "Config", "TimeServer", "127.0.0.1")
        SaveSetting("ObnoRio", "Config", "SecondaryServer", UpdateServer)
        SaveSetting("ObnoRio", "Config", "PrimaryServer", UnreachableServer)
    End Sub

    ' The ping host does not resolve, so there is no connection.
    Public Sub Disconnect()
        SaveSetting("ObnoRio", "Config", "PingServer", "host.invalid")
    End Sub

    ''' <summary>
    ''' A file named as the program names it on drive C, in the run folder, for the time of Body.
    ''' </summary>
    Public Sub WithFile(ByVal Name As String, ByVal Body As Action)
        IO.File.WriteAllText(Name, "")
        Try
            Body()
        Finally
            IO.File.Delete(Name)
        End Try
    End Sub

    ''' <summary>
    ''' Boxes plugged into the CBIOS4NET stand-in for the time of Body.
    ''' </summary>
    Public Sub WithBoxes(ByVal Types As CBIOS4NET.BoxTypeInfo(), ByVal Body As Action(Of CBIOS4NET.BoxHandle()))
        Dim Boxes As CBIOS4NET.BoxHandle() = Types.Select(Function(t) CBIOS4NET.LocalCBManager.Plug(t)).ToArray()
        Try
            Body(Boxes)
        Finally
            For Each Box In Boxes
                CBIOS4NET.LocalCBManager.Unplug(Box)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' The program's isolated storage: the store of its assembly in this domain.
    ''' </summary>
    Public Function ProgramStore() As IO.IsolatedStorage.IsolatedStorageFile
        Return IO.IsolatedStorage.IsolatedStorageFile.GetStore(
            IO.IsolatedStorage.IsolatedStorageScope.User Or IO.IsolatedStorage.IsolatedStorageScope.Domain Or IO.IsolatedStorage.IsolatedStorageScope.Assembly,
            AppDomain.CurrentDomain.Evidence.OfType(Of Security.Policy.Url)().First(),
            GetType(LorraNor.LorraNorForm).Assembly.Evidence.OfType(Of Security.Policy.Url)().First())
    End Function

End Module

''' <summary>
''' A daytime server on 127.0.0.1 port 13 that counts the connections it answers.
''' </summary>
Public Class DaytimeServer

    Public Connections As Integer
    Private ReadOnly Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 13)

    Public Sub New()
        Listener.Start()
        Listener.BeginAcceptTcpClient(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(ByVal Pending As IAsyncResult)
        Using Client As Net.Sockets.TcpClient = Listener.EndAcceptTcpClient(Pending)
            Interlocked.Increment(Connections)
            Dim Line As Byte() = Text.Encoding.ASCII.GetBytes(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf)
            Client.GetStream().Write(Line, 0, Line.Length)
        End Using
        Listener.BeginAcceptTcpClient(AddressOf Answer, Nothing)
    End Sub

End Class
