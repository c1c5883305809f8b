' Holds one licence record and converts it to and from two "||"-separated text forms.
' GetConcatenateLicenceData builds a plain form of 22 fields, and the string-array constructor
' reads it back. GetEncodateLicenceData builds an encrypted form of 23 fields, with Email added at
' index 2, and the single-string constructor reads it back. In the encrypted form, selected fields
' are first encrypted with their own General keys, then the whole joined line is encrypted with
' Key_EZ, so writer and reader must keep the same positions and keys. List fields travel as one
' field joined by the private Get...String helpers.
Imports System.Text.RegularExpressions

Namespace LorraNor
Public Class LicenceData

    Public Utilisateur As String = ""
    Public NoLicence As String = ""
    Public NoLicenceKey As String = ""
    Public Email As String = ""
    Public UserPrivilège As Integer = 0
    ''' <summary>
    ''' These defaults remain for the parameterless and (Key, Name) constructors, which never assign
    ''' the dates.
    ''' </summary>
    Public DateExpiration As String = "2023-12-31"
    Public DateExpEng As String = "Dec 31,2023"
    Public MultiScène As Integer = 0
    Public VeldatoShow As Integer = 0
    Public NbFréq As Integer = 0
    Public HardwareID As String = ""
    Public ShortID As String = ""
    ''' <summary>
    ''' The list fields start empty; the parsing constructors append to them rather than replacing
    ''' them.
    ''' </summary>
    Public RejectHID As New List(Of String)
    Public DateModifHID As New List(Of String)
    Public EzrfVersion As String = ""
    Public Language As String = ""
    Public CompUserName As New List(Of String)
    Public ComputerName As New List(Of String)
    Public ComputerInfo As New List(Of String)

    Public Param101 As String = ""
    Public Param102 As String = ""
    Public Param103 As String = ""
    Public Param104 As String = ""
    Public Param105 As String = ""

    ''' <summary>
    ''' The CInt conversions here are not guarded, so a non-numeric privilege, MultiScn, EzShow or
    ''' NbFr string throws. When RejHID is given, this instance holds that same List object; when it
    ''' is Nothing, the empty list is kept.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Key As String, ByVal Privilège As String, ByVal LicenceExp As String, ByVal LicenceExpAngl As String, ByVal MultiScn As String, ByVal EzShow As String, ByVal NbFr As String, ByVal HID As String, ByVal RejHID As List(Of String))
        Utilisateur = Name
        NoLicence = Key
        NoLicenceKey = Key
        UserPrivilège = CInt(Privilège)
        DateExpiration = LicenceExp
        DateExpEng = LicenceExpAngl
        MultiScène = CInt(MultiScn)
        VeldatoShow = CInt(EzShow)
        NbFréq = CInt(NbFr)
        HardwareID = HID
        If Not IsNothing(RejHID) Then RejectHID = RejHID
    End Sub

    ''' <summary>
    ''' The key comes first and the name second here, the reverse of the other constructor.
    ''' Privilege is set to 3 and every other field keeps its default.
    ''' </summary>
    Public Sub New(ByVal Key As String, ByVal Name As String)
        Utilisateur = Name
        NoLicence = Key
        NoLicenceKey = Key
        UserPrivilège = 3
    End Sub

    ''' <summary>
    ''' Expects the plain form already split on "||", in GetConcatenateLicenceData order. Indexes 3
    ''' to 9 are read outside any Try, so an array with fewer than 10 elements throws.
    ''' </summary>
    Public Sub New(ByVal SpltLn() As String)
        Utilisateur = SpltLn(0)
        NoLicence = SpltLn(1)
        NoLicenceKey = SpltLn(1)
        Try
            ' A non-numeric value such as "x" makes CInt throw, so the privilege falls back to 3.
            UserPrivilège = CInt(SpltLn(2))
        Catch ex As Exception
            UserPrivilège = 3
        End Try
        DateExpiration = SpltLn(3)
        DateExpEng = SpltLn(4)
        Try
            MultiScène = CInt(SpltLn(5))
        Catch ex As Exception
            MultiScène = 0
        End Try
        Try
            VeldatoShow = CInt(SpltLn(6))
        Catch ex As Exception
            VeldatoShow = 0
        End Try
        ' An empty field gives zero without attempting a conversion.
        If SpltLn(7).Length <> 0 Then
            Try
                NbFréq = CInt(SpltLn(7))
            Catch ex As Exception
                NbFréq = 0
            End Try
        Else
            NbFréq = 0
        End If
        HardwareID = SpltLn(8)
        ShortID = SpltLn(9)
        ' Everything from index 10 sits in one Try with an empty Catch. With a 14-element array,
        ' for example, the two lists, EzrfVersion and Language are set, SpltLn(14) then throws,
        ' and the remaining fields silently keep their defaults.
        Try
            If SpltLn(10).Length > 0 Then
                ' The escaped pattern splits on the literal "||", so "a||b" yields "a" and "b".
                Dim rejectHidItems As String() = Regex.Split(SpltLn(10), "\|\|")
                For i As Integer = 0 To rejectHidItems.Length - 1
                    RejectHID.Add(rejectHidItems(i))
                Next
            End If
            If SpltLn(11).Length > 0 Then
                Dim dateModifItems As String() = Regex.Split(SpltLn(11), "\|\|")
                For j As Integer = 0 To dateModifItems.Length - 1
                    DateModifHID.Add(dateModifItems(j))
                Next
            End If
            EzrfVersion = SpltLn(12)
            Language = SpltLn(13)
            If SpltLn(14).Length > 0 Then
                Dim compUserNameItems As String() = Regex.Split(SpltLn(14), "\|\|")
                For i As Integer = 0 To compUserNameItems.Length - 1
                    CompUserName.Add(compUserNameItems(i))
                Next
            End If
            If SpltLn(15).Length > 0 Then
                Dim computerNameItems As String() = Regex.Split(SpltLn(15), "\|\|")
                For j As Integer = 0 To computerNameItems.Length - 1
                    ComputerName.Add(computerNameItems(j))
                Next
            End If
            If SpltLn(16).Length > 0 Then
                Dim computerInfoItems As String() = Regex.Split(SpltLn(16), "\|\|")
                For k As Integer = 0 To computerInfoItems.Length - 1
                    ComputerInfo.Add(computerInfoItems(k))
                Next
            End If
            Param101 = SpltLn(17)
            Param102 = SpltLn(18)
            Param103 = SpltLn(19)
            Param104 = SpltLn(20)
            Param105 = SpltLn(21)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Decrypts the whole line with Key_EZ and splits it into fields whose positions and keys
    ''' mirror GetEncodateLicenceData. Failures in that outer decryption, or while reading indexes 0
    ''' to 10, are not caught and leave the constructor as exceptions.
    ''' </summary>
    Public Sub New(ByVal LgnEncodé As String)
        Dim SpltLn() As String = Regex.Split(General.AES_UTF8_Decrypt(LgnEncodé, General.Key_EZ), "\|\|")
        Utilisateur = General.AES_UTF8_Decrypt(SpltLn(0), General.Key_C)
        ' NoLicenceKey is kept equal to NoLicence, as in the other constructors.
        NoLicence = General.AES_Decrypt(SpltLn(1), General.Key_E)
        NoLicenceKey = NoLicence
        Email = General.AES_Decrypt(SpltLn(2), General.Key_JP)
        Try
            UserPrivilège = CInt(SpltLn(3))
        Catch ex As Exception
            UserPrivilège = 3
        End Try
        DateExpiration = General.AES_Decrypt(SpltLn(4), General.Key_L)
        DateExpEng = General.AES_Decrypt(SpltLn(5), General.Key_L)
        Try
            MultiScène = CInt(SpltLn(6))
        Catch ex As Exception
            MultiScène = 0
        End Try
        Try
            VeldatoShow = CInt(SpltLn(7))
        Catch ex As Exception
            VeldatoShow = 0
        End Try
        If SpltLn(8).Length <> 0 Then
            Try
                ' NbFréq is written encrypted with Key_JP, so it is decrypted before conversion; a
                ' decryption or conversion failure gives zero.
                NbFréq = CInt(General.AES_Decrypt(SpltLn(8), General.Key_JP))
            Catch ex As Exception
                NbFréq = 0
            End Try
        Else
            NbFréq = 0
        End If
        HardwareID = SpltLn(9)
        ShortID = SpltLn(10)
        Try
            ' RejectHID is written without its own encryption, protected only by the outer Key_EZ
            ' layer, so it is split directly.
            If SpltLn(11).Length > 0 Then
                Dim rejectHidItems As String() = Regex.Split(SpltLn(11), "\|\|")
                For i As Integer = 0 To rejectHidItems.Length - 1
                    RejectHID.Add(rejectHidItems(i))
                Next
            End If

            ' Field 12 holds DateModifHID encrypted with Key_L, matching the dateModif value written
            ' at this position.
            Dim dateModif As String = General.AES_Decrypt(SpltLn(12), General.Key_L)
            If dateModif.Length > 0 Then
                Dim dateModifItems As String() = Regex.Split(dateModif, "\|\|")
                For j As Integer = 0 To dateModifItems.Length - 1
                    DateModifHID.Add(dateModifItems(j))
                Next
            End If

            EzrfVersion = SpltLn(13)
            Language = SpltLn(14)

            ' Each of these three lists was encrypted as one joined string with Key_RF, so it is
            ' decrypted first and then split on "||".
            Dim compUserNameText As String = General.AES_Decrypt(SpltLn(15), General.Key_RF)
            If compUserNameText.Length > 0 Then
                Dim compUserNameItems As String() = Regex.Split(compUserNameText, "\|\|")
                For i As Integer = 0 To compUserNameItems.Length - 1
                    CompUserName.Add(compUserNameItems(i))
                Next
            End If

            Dim computerNameText As String = General.AES_Decrypt(SpltLn(16), General.Key_RF)
            If computerNameText.Length > 0 Then
                Dim computerNameItems As String() = Regex.Split(computerNameText, "\|\|")
                For j As Integer = 0 To computerNameItems.Length - 1
                    ComputerName.Add(computerNameItems(j))
                Next
            End If

            Dim computerInfoText As String = General.AES_Decrypt(SpltLn(17), General.Key_RF)
            If computerInfoText.Length > 0 Then
                Dim computerInfoItems As String() = Regex.Split(computerInfoText, "\|\|")
                For k As Integer = 0 To computerInfoItems.Length - 1
                    ComputerInfo.Add(computerInfoItems(k))
                Next
            End If
            Param101 = SpltLn(18)
            Param102 = SpltLn(19)
            Param103 = SpltLn(20)
            Param104 = SpltLn(21)
            Param105 = SpltLn(22)
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Copies by plain assignment, so the list fields end up as the very same List objects as the
    ''' source and later Adds on either are seen by both. NoLicence and NoLicenceKey are not
    ''' assigned and keep this instance's values.
    ''' </summary>
    Public Sub Copy(ByVal LicData As LicenceData)
        Utilisateur = LicData.Utilisateur
        Email = LicData.Email
        UserPrivilège = LicData.UserPrivilège
        DateExpiration = LicData.DateExpiration
        DateExpEng = LicData.DateExpEng
        MultiScène = LicData.MultiScène
        VeldatoShow = LicData.VeldatoShow
        NbFréq = LicData.NbFréq
        HardwareID = LicData.HardwareID
        ShortID = LicData.ShortID
        RejectHID = LicData.RejectHID
        DateModifHID = LicData.DateModifHID
        EzrfVersion = LicData.EzrfVersion
        Language = LicData.Language
        CompUserName = LicData.CompUserName
        ComputerName = LicData.ComputerName
        ComputerInfo = LicData.ComputerInfo
        Param101 = LicData.Param101

        Param102 = LicData.Param102
        Param103 = LicData.Param103
        Param104 = LicData.Param104
        Param105 = LicData.Param105
    End Sub
    ''' <summary>
    ''' Joins the items with "||" and no separator at either end, so the items "a" and "b" give
    ''' "a||b" and an empty list gives "".
    ''' </summary>
    Private Function GetRejectHIDString() As String
        Dim s As String = ""
        For Each part As String In RejectHID
            If s.Length <> 0 Then s &= "||"
            s &= part
        Next
        Return s
    End Function
    ''' <summary>
    ''' Uses the same joining rule as GetRejectHIDString; the encrypted form encrypts this result
    ''' with Key_L as one field.
    ''' </summary>
    Private Function GetDateModifHIDString() As String
        Dim s As String = ""
        For Each part As String In DateModifHID
            If s.Length <> 0 Then s &= "||"
            s &= part
        Next
        Return s
    End Function

    ''' <summary>
    ''' Uses the same joining rule; the encrypted form encrypts the result with Key_RF.
    ''' </summary>
    Private Function GetCompUserNameString() As String
        Dim s As String = ""
        For Each part As String In CompUserName
            If s.Length <> 0 Then s &= "||"
            s &= part
        Next
        Return s
    End Function
    ''' <summary>
    ''' Uses the same joining rule; the encrypted form encrypts the result with Key_RF.
    ''' </summary>
    Private Function GetComputerNameString() As String
        Dim s As String = ""
        For Each part As String In ComputerName
            If s.Length <> 0 Then s &= "||"
            s &= part
        Next
        Return s
    End Function
    ''' <summary>
    ''' Uses the same joining rule; the encrypted form encrypts the result with Key_RF.
    ''' </summary>
    Private Function GetComputerInfoString() As String
        Dim s As String = ""
        For Each info As String In ComputerInfo
            If s.Length <> 0 Then s &= "||"
            s &= info
        Next
        Return s
    End Function

    ''' <summary>
    ''' Produces the plain form that the string-array constructor parses, with Email left out.
    ''' String.Concat turns the Integer fields into their decimal text, so a privilege of 3 appears
    ''' as "3".
    ''' </summary>
    Public Function GetConcatenateLicenceData() As String
        Return String.Concat(Utilisateur, "||", NoLicence, "||", UserPrivilège, "||", DateExpiration, "||", DateExpEng, "||", MultiScène, "||", VeldatoShow, "||", NbFréq, "||", HardwareID, "||", ShortID, "||", GetRejectHIDString, "||", GetDateModifHIDString, "||", EzrfVersion, "||", Language, "||", GetCompUserNameString, "||", GetComputerNameString, "||", GetComputerInfoString, "||", Param101, "||", Param102, "||", Param103, "||", Param104, "||", Param105)
    End Function

    ''' <summary>
    ''' Each sensitive field is encrypted with the key its reader expects: Key_C for the user, Key_E
    ''' for the licence number, Key_L for both dates and the modification list, Key_JP for NbFréq
    ''' and Email, and Key_RF for the three computer lists.
    ''' </summary>
    Public Function GetEncodateLicenceData() As String
        Dim user As String = General.AES_UTF8_Encrypt(Utilisateur, General.Key_C)
        Dim licence As String = General.AES_Encrypt(NoLicence, General.Key_E)

        Dim lic As String = General.AES_Encrypt(DateExpiration, General.Key_L)
        Dim liceng As String = General.AES_Encrypt(DateExpEng, General.Key_L)


        Dim nbfreq As String = General.AES_Encrypt(NbFréq.ToString, General.Key_JP)
        Dim mail As String = General.AES_Encrypt(Email, General.Key_JP)
        Dim dateModif As String = General.AES_Encrypt(GetDateModifHIDString, General.Key_L)
        Dim comByUsr As String = General.AES_Encrypt(GetCompUserNameString, General.Key_RF)
        Dim comByName As String = General.AES_Encrypt(GetComputerNameString, General.Key_RF)
        Dim comByInfo As String = General.AES_Encrypt(GetComputerInfoString, General.Key_RF)

        ' Email sits at index 2 between the licence number and the privilege, so from there on
        ' each position is one higher than in the plain form. The finished line is then encrypted
        ' with Key_EZ, matching the first step of the single-string constructor.
        Return General.AES_UTF8_Encrypt(String.Concat(user, "||", licence, "||", mail, "||", UserPrivilège, "||", lic, "||", liceng, "||", MultiScène, "||", VeldatoShow, "||", nbfreq, "||", HardwareID, "||", ShortID, "||", GetRejectHIDString, "||", dateModif, "||", EzrfVersion, "||", Language, "||", comByUsr, "||", comByName, "||", comByInfo, "||", Param101, "||", Param102, "||", Param103, "||", Param104, "||", Param105), General.Key_EZ)
    End Function
End Class
End Namespace
