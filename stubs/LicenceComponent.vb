' Stand-in for the licence component that reads licence files (not to be had here).
' It is a licence check and refuses every licence: nothing it loads validates, it holds no
' licence hardware id and its key/value list is empty. The machine id is computed for real
' from the machine values that the flags pick.
Public Module LicenceComponent

    Private ReadOnly LicenceList As New List(Of KeyValuePair(Of String, String))

    Public Sub ReleaseHandle(ByVal FileName As String)
        LicenceList.Clear()
    End Sub

    Public Function CallLicenceCheck(ByVal UseMachineName As Boolean, ByVal UseUserName As Boolean, ByVal UseOSVersion As Boolean, ByVal UseProcessorCount As Boolean) As String
        Dim Values As New System.Text.StringBuilder
        If UseMachineName Then Values.Append(Environment.MachineName).Append("|")
        If UseUserName Then Values.Append(Environment.UserName).Append("|")
        If UseOSVersion Then Values.Append(Environment.OSVersion.VersionString).Append("|")
        If UseProcessorCount Then Values.Append(Environment.ProcessorCount).Append("|")
        Using Sha As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
            Dim Hash As Byte() = Sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Values.ToString()))
            Return BitConverter.ToString(Hash, 0, 8).Replace("-", "")
        End Using
    End Function

    Public Function GetLicenceInfo() As String
        Return CallLicenceCheck(True, True, True, True)
    End Function

    ' The hardware id that a valid licence would hold: none was loaded.
    Public Function GetHardwareId() As String
        Return ""
    End Function

    Public Function HasLicenceFlag() As Boolean
        Return False
    End Function

    Public Function GetLicenceKey() As List(Of KeyValuePair(Of String, String))
        Return LicenceList
    End Function

    Public Function GetListCount(ByVal List As List(Of KeyValuePair(Of String, String))) As Integer
        Return List.Count
    End Function

    Public Function GetListKey(ByVal List As List(Of KeyValuePair(Of String, String)), ByVal Index As Integer) As String
        Return List(Index).Key
    End Function

    Public Function GetListValue(ByVal List As List(Of KeyValuePair(Of String, String)), ByVal Index As Integer) As String
        Return List(Index).Value
    End Function
End Module
