Namespace LorraNor
''' <summary>
''' Runs a sub once, after a delay given in milliseconds.
''' </summary>
Public Class DelayStartSub

    Public Delegate Sub StartSub()

    Public Sub New(ByVal LaunchSub As StartSub, ByVal Delay As Integer)
        Threading.Tasks.Task.Delay(Delay).ContinueWith(Sub(t) LaunchSub())
    End Sub

End Class
End Namespace
