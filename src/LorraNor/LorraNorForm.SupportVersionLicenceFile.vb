Imports System.IO
Imports System.Text.RegularExpressions

Namespace LorraNor
Partial Public Class LorraNorForm
    Inherits System.Windows.Forms.Form

#Region "Licence soutien technique"
    ''' <summary>
    ''' Downloads the encrypted support sheet from PrimaryServer into a Temp folder beside the
    ''' executable and looks for the line naming LicenceName. A match sets UserLicenceExpiration,
    ''' SoutienTechDate and the support end box, then the sheet is deleted; otherwise the form is
    ''' closed.
    ''' </summary>
    Public Sub CheckLicenceSoutien()
        Dim S As String, FileName As String, LocalDir As String
        Dim L As Integer
        Dim SoutienOK As Boolean
        SoutienOK = False
        ' InStrRev gives the 1-based position of the last backslash, so keeping L - 1 characters
        ' drops the file name and separator: for C:\App\x.exe, L is 7 and LocalDir is C:\App.
        L = InStrRev(Application.ExecutablePath, "\", -1, CompareMethod.Binary)
        LocalDir = Strings.Left(Application.ExecutablePath, L - 1)
        If Not Directory.Exists(LocalDir & "\Temp") Then
            Directory.CreateDirectory(LocalDir & "\Temp")
        End If
        ' Sheet de maintenance
        S = PrimaryServer & "Et_Sheet_SoutienTech.txt"
        FileName = LocalDir & "\Temp\Et_Sheet_SoutienTech.txt"
        ' URLDownloadToFile returns 0 on success; any other result skips the reading, leaving
        ' SoutienOK False.
        If URLDownloadToFile(0, S, FileName, 0, 0) = 0 Then
            Try
                Dim NameLine As String = "", DateLine As String = "", KeyLine As String = ""
                Dim sLine As String
                Using objReader As New StreamReader(FileName, System.Text.Encoding.Default)
                    sLine = objReader.ReadLine()
                    ' The first line naming LicenceName wins, and an empty line ends the scan
                    ' early, so entries after a blank line are never examined.
                    Do Until sLine Is Nothing
                        ' lecture par ligne
                        If Len(sLine) > 0 Then
                        Else
                            Exit Do
                        End If
                        ' Each line is decrypted on its own and split on semicolons: field 0 is
                        ' the name and field 1 a date made of two-character groups at positions 0,
                        ' 3 and 6. Fewer than two fields, or a date shorter than eight characters,
                        ' throws into the Catch below.
                        Dim Splitting() As String = Regex.Split(AES_Decrypt(sLine, "<DECRYPT_KEY>"), ";")
                        NameLine = Splitting(0)
                        DateLine = Splitting(1)
                        ' The first two groups swap for the English display: AA/BB/CC becomes
                        ' BB/AA/CC.
                        KeyLine = DateLine.Substring(3, 3) & DateLine.Substring(0, 3) & DateLine.Substring(6, 2)
                        If LicenceName = NameLine Then
                            UserLicenceExpiration = DateLine
                            ' The groups are reordered last group first with a 20 prefix, AA/BB/CC
                            ' giving 20CCBBAA, so GetLastObnoRioVersion can compare it with
                            ' UpdateVersionDate as a plain string.
                            SoutienTechDate = "20" & DateLine.Substring(6, 2) & DateLine.Substring(3, 2) & DateLine.Substring(0, 2)
                            If ApplicLanguageFrEn = 0 Then
                                Me.FinSoutienTechTextBox.Text = DateLine
                            Else
                                Me.FinSoutienTechTextBox.Text = KeyLine
                            End If
                            SoutienOK = True
                            Exit Do
                        End If
                        sLine = objReader.ReadLine()
                    Loop
                End Using
            Catch E As Exception
                If ApplicLanguageFrEn = 0 Then
                    MsgBox("Erreur de lecture de la licence de soutien technique." & vbCrLf & "Le programme ne sera pas démarré.", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("No technical support licence can be found." & vbCrLf & "The game will not be started.", MsgBoxStyle.OkOnly)
                End If
                Close()
            End Try
        End If

        ' The sheet is removed whether it matched or not. If Kill throws, for instance when no
        ' file was downloaded, a .download file is fetched into Temp instead, and any error from
        ' that is ignored.
        Try
            Kill(FileName)
        Catch Ex As Exception
            Try
                ' essaye de recharger
                S = PrimaryServer & "Et_Sheet_SoutienTech.download"
                FileName = LocalDir & "\Temp\Et_Sheet_SoutienTech.download"
                URLDownloadToFile(0, S, FileName, 0, 0)
            Catch Ex0 As Exception
            End Try

        End Try

        ' SoutienOK is still False here when the download failed, no line matched or reading
        ' threw.
        If SoutienOK Then
        Else
            If ApplicLanguageFrEn = 0 Then
                MsgBox("Attention : cette version est licenciée à " & LicenceName & " et ne dispose plus du soutien technique.", MsgBoxStyle.OkOnly)
            Else
                MsgBox("Warning: this version is licensed to " & LicenceName & " and is not entitled any more to technical support.", MsgBoxStyle.OkOnly)
            End If
            Close()
        End If

    End Sub

#End Region ' licence soutien technique

#Region "Vérif des mises à jour"

    ''' <summary>
    ''' Enables MAJBtn only when version.txt from SecondaryServer lists a version newer than
    ''' EzrfVersion and SoutienTechDate is not earlier than the date digits inside that version.
    ''' </summary>
    Private Sub GetLastObnoRioVersion()
        Dim ChaineMaj As String, FileName As String, LocalDir As String
        Dim V As Integer
        V = InStrRev(Application.ExecutablePath, "\", -1, CompareMethod.Binary)
        LocalDir = Strings.Left(Application.ExecutablePath, V - 1)
        ChaineMaj = SecondaryServer & "version.txt"
        FileName = LocalDir & "\version.txt"
        If URLDownloadToFile(0, ChaineMaj, FileName, 0, 0) <> 0 Then
            If ApplicLanguageFrEn = 0 Then
                MsgBox("Connexion au serveur de mise à jour impossible !", MsgBoxStyle.OkOnly)
            Else
                MsgBox("Updating server can't be reached !", MsgBoxStyle.OkOnly)
            End If
            Me.Close()
            Exit Sub
        End If

        Try
            Using objReader As New StreamReader(FileName)
                ' The first line is the latest version, the second StartUpdateVersion. A missing
                ' first line leaves UpdateVersion Nothing, so the Substring below throws into the
                ' Catch.
                UpdateVersion = objReader.ReadLine

                StartUpdateVersion = objReader.ReadLine

                Me.LastVersionTextBox.Text = UpdateVersion

                ' Characters 5 to 10 are taken as six date digits: x.yy.abcdef gives 20abcdef, the
                ' same eight-character layout as SoutienTechDate.
                UpdateVersionDate = "20" & UpdateVersion.Substring(5, 6)

                objReader.Close()
            End Using

            ' Version compares component by component, while the dates compare as strings, which
            ' orders them only because both are the same length and year first.
            If New Version(CStr(UpdateVersion)) > New Version(CStr(EzrfVersion)) And SoutienTechDate >= UpdateVersionDate Then
                Me.MAJBtn.Enabled = True
            End If

        Catch E As Exception
            ' The error is shown only if version.txt exists; either way MAJBtn keeps its state.
            If File.Exists(FileName) Then
                If ApplicLanguageFrEn = 0 Then
                    MsgBox("Erreur de lecture de la version mise à jour !", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Error reading last version !", MsgBoxStyle.OkOnly)
                End If
            End If
        End Try

    End Sub

#End Region

#Region "Lecture du fichier licence"

    Private Sub LireFichierLicence()
        Dim LMPIdTrouvé As Boolean, LicenceOk As Boolean
        Dim NumLB As Integer, IndexLB As Integer
        Dim ImageLine As String
        Dim j As Integer, i As Integer
        Dim KeyLine As String, ValueLine As String
        LMPIdTrouvé = False
        LicenceFileExist = True
        ReleaseHandle("ObnoRio.lic")
        LicenceOk = True
        ' On a match of the two-value id, from machine and user name, acceptance needs a MonType
        ' entry with one of the listed values, so LicenceOk drops to False. Without a match
        ' LicenceOk stays True and the four-value id below decides.
        If CallLicenceCheck(True, True, False, False) = GetHardwareId() Then
            LMPIdTrouvé = True
            LicenceOk = False
            NumLB = GetListCount(GetLicenceKey()) - 1
            For IndexLB = 0 To NumLB
                Dim S As String = GetListKey(GetLicenceKey(), IndexLB).ToString()
                ImageLine = GetListValue(GetLicenceKey(), IndexLB).ToString()
                If S = "MonType" Then
                    If ImageLine = "Tout" Or ImageLine = "All" Or ImageLine = "Gestionnaire" Or ImageLine = "Manager" Or
                           ImageLine = "Saisie" Or ImageLine = "Inputs" Or ImageLine = "Systèmes control" Then
                        LicenceOk = True
                    End If
                End If
            Next
        End If
        If HasLicenceFlag() Then
        Else
            If ApplicLanguageFrEn = 0 Then
                MsgBox("Veuillez contacter ElriRo pour obtenir une licence pour ce produit.",
                             MsgBoxStyle.OkOnly)
            Else
                MsgBox("Please contact ElriRo to obtain a licence for this product.",
                             MsgBoxStyle.OkOnly)
            End If
            Close()
            Return
        End If
        ' The four-value id must match the hardware id unless the two-value id already did.
        If Not (LicenceOk And (GetLicenceInfo() = GetHardwareId() Or LMPIdTrouvé)) Then
            If ApplicLanguageFrEn = 0 Then
                MsgBox("Licence invalide." & vbCrLf & "Veuillez contacter ElriRo pour obtenir une nouvelle licence.", MsgBoxStyle.OkOnly)
            Else
                MsgBox("Invalid licence." & vbCrLf & "Please contact ElriRo to obtain a new licence.", MsgBoxStyle.OkOnly)
            End If
            Close()
            Return
        End If
        LicenceFromFile = True
        j = GetListCount(GetLicenceKey()) - 1
        For i = 0 To j
            KeyLine = GetListKey(GetLicenceKey(), i).ToString()
            ValueLine = GetListValue(GetLicenceKey(), i).ToString()
            If KeyLine = "Nom" Then
                LicenceName = ValueLine
                ' The first rename feeds the second test, so both spellings end with the suffixed
                ' display name.
                If LicenceName = "PROGRAMMATION ELRIRO" Then
                    LicenceName = "ElriRo"
                End If
                If LicenceName = "ElriRo" Then
                    LicenceName = "ElriRo (programmation)"
                End If
                Me.UtilisateurTextBox.Text = LicenceName
            ElseIf KeyLine = "Série" Then
                LicenceNoSérie = ValueLine
                If ApplicLanguageFrEn = 0 Then
                    Me.NoLicenceTextBox.Text = LicenceNoSérie & " (licence)"
                Else
                    Me.NoLicenceTextBox.Text = LicenceNoSérie & " (licence)"
                End If
            ElseIf KeyLine = "Fin" Then
                ' Fin and TodayDate compare as strings, so both must share one year-first layout;
                ' an empty Fin means no expiry. Close does not leave the loop, so later entries
                ' are still read.
                If Len(ValueLine) > 0 And TodayDate > ValueLine Then
                    If ApplicLanguageFrEn = 0 Then
                        MsgBox("Licence expirée." & vbCrLf & "Veuillez contacter ElriRo pour obtenir une nouvelle licence.", MsgBoxStyle.OkOnly)
                    Else
                        MsgBox("Expired licence." & vbCrLf & "Please contact ElriRo to obtain a new licence.", MsgBoxStyle.OkOnly)
                    End If
                    Close()
                End If
            End If
        Next

    End Sub

#End Region

End Class
End Namespace
