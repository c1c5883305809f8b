Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Globalization
Imports System.Net
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Deployment.Application
Imports System.Deployment.Internal.CodeSigning
Imports System.IO.Directory
Imports Microsoft.Win32
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Namespace LorraNor
Partial Module General


    ''' <summary>
    ''' Shared helpers for licence handling and machine identification: public fields hold version,
    ''' date and licence state, while the functions check connectivity, fetch a date from a network
    ''' time service and move licence files from an FTP folder into per-user isolated storage. The
    ''' usual path is to download a file with
    ''' DownloadPrivateFileFromVeldatoRFserverToIsolatedStorage and then parse it into
    ''' LicenceDataList with ReadIsoLicenceList, both using the same domain-scoped user store.
    ''' GetLogicalDate depends on IsConnectionAvailable and on EzrfVersion. The AES functions turn
    ''' strings into Base64 ciphertext and back in matching pairs. GetComputerKind and GetCPUInfo
    ''' build descriptive strings from WMI and the registry.
    ''' </summary>
    Public EzrfVersion As Object = "<VERSION>"
    Public UpdateVersion As Object = ""
    Public UpdateVersionDate As Object = ""
    Public SoutienTechDate As Object = ""
    Public UserLicenceExpiration As Object = ""
    Public UserLicenceExpirationAngl As Object = ""
    Public StartUpdateVersion As Object = ""

    '0=en-us, 1 = fr-fr, (for legends in graphs)
    Public ApplicLanguageFrEn As Integer = 0

    Public TodayDate As Object = ""
    Public ExpirationDate As Object = ""

    Public AutoLicenceMethod As Boolean = True

    Public IsoEncodFilename As Object = "<ISO_FILENAME>"

    ''' <summary>
    ''' Keyed by each entry's NoLicenceKey and ordered by the default string comparer;
    ''' ReadIsoLicenceList clears it and refills it from a file.
    ''' </summary>
    Public LicenceDataList As New SortedList(Of String, LicenceData)

    Public LicenceUserData As Object = Nothing

    Public Key_RF As Object = "<KEY_RF>"
    Public Key_C As Object = "<KEY_C>"
    Public Key_E As Object = "<KEY_E>"
    Public Key_L As Object = "<KEY_L>"
    Public Key_EZ As Object = "<KEY_EZ>"
    Public Key_JP As Object = "<KEY_JP>"

    ''' <summary>
    ''' These are the Win32 root handle and access flags passed to RegOpenKeyEx; KEY_WOW64_64KEY
    ''' makes a 32-bit process read the 64-bit registry view.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const KEY_READ As Integer = &H20019
    Public Const KEY_WOW64_64KEY As Integer = &H100
    Public Const REG_SZ As Integer = 1

    ' Returns 0 once the URL's content is saved to the file, and 1 when the download fails.
    Public Function URLDownloadToFile(ByVal pCaller As Integer, ByVal szURL As String, ByVal szFileName As String, ByVal dwReserved As Integer, ByVal lpfnCB As Integer) As Integer
        ' Only szURL and szFileName are used, and the other three parameters are ignored. Any
        ' exception, such as a bad URL, a network failure or an unwritable path, maps to 1.
        Try
            Using Client As New WebClient()
                Client.DownloadFile(szURL, szFileName)
            End Using
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' This declaration takes an Integer handle, as RegCloseKey does, while RegQueryValueEx takes
    ''' an IntPtr, so ReadRegistryKey wraps the handle with New IntPtr.
    ''' </summary>
    Public Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    <DllImport("advapi32.dll", EntryPoint:="RegQueryValueEx", SetLastError:=True)>
    Public Function RegQueryValueEx(ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As StringBuilder, ByRef lpcbData As Integer) As Integer
    End Function

    Public Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer


    ''' <summary>
    ''' True only when a network adapter is up and a ping succeeds to the host stored under
    ''' ObnoRio/Config/PingServer, read through GetSetting with a default host. Ping errors, such as
    ''' an unknown host, count as unavailable.
    ''' </summary>
    Public Function IsConnectionAvailable() As Boolean
        Dim connected As Boolean

        If My.Computer.Network.IsAvailable Then
            Try
                If My.Computer.Network.Ping(GetSetting("ObnoRio", "Config", "PingServer", "www.server.example")) Then
                    connected = True
                Else
                    connected = False
                End If
            Catch ex As Exception
                connected = False
            End Try
        Else
            connected = False
        End If

        Return connected

    End Function

    ''' <summary>
    ''' Returns today's date as unpadded yyyy-M-d text, e.g. 2024-3-7. The date comes from a daytime
    ''' service when online and from the local clock otherwise, and is then raised to a floor built
    ''' from EzrfVersion.
    ''' </summary>
    Function GetLogicalDate() As String

        Dim netdate, StartDate As String

        netdate = ""

        If IsConnectionAvailable() Then

            ' Port 13 is the daytime protocol, and the server name comes from
            ' ObnoRio/Config/TimeServer. The connection is made outside the Try, so an unreachable
            ' server throws to the caller instead of falling back to the local date.
            Dim tcpclnt As New System.Net.Sockets.TcpClient(GetSetting("ObnoRio", "Config", "TimeServer", "www.timeserver.example"), 13)

            Dim reader As New StreamReader(tcpclnt.GetStream())

            Try
                ' Takes 17 characters starting at index 7 of the whole reply, and they must match
                ' the pattern exactly. A short reply or any mismatch throws, and the Catch uses
                ' the local date instead.
                netdate = Date.ParseExact(reader.ReadToEnd.Substring(7, 17), "yyyy-MM-dd'T'HH-mm-ss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal).Date.ToString("yyyy-M-d")


            Catch ex As Exception
                netdate = Date.Now.ToString("yyyy-M-d")
            Finally
                If Not reader Is Nothing Then
                    reader.Dispose()
                End If

            End Try

        Else
            netdate = Date.Now.ToString("yyyy-M-d")
        End If

        ' Requires EzrfVersion to hold a String of at least five characters: DirectCast throws on
        ' any other type, and Substring(5) throws on a shorter string.
        StartDate = "<PREFIX>" + DirectCast(EzrfVersion, String).Substring(5)

        ' Under the default Option Compare Binary this compares strings character by character,
        ' not dates, so "2024-10-1" sorts before "2024-9-1" because '1' precedes '9'.
        If netdate < StartDate Then
            netdate = StartDate
        End If

        Return netdate

    End Function

    Function CheckIfFileExistsOnObnoRioServer(FileName) As Boolean
        'Return true if file exists
        Try

            ' Any successful GetFileSize response counts as proof that the file exists. A missing
            ' file makes GetResponse throw and return False, as does any other error such as a
            ' failed login or a timeout.
            Dim request As FtpWebRequest = WebRequest.Create("ftp://files.server.example/" + "<PRIVATE_FOLDER>/" + CStr(FileName))
            request.Credentials = New NetworkCredential("<FTP_USER>", "<FTP_PASSWORD>")
            request.Method = WebRequestMethods.Ftp.GetFileSize
            Try
                Dim response As FtpWebResponse = request.GetResponse()
                Return True
            Catch ex As Exception

                Return False

            End Try

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 on success and -1 on any failure. IsoFileName is relative to the domain-scoped
    ''' user store that ReadIsoLicenceList reads.
    ''' </summary>
    Function DownloadPrivateFileFromVeldatoRFserverToIsolatedStorage(FileName, IsoFileName) As Integer

        '0 = no error
        'this function copy the "FileName" file from FTP to a specified "IsoFileName" file in "Isolated storage"

        Try
            Dim request As FtpWebRequest = WebRequest.Create("ftp://files.server.example/" + "<PRIVATE_FOLDER>/" + CStr(FileName))
            request.Credentials = New NetworkCredential("<FTP_USER>", "<FTP_PASSWORD>")
            request.Method = WebRequestMethods.Ftp.DownloadFile
            Dim store = IsolatedStorageFile.GetUserStoreForDomain()

            ' The isolated file is created or truncated before the FTP response is requested. If
            ' the download then fails, an empty or partial file is left behind and -1 is returned.
            Using stream = New IsolatedStorageFileStream(IsoFileName, FileMode.Create, store)
                Using readStream = request.GetResponse().GetResponseStream()
                    readStream.CopyTo(stream)
                End Using
            End Using

        Catch ex As Exception
            Return -1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Rebuilds LicenceDataList from a text file in the domain-scoped store, creating one
    ''' LicenceData per non-empty line; when the file is absent, the list ends up empty.
    ''' </summary>
    Sub ReadIsoLicenceList(Filename)

        '1) create a list and inport it from the specified file in isolated storage
        Dim myLicenceData As LicenceData

        Dim store = IsolatedStorageFile.GetUserStoreForDomain()

        Try
            If store.FileExists(Filename) Then
                'Read a list of licence -requests  from isolated storage
                LicenceDataList.Clear()
                Using stream = New IsolatedStorageFileStream(Filename, FileMode.Open, store)

                    Using reader = New StreamReader(stream)
                        Dim tmpLine As String = reader.ReadLine()
                        Do While Not IsNothing(tmpLine)
                            If tmpLine.Length > 0 Then
                                ' The LicenceData constructor parses each line. If it or a read
                                ' throws, the empty Catch ends the loop, and the list keeps only
                                ' the entries added so far.
                                myLicenceData = New LicenceData(tmpLine)
                                'add it to the list
                                If Not LicenceDataList.ContainsKey(myLicenceData.NoLicenceKey) Then
                                    ' Duplicate keys are skipped, so the first line with a given
                                    ' NoLicenceKey wins.
                                    LicenceDataList.Add(myLicenceData.NoLicenceKey, myLicenceData)
                                End If
                            End If
                            tmpLine = reader.ReadLine()
                        Loop
                    End Using
                End Using

            Else
                LicenceDataList.Clear()

            End If


        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Encrypts with a 256-bit key derived from the MD5 of pass, using ECB mode and the class's
    ''' default PKCS7 padding, and returns Base64. On any exception, input is returned as given.
    ''' </summary>
    Function AES_Encrypt(ByVal input As Object, ByVal pass As Object) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        Try

            Dim Encrypted As String

            '            VB.NET AES Encryption and Decryption

            Dim byt As Byte() = New Byte(31) {}

            ' The 16-byte digest is copied twice into the 32-byte key. The second copy starts at
            ' index 15, so byte 15 ends up equal to hash(0) and byte 31 stays zero; the decrypt
            ' functions build the same key, which they need to reverse this.
            Dim hash() As Byte = Hash_MD5.ComputeHash(Encoding.ASCII.GetBytes(pass))
            Array.Copy(hash, 0, byt, 0, 16)
            Array.Copy(hash, 0, byt, 15, 16)

            AES.Key = byt
            AES.Mode = System.Security.Cryptography.CipherMode.ECB

            'Reason for method to be declared as an object instead of ICryptoTransform 
            '   - may work in VB (unsure), but not in C#. Get cast exception in C#

            Dim AESEncrypt As Object = AES.CreateEncryptor
            ' ASCII turns each non-ASCII character into '?', while the UTF8 pair keeps such text
            ' intact. For example, a 5-byte input pads to one 16-byte block, which gives 24 Base64
            ' characters.
            Dim buffer As Byte() = Encoding.ASCII.GetBytes(input)
            Encrypted = Convert.ToBase64String(AESEncrypt.TransformFinalBlock(buffer, 0, buffer.Length))
            ' Return the encrypted string. 
            Return Encrypted
        Catch ex As Exception
            Return input
        End Try

    End Function

    ''' <summary>
    ''' Uses the same scheme as AES_Encrypt, but with UTF-8 for both pass and input, so text
    ''' containing non-ASCII characters must be decrypted with AES_UTF8_Decrypt.
    ''' </summary>
    Function AES_UTF8_Encrypt(ByVal input As Object, ByVal pass As Object) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        Try

            Dim Encrypted As String


            '            VB.NET AES Encryption and Decryption

            Dim byt As Byte() = New Byte(31) {}

            Dim hash() As Byte
            hash = Hash_MD5.ComputeHash(Encoding.UTF8.GetBytes(pass))
            Array.Copy(hash, 0, byt, 0, 16)
            Array.Copy(hash, 0, byt, 15, 16)

            AES.Key = byt
            AES.Mode = System.Security.Cryptography.CipherMode.ECB

            'Reason for method to be declared as an object instead of ICryptoTransform 
            '   - may work in VB (unsure), but not in C#. Get cast exception in C#

            Dim AESEncrypt As Object = AES.CreateEncryptor
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(input)
            Encrypted = Convert.ToBase64String(AESEncrypt.TransformFinalBlock(buffer, 0, buffer.Length))
            ' Return the encrypted string. 
            Return Encrypted
        Catch ex As Exception
            Return input
        End Try

    End Function


    ''' <summary>
    ''' Reverses AES_Encrypt with the same MD5-derived key and ECB mode. Invalid Base64, a wrong
    ''' pass (usually caught as bad padding) or any other error returns input unchanged.
    ''' </summary>
    Function AES_Decrypt(ByVal input As Object, ByVal pass As Object) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged

        Dim Hash_MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Try

            Dim DecryptedString As String

            '            VB.NET AES Encryption and Decryption

            Dim byt As Byte() = New Byte(31) {}

            Dim hash() As Byte = Hash_MD5.ComputeHash(Encoding.ASCII.GetBytes(pass))
            Array.Copy(hash, 0, byt, 0, 16)
            Array.Copy(hash, 0, byt, 15, 16)

            AES.Key = byt
            AES.Mode = System.Security.Cryptography.CipherMode.ECB

            'Reason for method to be declared as an object instead of ICryptoTransform 
            '   - may work in VB (unsure), but not in C#. Get cast exception in C#

            Dim AESDecrypt As Object
            AESDecrypt = AES.CreateDecryptor
            Dim byt_input As Byte() = Convert.FromBase64String(input)
            ' The bytes are read back as ASCII, matching the encoding AES_Encrypt used.
            DecryptedString = Encoding.ASCII.GetString(AESDecrypt.TransformFinalBlock(byt_input, 0, byt_input.Length))

            Return DecryptedString
        Catch ex As Exception
            Return input
        End Try

    End Function

    ''' <summary>
    ''' UTF-8 counterpart of AES_Decrypt that pairs with AES_UTF8_Encrypt; failures likewise return
    ''' input as given.
    ''' </summary>
    Function AES_UTF8_Decrypt(ByVal input As Object, ByVal pass As Object) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged

        Dim Hash_MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        Try


            Dim DecryptedString As String

            '            VB.NET AES Encryption and Decryption

            Dim byt As Byte() = New Byte(31) {}

            Dim hash() As Byte = Hash_MD5.ComputeHash(Encoding.UTF8.GetBytes(pass))
            Array.Copy(hash, 0, byt, 0, 16)
            Array.Copy(hash, 0, byt, 15, 16)

            AES.Key = byt
            AES.Mode = System.Security.Cryptography.CipherMode.ECB

            'Reason for method to be declared as an object instead of ICryptoTransform 
            '   - may work in VB (unsure), but not in C#. Get cast exception in C#

            Dim AESDecrypt As Object
            AESDecrypt = AES.CreateDecryptor
            Dim byt_input As Byte() = Convert.FromBase64String(input)
            DecryptedString = Encoding.UTF8.GetString(AESDecrypt.TransformFinalBlock(byt_input, 0, byt_input.Length))

            Return DecryptedString
        Catch ex As Exception
            Return input
        End Try

    End Function

    ''' <summary>
    ''' Builds text shaped like "Name (Version) (Laptop)"; if the WMI query yields no objects,
    ''' OSName stays empty and "" is returned.
    ''' </summary>
    Function GetComputerKind() As String
        Dim result As String
        ' this version works also on Win 8  ( get win OS version from registry and check PowerSouce from System.Windows.Forms.PowerStatus
        Dim OSName, OSVersion As String
        Dim computerType, ComputerPowered As String

        OSName = ""
        OSVersion = ""
        result = ""

        ' With several result objects, each pass overwrites OSName and OSVersion, so the last
        ' object's values win. For the one checked name, both values come from the registry
        ' instead, and a missing key makes OpenSubKey return Nothing, which throws outside any
        ' Try.
        For Each queryObj As Object In New ManagementObjectSearcher("<WMI_QUERY>").Get()
            OSName = queryObj("<OS_NAME_PROPERTY>").ToString
            If OSName.Equals("<OS_NAME_TO_CHECK>") Then
                OSName = My.Computer.Registry.LocalMachine.OpenSubKey("<OS_REGISTRY_KEY>").GetValue("<OS_NAME_VALUE>").ToString
                OSVersion = My.Computer.Registry.LocalMachine.OpenSubKey("<OS_VERSION_REGISTRY_KEY>").GetValue("<OS_VERSION_VALUE>").ToString
            Else
                OSVersion = queryObj("<OS_VERSION_PROPERTY>").ToString
            End If
        Next

        If OSName.Length > 0 Then
            computerType = ""
            ComputerPowered = ""
            Try
                Dim pstatus As System.Windows.Forms.PowerStatus = System.Windows.Forms.SystemInformation.PowerStatus
                ' Any battery status other than NoSystemBattery, including Unknown, labels the
                ' machine a laptop.
                If pstatus.BatteryChargeStatus.ToString <> "NoSystemBattery" Then
                    computerType = " (Laptop)"
                Else
                    computerType = " (Desktop)"
                End If
                ' Environ reads the SESSIONNAME environment variable, and the extra text is added
                ' only for the matching session name.
                If Environ("SESSIONNAME") = "<SESSION_NAME>" Then
                    ComputerPowered = "<SESSION_INFO>"
                End If
            Catch ex As Exception
            End Try

            result = String.Concat(New String() {OSName, " (", OSVersion, ")", computerType, ComputerPowered})
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the processor name from the 64-bit registry view, followed by " ; ", a second
    ''' registry value and a fixed suffix. If that second key is missing, OpenSubKey returns Nothing
    ''' and this method throws.
    ''' </summary>
    Function GetCPUInfo() As String

        Dim Result As String
        Dim CompVer As String

        CompVer = ReadRegistryKey(HKEY_LOCAL_MACHINE, "HARDWARE\DESCRIPTION\System\CentralProcessor\0\", "ProcessorNameString")
        Result = " ; " & My.Computer.Registry.LocalMachine.OpenSubKey("<CPU_REGISTRY_KEY>").GetValue("<CPU_REGISTRY_VALUE>") & "<CPU_INFO_SUFFIX>"

        Return CompVer + Result

    End Function


    ''' <summary>
    ''' Goes through the Win32 API so that KEY_WOW64_64KEY can select the 64-bit view; returns ""
    ''' when the key cannot be opened.
    ''' </summary>
    Function ReadRegistryKey(ByVal hKey As Integer, ByVal SubKey As String, ByVal ValueName As String) As String
        Dim hSubKey As Integer
        Dim ValueType As Integer
        Dim DataSize As Integer = 1024
        Dim Data As New StringBuilder(DataSize)

        If RegOpenKeyEx(hKey, SubKey, 0, KEY_READ Or KEY_WOW64_64KEY, hSubKey) <> 0 Then
            Return ""
        End If
        ' The handle is closed whatever the query returns, and the result is whatever the query
        ' wrote into Data, which stays empty if nothing was written.
        RegQueryValueEx(New IntPtr(hSubKey), ValueName, 0, ValueType, Data, DataSize)
        RegCloseKey(hSubKey)

        Return Data.ToString()

    End Function

    Function GetCurrentUser() As System.Security.Principal.WindowsIdentity
        Return System.Security.Principal.WindowsIdentity.GetCurrent()
    End Function

    Function GetUserName(ByVal User As System.Security.Principal.WindowsIdentity) As String
        Return User.Name
    End Function

    ''' <summary>
    ''' CInt rounds Delay to the nearest whole number, with halves going to even, so 2.5 becomes 2
    ''' and 3.5 becomes 4.
    ''' </summary>
    Sub PerformSubAfterDelay(LaunchSub As Object, Delay As Double)
        Dim DelayApplication As New DelayStartSub(LaunchSub, CInt(Delay))

    End Sub

End Module
End Namespace
