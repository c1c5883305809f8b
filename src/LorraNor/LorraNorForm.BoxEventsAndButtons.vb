Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports CBIOS4NET

Namespace LorraNor
Partial Public Class LorraNorForm
    Inherits System.Windows.Forms.Form

#Region "Déclarations"

    ' _cbManager : Gérer différent client (Utilisé dans l'event uniquement)

    ' Si True -> Connexion d'une boîte sur le PC
    ' Si False -> DEconnexion d'une boîte sur le PC

    ' Infos licence :

#End Region

#Region "CBIOS4 Events"

    ' Event CBIOS4Client pour gérer la connexion/deconnexion des boites
    Private Sub CBoxEventNotify(ByVal NotTyp As Integer)

        ' Tab -> Countains the box the LocalManager Own
        Dim Tab() As BoxHandle
        ' TabReset and TabCheck are only filled on the paths that build a new manager, while Tab
        ' is used when the existing _cbManager is reused. NotTyp takes the same 1 and 2 values
        ' that LocalCBManager_CBIOSNotify puts in its message.
        Dim TabReset() As BoxHandle
        Dim TabCheck() As BoxHandle

        ' With NotTyp 1 the box list is only refreshed and ConnectDeconnect is never changed. Any
        ' value other than 1 or 2 does nothing.
        If NotTyp = 1 Then

            ' When ConnectDeconnect is True, a fresh LocalCBManager replaces _cbManager before
            ' boxes are listed. Otherwise the existing manager is reused, so it must already be
            ' set.
            If ConnectDeconnect Then
                Try
                    _cbManager = New LocalCBManager()
                    TabReset = _cbManager.GetBox()
                    TabReset = _cbManager.GetBox()
                    If TabReset.Length <> 0 Then
                        TabReset.Count()
                    End If
                Catch ex As Exception
                    ' This retries the listing on whatever _cbManager holds after the failure. A
                    ' second failure is swallowed, so this event never throws.
                    Try
                        _cbManager.GetBox()
                        _cbManager.GetBox()
                    Catch
                    End Try
                End Try
            Else
                Try
                    _cbManager.GetBox()
                    _cbManager.GetBox().Count()
                Catch ex As Exception
                End Try
            End If

        ElseIf NotTyp = 2 Then

            ' NotTyp 2 is the only place ConnectDeconnect changes, which decides whether the next
            ' event builds a new manager.
            If ConnectDeconnect Then
                Try
                    _cbManager = New LocalCBManager()
                    TabCheck = _cbManager.GetBox()
                    TabCheck = _cbManager.GetBox()
                    If TabCheck.Length <> 0 Then
                        ' Exactly one box clears the flag. Two or more boxes leave it True, and so
                        ' does an empty list.
                        If TabCheck.Length = 1 Then
                            ConnectDeconnect = False
                        End If
                    End If
                Catch ex As Exception
                End Try
            Else
                ' For each event, get new Tab value
                Tab = _cbManager.GetBox()
                ' Unlike the other paths, this one has no Try, so a GetBox failure or a Nothing
                ' _cbManager reaches the caller.
                Tab = _cbManager.GetBox()

                ' Example: 0 boxes sets the flag True, so the next event builds a new manager. 1
                ' box sets it False, and 2 or more leave it unchanged.
                If Tab.Length = 0 Then
                    ConnectDeconnect = True
                ElseIf Tab.Length = 1 Then
                    ConnectDeconnect = False
                End If
            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Each call adds one more subscription, so enabling twice sends two messages per notification.
    ''' Removal works with a new delegate because delegates to the same method and instance compare
    ''' equal.
    ''' </summary>
    Private Sub EnableNotifications()
        AddHandler LocalCBManager.CBIOSNotify, New CBIOSNotifyEventHandler(AddressOf Me.LocalCBManager_CBIOSNotify)
    End Sub

    Private Sub DisableNotifications()
        RemoveHandler LocalCBManager.CBIOSNotify, New CBIOSNotifyEventHandler(AddressOf Me.LocalCBManager_CBIOSNotify)
    End Sub


    ''' <summary>
    ''' Offers mail registration for a mail licence, downloads the updater when it is missing or
    ''' outdated, stores the licence and version settings, launches the program and closes the form.
    ''' </summary>
    Private Sub MAJBtn_Click(sender As Object, e As EventArgs) Handles MAJBtn.Click
        Dim SlashPos As Integer
        Dim AppFolder As String
        Dim FileUrl As String
        Dim LocalFileName As String

        Dim VersionInfo As FileVersionInfo
        Dim Result As Boolean

        Dim EncodedVersion As String
        Dim CheckResult As String

        ' LicenceFromMail is set only after a complete read in LireEmlAchat or LireEmailAchat.
        If LicenceFromMail Then

            ' When Param101 equals this table string, the click ends after a message, before any
            ' download or saved setting.
            If CType(General.LicenceUserData, LicenceData).Param101 = Resources2.StringTable.GetString(6520) Then
                If General.ApplicLanguageFrEn = 0 Then 'FR
                    MsgBox(Resources2.StringTable.GetString(6540))
                Else  '. GB
                    MsgBox(Resources2.StringTable.GetString(6670))
                End If
                Exit Sub
            End If

            ' The registration prompt appears only for French. In any other language the mail
            ' branch sends nothing and goes on to the update steps.
            If General.ApplicLanguageFrEn = 0 Then 'FR
                If MsgBox(Resources2.StringTable.GetString(6790), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                    ' SendRegisterUserEmailToEzServer returns 0 on success and 1 on any exception.
                    If Me.SendRegisterUserEmailToEzServer() = 0 Then

                        If General.ApplicLanguageFrEn = 0 Then 'FR
                            MsgBox(Resources2.StringTable.GetString(6972))
                        Else  '. GB
                            MsgBox(Resources2.StringTable.GetString(7198))
                        End If

                        ' Only a successful send schedules ReloadLicenseFileFromServer, 3000
                        ' milliseconds later. A failed send shows a message and still continues
                        ' below.
                        PerformSubAfterDelay(New DelayStartSub.StartSub(AddressOf Me.ReloadLicenseFileFromServer), 3000)

                    Else

                        If General.ApplicLanguageFrEn = 0 Then 'FR
                            MsgBox(Resources2.StringTable.GetString(7400))
                        Else  '. GB
                            MsgBox(Resources2.StringTable.GetString(7620))
                        End If
                    End If
                End If
            End If

        End If

        ' InStrRev is 1-based, so if the separator is at position 7, Left keeps the first 6
        ' characters. When the separator is not found, InStrRev gives 0 and Left with -1 throws.
        SlashPos = InStrRev(Application.ExecutablePath, Resources2.StringTable.GetString(7808))
        AppFolder = Strings.Left(Application.ExecutablePath, SlashPos - 1)
        LocalFileName = AppFolder & Resources2.StringTable.GetString(7814)

        Result = False

        ' An empty StartUpdateVersion skips the whole download check.
        If Len(General.StartUpdateVersion) > 0 Then

            If File.Exists(LocalFileName) Then
                VersionInfo = FileVersionInfo.GetVersionInfo(LocalFileName)

                ' Both strings must parse as Version, otherwise this throws with no Catch.
                ' Example: 2.1 against 2.0.5 compares minor 1 with 0, which gives True.
                If New Version(CStr(General.StartUpdateVersion)) > New Version(VersionInfo.FileVersion) Then
                    Result = True
                End If
            Else
                Result = True
            End If

            If Result Then

                FileUrl = Resources2.StringTable.GetString(7850)

                ' A return above 0 ends the click after a message, before any setting is saved.
                ' Any other value continues.
                If General.URLDownloadToFile(0, FileUrl, LocalFileName, 0, 0) > 0 Then

                    If General.ApplicLanguageFrEn = 0 Then 'FR
                        MsgBox(Resources2.StringTable.GetString(7944))
                    Else  '. GB
                        MsgBox(Resources2.StringTable.GetString(8086))
                    End If
                    Exit Sub
                End If
            End If
        End If

        SaveSetting(Resources2.StringTable.GetString(8184), Resources2.StringTable.GetString(8206), Resources2.StringTable.GetString(8224), CStr(1))
        SaveSetting(Resources2.StringTable.GetString(8266), Resources2.StringTable.GetString(8288), Resources2.StringTable.GetString(8306), General.EzrfVersion)
        SaveSetting(Resources2.StringTable.GetString(8338), Resources2.StringTable.GetString(8360), Resources2.StringTable.GetString(8378), General.UpdateVersion)

        ' The update version is stored twice: in plain text at the previous step, and here
        ' AES-encrypted with a table key.
        EncodedVersion = AES_Encrypt(General.UpdateVersion, Resources2.StringTable.GetString(8418))
        SaveSetting(Resources2.StringTable.GetString(8442), Resources2.StringTable.GetString(8464), Resources2.StringTable.GetString(8482), EncodedVersion)

        SaveSetting(Resources2.StringTable.GetString(8502), Resources2.StringTable.GetString(8524), Resources2.StringTable.GetString(8542), Replace(LicenceName, Resources2.StringTable.GetString(8554), Resources2.StringTable.GetString(8562)))
        SaveSetting(Resources2.StringTable.GetString(8568), Resources2.StringTable.GetString(8590), Resources2.StringTable.GetString(8608), General.UserLicenceExpiration)

        ' A licence from a file stores the serial joined with GetHardwareId between table strings.
        ' Otherwise the serial is stored alone.
        If LicenceFromFile Then
            SaveSetting(Resources2.StringTable.GetString(8642), Resources2.StringTable.GetString(8664), Resources2.StringTable.GetString(8682), LicenceNoSérie & Resources2.StringTable.GetString(8692) & GetHardwareId() & Resources2.StringTable.GetString(8700))
        Else
            SaveSetting(Resources2.StringTable.GetString(8706), Resources2.StringTable.GetString(8728), Resources2.StringTable.GetString(8746), LicenceNoSérie)
        End If

        SaveSetting(Resources2.StringTable.GetString(8756), Resources2.StringTable.GetString(8778), Resources2.StringTable.GetString(8796), GetLicenceInfo())

        ' This is the same check call whose result is mailed as Command, and it runs after the
        ' settings above are saved.
        CheckResult = CallLicenceCheck(True, True, False, False)
        SaveSetting(Resources2.StringTable.GetString(8804), Resources2.StringTable.GetString(8826), Resources2.StringTable.GetString(8844), CheckResult)

        ' The program starts through the shell with a Verb, in AppFolder. It starts before
        ' Me.Close and does not depend on this form.
        Dim StartProgram As New ProcessStartInfo
        StartProgram.UseShellExecute = True
        StartProgram.FileName = Resources2.StringTable.GetString(8854)
        StartProgram.WorkingDirectory = AppFolder
        StartProgram.Verb = Resources2.StringTable.GetString(8888)
        StartProgram.Arguments = Resources2.StringTable.GetString(8902)
        Process.Start(StartProgram)

        ' Close this form
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds a mail over SMTP on port 587 with SSL. Every value except the serial is encrypted
    ''' with General.Key_C. Returns 0 once Send completes and 1 on any exception.
    ''' </summary>
    Private Function SendRegisterUserEmailToEzServer() As Integer

        Dim smtpSender As SmtpClient
        Dim fromAddress As MailAddress
        Dim toAddress As MailAddress
        Dim EmailMsg As MailMessage

        Dim EncodingSerialNumber As String
        Dim LicenceStatus As String
        Dim Command As String
        Dim Version As String
        Dim WinUserName As String
        Dim ComputerKind As String
        Dim CpuInfo As String
        Dim UserEmail As String
        Dim UserName As String

        Dim Body As String

        Try

            smtpSender = New SmtpClient(Resources2.StringTable.GetString(8908), 587)
            smtpSender.EnableSsl = True
            smtpSender.Credentials = New NetworkCredential(Resources2.StringTable.GetString(8940), Resources2.StringTable.GetString(8976))

            fromAddress = New MailAddress(Resources2.StringTable.GetString(9018), Resources2.StringTable.GetString(9054))
            toAddress = New MailAddress(Resources2.StringTable.GetString(9070), Resources2.StringTable.GetString(9112))

            EmailMsg = New MailMessage(fromAddress, toAddress)
            EmailMsg.BodyEncoding = Encoding.UTF8
            EmailMsg.Subject = Resources2.StringTable.GetString(9126)

            ' The serial is the only value encrypted with a key from the string table instead of
            ' General.Key_C.
            EncodingSerialNumber = AES_Encrypt(LicenceNoSérie, Resources2.StringTable.GetString(9156))
            ' LicenceStatus and Command differ only in the last CallLicenceCheck argument.
            LicenceStatus = AES_Encrypt(CallLicenceCheck(True, True, False, True), General.Key_C)
            Command = AES_Encrypt(CallLicenceCheck(True, True, False, False), General.Key_C)
            Version = AES_Encrypt(General.EzrfVersion, General.Key_C)
            ' The two name fields go through AES_UTF8_Encrypt, and all other fields through
            ' AES_Encrypt.
            WinUserName = AES_UTF8_Encrypt(GetUserName(GetCurrentUser()), General.Key_C)
            ComputerKind = AES_Encrypt(GetComputerKind(), General.Key_C)
            CpuInfo = AES_Encrypt(GetCpuInfo(), General.Key_C)
            UserEmail = AES_Encrypt(LicenceUserEmail, General.Key_C)
            UserName = AES_UTF8_Encrypt(LicenceName, General.Key_C)

            ' The body alternates nine table labels with the nine encrypted values, in the order
            ' they were computed.
            Body = Resources2.StringTable.GetString(9176) & EncodingSerialNumber & Resources2.StringTable.GetString(9210) & LicenceStatus & Resources2.StringTable.GetString(9218) & Command & Resources2.StringTable.GetString(9226) & Version & Resources2.StringTable.GetString(9234) & WinUserName &
                    Resources2.StringTable.GetString(9242) & ComputerKind & Resources2.StringTable.GetString(9250) & CpuInfo & Resources2.StringTable.GetString(9258) & UserEmail & Resources2.StringTable.GetString(9266) & UserName

            EmailMsg.Body = Body
            smtpSender.Send(EmailMsg)
            Return 0

        Catch ex As Exception
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' When the server check fails, nothing is downloaded and no message is shown.
    ''' </summary>
    Private Sub ReloadLicenseFileFromServer()
        If CheckIfFileExistsOnObnoRioServer(Resources2.StringTable.GetString(9274)) Then
            DownloadPrivateFileFromVeldatoRFserverToIsolatedStorage(Resources2.StringTable.GetString(9310), General.IsoEncodFilename)
        End If
    End Sub

    ''' <summary>
    ''' Closing here saves no setting and starts no program.
    ''' </summary>
    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub


End Class
End Namespace
