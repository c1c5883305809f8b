' Stand-in for CBIOS4NET, the SDK of the Hermès key box (a device that is not here).
' It holds only what the program calls. No box is plugged until a caller plugs one with Plug;
' a plugged box holds blank memory, since the box is a licence key and no licence data is
' ever made for it.
Namespace CBIOS4NET

Public Enum BoxTypeInfo
    Hermes
    HV2
End Enum

Public Enum RAM
    General
End Enum

Public Enum CBIOSBoxNotificationType
    BoiteTrouvee
    UPdURoot
End Enum

Public Class CBIOSNotifyEventArgs
    Inherits EventArgs

    Public ReadOnly CBIOSNotifyType As CBIOSBoxNotificationType

    Public Sub New(ByVal NotifyType As CBIOSBoxNotificationType)
        CBIOSNotifyType = NotifyType
    End Sub
End Class

Public Delegate Sub CBIOSNotifyEventHandler(ByVal e As CBIOSNotifyEventArgs)

Public Class LocalCBManager

    Private Shared ReadOnly PluggedBoxes As New List(Of BoxHandle)

    Public Shared Event CBIOSNotify As CBIOSNotifyEventHandler

    ' Plugs a box of the given type: the manager finds it, then its box list is updated.
    Public Shared Function Plug(ByVal BoxType As BoxTypeInfo) As BoxHandle
        Dim Box As New BoxHandle(BoxType)
        SyncLock PluggedBoxes
            PluggedBoxes.Add(Box)
        End SyncLock
        RaiseEvent CBIOSNotify(New CBIOSNotifyEventArgs(CBIOSBoxNotificationType.BoiteTrouvee))
        RaiseEvent CBIOSNotify(New CBIOSNotifyEventArgs(CBIOSBoxNotificationType.UPdURoot))
        Return Box
    End Function

    Public Shared Sub Unplug(ByVal Box As BoxHandle)
        SyncLock PluggedBoxes
            PluggedBoxes.Remove(Box)
        End SyncLock
        RaiseEvent CBIOSNotify(New CBIOSNotifyEventArgs(CBIOSBoxNotificationType.UPdURoot))
    End Sub

    Public ReadOnly Property DetectableBoxes As BoxHandle()
        Get
            Return GetBox()
        End Get
    End Property

    Public Function GetBox() As BoxHandle()
        SyncLock PluggedBoxes
            Return PluggedBoxes.ToArray()
        End SyncLock
    End Function
End Class

Public Class BoxHandle

    Private ReadOnly BoxType As BoxTypeInfo
    Private ReadOnly Memory(1023) As Byte
    Private ReadOnly RSAKeys As New Dictionary(Of Integer, System.Security.Cryptography.RSACryptoServiceProvider)
    Private LoggedIn As Boolean

    Public Sub New(ByVal Type As BoxTypeInfo)
        BoxType = Type
    End Sub

    Public Function GetBoxInfo() As BoxTypeInfo
        Return BoxType
    End Function

    ' The box takes any password for an application: it holds no secret here.
    Public Sub Login(ByVal AppID As Integer, ByVal Password As String)
        LoggedIn = True
    End Sub

    Public Sub Logout()
        LoggedIn = False
    End Sub

    Public Function ReadMemory(ByVal Zone As RAM, ByVal Offset As Integer, ByVal Length As Integer) As Byte()
        If Not LoggedIn Then Throw New InvalidOperationException("The box session is not logged in.")
        Dim Block(Length - 1) As Byte
        Array.Copy(Memory, Offset, Block, 0, Length)
        Return Block
    End Function

    ' Each key number has its own key pair, made when the box first uses it.
    Public Function RSADecrypt(ByVal KeyPos As Integer, ByVal Data As Byte()) As Byte()
        If Not LoggedIn Then Throw New InvalidOperationException("The box session is not logged in.")
        If Not RSAKeys.ContainsKey(KeyPos) Then RSAKeys(KeyPos) = New System.Security.Cryptography.RSACryptoServiceProvider(1024)
        Return RSAKeys(KeyPos).Decrypt(Data, False)
    End Function
End Class

End Namespace
