' Fills the form's licence fields (user name and serial number, plus a language-dependent suffix)
' from one of three sources. Two of them are a saved purchase message, parsed either after
' Base64-decoding a section of it or as plain text; the third is encrypted strings read through
' ReadEncryptedString. Each reader sets LicenceName, LicenceNoSérie and the two text boxes, and
' the mail readers set LicenceFromMail only on success. A failure shows a message chosen by
' General.ApplicLanguageFrEn (0 picks the first string) and closes the form. Box notifications
' from CBIOS4NET become a code sent as a window message to this form's handle.
Imports CBIOS4NET

Namespace LorraNor
Partial Public Class LorraNorForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the whole file as UTF-8, checks its markers, cuts out a Base64 block, decodes it and
    ''' takes the name, serial and user e-mail at fixed offsets from markers. The two outer branches
    ''' run the same parse with different strings and offsets, chosen by whether the path from the
    ''' first string exists. Fini records failure: an exception, a failed marker test or an empty
    ''' name or serial all end in the closing message.
    ''' </summary>
    Private Sub LireEmlAchat()

        Dim Email As String
        Dim p As Integer
        Dim Fini As Boolean

        Fini = False
        Email = ""

        Try
            If (My.Computer.FileSystem.FileExists(Resources2.StringTable.GetString(4176))) Then
                Using sr As New System.IO.StreamReader(System.IO.File.OpenRead(Resources2.StringTable.GetString(4218)), System.Text.Encoding.UTF8)
                    Email = sr.ReadToEnd()
                End Using

                ' The condition needs the first marker and at least one of the other two; And does
                ' not short-circuit, so every Contains call runs.
                If ((Email.Contains(Resources2.StringTable.GetString(4260))) And (Email.Contains(Resources2.StringTable.GetString(4294)) Or (Email.Contains(Resources2.StringTable.GetString(4338))))) Then

                    ' If neither start marker is found, p stays -1 and the later Substring throws,
                    ' which the Catch turns into failure.
                    p = Email.IndexOf(Resources2.StringTable.GetString(4362))
                    If (p = -1) Then
                        p = Email.IndexOf(Resources2.StringTable.GetString(4406))
                    End If
                    ' IndexOf returns -1 on no match, so e is 1 exactly when the end marker is
                    ' missing; a match at 500 gives e = 502, keeping two characters from the match
                    ' position.
                    Dim e As Integer = Email.IndexOf(Resources2.StringTable.GetString(4430), p) + 2
                    If (e = 1) Then
                        Dim k As Integer = Email.IndexOf(Resources2.StringTable.GetString(4438), p)
                        If (k <> -1) Then
                            ' Fallback end: 37 characters before the second marker, or the last
                            ' character of the text when that marker is absent too.
                            e = k - 37
                        Else
                            e = Email.Length - 1
                        End If
                    End If


                    ' The slice from p up to e is decoded; text that is not valid Base64 raises
                    ' FormatException, which is handled below.
                    Dim decoded() As Byte = Convert.FromBase64String(Email.Substring(p, e - p))
                    Dim s As String = System.Text.Encoding.UTF8.GetString(decoded)

                    If (s.Contains(Resources2.StringTable.GetString(4454))) Then
                        p = s.IndexOf(Resources2.StringTable.GetString(4494))
                        Dim l As Integer = s.IndexOf(Resources2.StringTable.GetString(4512), p)
                        ' The name starts 8 characters after the marker start and ends at the next
                        ' terminator: a marker at 100 and a terminator at 130 give 22 characters
                        ' from 108.
                        LicenceName = s.Substring(p + 8, l - p - 8)
                        MsgBox(LicenceName)

                        UtilisateurTextBox.Text = LicenceName

                        p = s.IndexOf(Resources2.StringTable.GetString(4518))
                        p = s.IndexOf(Resources2.StringTable.GetString(4540), p)
                        ' The four characters at the marker set the skip to the serial: 5
                        ' normally, 6 when they contain the test string. The same l5 is reused for
                        ' the e-mail offset below.
                        Dim type As String = s.Substring(p, 4)
                        Dim l5 As Integer = 5
                        If (type.Contains(Resources2.StringTable.GetString(4550))) Then
                            l5 = 6
                        End If
                        ' The serial is always taken as exactly 29 characters; a shorter remainder
                        ' throws.
                        LicenceNoSérie = s.Substring(p + l5, 29)
                        MsgBox(LicenceNoSérie)

                        If (General.ApplicLanguageFrEn = 0) Then
                            NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(4556)
                        Else
                            NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(4594)
                        End If

                        ' Moves past the serial plus 5 characters so the next marker search starts
                        ' after it; with p at 200 the search begins at 234.
                        p = p + 29 + 5
                        p = s.IndexOf(Resources2.StringTable.GetString(4632), p) + l5
                        Dim l2 As Integer = s.IndexOf(Resources2.StringTable.GetString(4642), p)

                        LicenceUserEmail = s.Substring(p, l2 - p)
                        MsgBox(LicenceUserEmail)
                    Else
                        Fini = True
                    End If
                Else
                    Fini = True
                End If

            Else
                Using sr As New System.IO.StreamReader(System.IO.File.OpenRead(Resources2.StringTable.GetString(4656)), System.Text.Encoding.UTF8)
                    Email = sr.ReadToEnd()
                End Using
                If ((Email.Contains(Resources2.StringTable.GetString(4704))) And (Email.Contains(Resources2.StringTable.GetString(4744)) Or (Email.Contains(Resources2.StringTable.GetString(4788))))) Then

                    p = Email.IndexOf(Resources2.StringTable.GetString(4812))
                    If (p = -1) Then
                        p = Email.IndexOf(Resources2.StringTable.GetString(4856))
                    End If
                    Dim e As Integer = Email.IndexOf(Resources2.StringTable.GetString(4880), p) + 2
                    If (e = 1) Then
                        Dim k As Integer = Email.IndexOf(Resources2.StringTable.GetString(4888), p)
                        If (k <> -1) Then
                            e = k - 37
                        Else
                            e = Email.Length - 1
                        End If
                    End If


                    Dim decoded() As Byte = Convert.FromBase64String(Email.Substring(p, e - p))
                    Dim s As String = System.Text.Encoding.UTF8.GetString(decoded)

                    If (s.Contains(Resources2.StringTable.GetString(4904))) Then
                        p = s.IndexOf(Resources2.StringTable.GetString(4954))
                        Dim l As Integer = s.IndexOf(Resources2.StringTable.GetString(4962), p)
                        ' Same cut as the other branch but with a 3-character skip: a marker at
                        ' 100 and a terminator at 130 give 27 characters from 103.
                        LicenceName = s.Substring(p + 3, l - p - 3)
                        MsgBox(LicenceName)

                        UtilisateurTextBox.Text = LicenceName

                        p = s.IndexOf(Resources2.StringTable.GetString(4968))
                        p = s.IndexOf(Resources2.StringTable.GetString(4988), p)
                        Dim type As String = s.Substring(p, 4)
                        Dim l5 As Integer = 5
                        If (type.Contains(Resources2.StringTable.GetString(4998))) Then
                            l5 = 6
                        End If
                        LicenceNoSérie = s.Substring(p + l5, 29)
                        MsgBox(LicenceNoSérie)

                        If (General.ApplicLanguageFrEn = 0) Then
                            NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(5004)
                        Else
                            NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(5042)
                        End If

                        p = p + 29 + 5
                        p = s.IndexOf(Resources2.StringTable.GetString(5080), p) + l5
                        Dim l2 As Integer = s.IndexOf(Resources2.StringTable.GetString(5090), p)

                        LicenceUserEmail = s.Substring(p, l2 - p)
                        MsgBox(LicenceUserEmail)
                    Else
                        Fini = True
                    End If
                Else
                    Fini = True
                End If
            End If

            ' Reached even when every marker was found; an empty name or serial still counts as
            ' failure.
            If (LicenceName.Length = 0 Or LicenceNoSérie.Length = 0) Then
                Fini = True
            End If


        Catch ex As Exception
            ' The exception text is not shown, and since Fini is set, the closing message below
            ' follows this one.
            MsgBox(Resources2.StringTable.GetString(5104))
            Fini = True
        End Try

        If (Not Fini) Then

            ' Only success sets the flag; failure leaves it unchanged.
            LicenceFromMail = True

        Else
            If (General.ApplicLanguageFrEn = 0) Then
                MsgBox(Resources2.StringTable.GetString(5146))
            Else
                MsgBox(Resources2.StringTable.GetString(5224))
            End If
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Plain-text variant with no Base64 step and no e-mail address: the name and serial are cut
    ''' straight from the file text. Unlike LireEmlAchat, an exception only sets Fini, so the user
    ''' sees just the closing message.
    ''' </summary>
    Private Sub LireEmailAchat()

        Dim Email As String
        Dim p As Integer
        Dim EmailFind As Boolean = False
        Dim Fini As Boolean

        Fini = False
        Email = ""

        Try
            If (My.Computer.FileSystem.FileExists(Resources2.StringTable.GetString(5288))) Then
                Using sr As New System.IO.StreamReader(System.IO.File.OpenRead(Resources2.StringTable.GetString(5330)), System.Text.Encoding.UTF8)
                    Email = sr.ReadToEnd()
                End Using

                If (Email.Contains(Resources2.StringTable.GetString(5372))) Then

                    p = Email.IndexOf(Resources2.StringTable.GetString(5406))
                    ' Both searches start at the beginning of the text. The name runs from 8
                    ' characters after the marker to 2 before the terminator, so p = 40 and l = 70
                    ' give 20 characters from 48.
                    Dim l As Integer = Email.IndexOf(Resources2.StringTable.GetString(5424))
                    LicenceName = Email.Substring(p + 8, l - p - 10)

                    UtilisateurTextBox.Text = LicenceName

                    p = Email.IndexOf(Resources2.StringTable.GetString(5456))
                    ' The serial is 29 characters starting 10 after its marker.
                    LicenceNoSérie = Email.Substring(p + 10, 29)

                    If (General.ApplicLanguageFrEn = 0) Then
                        NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(5476)
                    Else
                        NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(5514)
                    End If

                Else
                    Fini = True
                End If
            Else
                Using sr As New System.IO.StreamReader(System.IO.File.OpenRead(Resources2.StringTable.GetString(5552)), System.Text.Encoding.UTF8)
                    Email = sr.ReadToEnd()
                End Using

                If (Email.Contains(Resources2.StringTable.GetString(5600))) Then

                    p = Email.IndexOf(Resources2.StringTable.GetString(5640))
                    Dim l As Integer = Email.IndexOf(Resources2.StringTable.GetString(5648))
                    ' Here the skip is 3 and 3 trailing characters are dropped: p = 40 and l = 70
                    ' give 24 characters from 43.
                    LicenceName = Email.Substring(p + 3, l - p - 6)

                    UtilisateurTextBox.Text = LicenceName

                    p = Email.IndexOf(Resources2.StringTable.GetString(5676))
                    LicenceNoSérie = Email.Substring(p + 10, 29)

                    If (General.ApplicLanguageFrEn = 0) Then
                        NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(5694)
                    Else
                        NoLicenceTextBox.Text = LicenceNoSérie & Resources2.StringTable.GetString(5732)
                    End If
                Else
                    Fini = True
                End If
            End If

            If (LicenceName.Length = 0 Or LicenceNoSérie.Length = 0) Then
                Fini = True
            End If


        Catch ex As Exception
            Fini = True
        End Try

        If (Not Fini) Then
            LicenceFromMail = True

        Else
            If (General.ApplicLanguageFrEn = 0) Then
                MsgBox(Resources2.StringTable.GetString(5770))
            Else
                MsgBox(Resources2.StringTable.GetString(5848))
            End If
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Empties both boxes so no stale value stays visible; the Licence fields are left as they are.
    ''' </summary>
    Private Sub ClearLicenceInfo()
        UtilisateurTextBox.Text = ""
        NoLicenceTextBox.Text = ""
    End Sub

    ''' <summary>
    ''' Reads the name and serial with ReadEncryptedString from RAM.General at the user and licence
    ''' positions and offsets. A Nothing result means no data and closes the form with its own
    ''' message. The serial is read only after a name is found.
    ''' </summary>
    Private Sub LireLicenceInfo()

        ClearLicenceInfo()

        Try

            Dim name As String
            Dim no As String

            name = ReadEncryptedString(RAM.General, UserRSAPos, UserOffset)
            If (Not IsNothing(name)) Then
                UtilisateurTextBox.Text = name
                LicenceName = name

                no = ReadEncryptedString(RAM.General, LicenceRSAPos, LicenceOffset)
                If (Not IsNothing(no)) Then
                    If (General.ApplicLanguageFrEn = 0) Then
                        NoLicenceTextBox.Text = no & Resources2.StringTable.GetString(6332)
                    Else
                        NoLicenceTextBox.Text = no & Resources2.StringTable.GetString(6356)
                    End If
                    ' LicenceNoSérie keeps the bare serial; only the text box gets the suffix.
                    LicenceNoSérie = no
                Else
                    If (General.ApplicLanguageFrEn = 0) Then
                        MsgBox(Resources2.StringTable.GetString(6192))
                    Else
                        MsgBox(Resources2.StringTable.GetString(6270))
                    End If
                    Me.Close()
                End If

            Else
                If (General.ApplicLanguageFrEn = 0) Then
                    MsgBox(Resources2.StringTable.GetString(6052))
                Else
                    MsgBox(Resources2.StringTable.GetString(6130))
                End If
                Me.Close()
            End If

        Catch ex As Exception
            ' On any exception, Logout is called on Crypto._cboxObnoRio and the boxes are cleared
            ' again, so a name shown before the failure is removed.
            Crypto._cboxObnoRio.Logout()

            ClearLicenceInfo()

            If (General.ApplicLanguageFrEn = 0) Then
                MsgBox(Resources2.StringTable.GetString(6380))
            Else
                MsgBox(Resources2.StringTable.GetString(6458))
            End If
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Maps the notification type to a code: 1 for BoiteTrouvee, 2 for UPdURoot, and 0, the Integer
    ''' default, for any other type, which is still sent.
    ''' </summary>
    Public Sub LocalCBManager_CBIOSNotify(e As CBIOS4NET.CBIOSNotifyEventArgs)
        Dim msg As Integer

        If (e.CBIOSNotifyType = CBIOS4NET.CBIOSBoxNotificationType.BoiteTrouvee) Then
            msg = 1
        ElseIf (e.CBIOSNotifyType = CBIOS4NET.CBIOSBoxNotificationType.UPdURoot) Then
            msg = 2
        End If
        ' Sends the code as the last argument to this form's own window, with EZRF_CBOX_NOTIFY as
        ' the message and 0 as the other parameter.
        SendMessage(CInt(Me.Handle), EZRF_CBOX_NOTIFY, 0, msg)
    End Sub


End Class
End Namespace
