Imports System.Management
Imports System.Runtime.InteropServices
Imports CBIOS4NET

Namespace LorraNor
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class LorraNorForm
    Inherits System.Windows.Forms.Form

    ' Short-cuts to useful classes:
    Public _cbManager As CBIOS4NET.LocalCBManager
    Public _bhObnoRio As BoxHandle

    Private AppID As Integer
    Private AdminPassword, UserPassword As String
    Private UserRSAPos, UserOffset As Integer
    Private LicenceRSAPos, LicenceOffset As Integer
    Private NbFrRSAPos, NbFrOffset As Integer
    Private ServerRSAPos, ServerOffset As Integer
    Public ConnectDeconnect As Boolean
    Public EZRF_CBOX_NOTIFY As Integer
    'Informations tirées du fichier licence ou bien du mail d'achat
    Private LicenceFileExist As Boolean
    Public LicenceFromFile As Boolean
    Public LicenceName As String
    Public LicenceNoSérie As String
    Public LicenceFromMail As Boolean
    Public LicenceUserEmail As String
    Public PrimaryServer As String
    Public SecondaryServer As String

    'Requise par le Concepteur Windows Form

    'CBOX
    ' Hands the message to the window's WndProc on the window's own thread and returns its result.
    Shared Function SendMessage(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim Target As LorraNorForm = CType(Control.FromHandle(New IntPtr(hwnd)), LorraNorForm)
        Return CInt(Target.Invoke(New Func(Of Integer)(Function()
                                                           Dim Msg As Message = Message.Create(New IntPtr(hwnd), wMsg, New IntPtr(wParam), New IntPtr(lParam))
                                                           Target.WndProc(Msg)
                                                           Return CInt(Msg.Result)
                                                       End Function)))
    End Function

    Private Shared ReadOnly RegisteredMessages As New List(Of String)

    ' Registered messages take the ids from &HC000 up, one per name.
    Shared Function RegisterWindowMessage(ByVal lpString As String) As Integer
        SyncLock RegisteredMessages
            If Not RegisteredMessages.Contains(lpString) Then RegisteredMessages.Add(lpString)
            Return &HC000 + RegisteredMessages.IndexOf(lpString)
        End SyncLock
    End Function

    ''' <summary>
    ''' These settings are assigned before InitializeComponent, so they are ready before any control
    ''' exists.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Initialisation des différentes données utiles dans le programme et placée en haut du programme 
        ' afin de facilité leur modification.
        AppID = 300
        UserPassword = "<USER_PASSWORD>"
        AdminPassword = "<ADMIN_PASSWORD>"
        UserOffset = 28
        UserRSAPos = 2
        LicenceOffset = 250
        LicenceRSAPos = 4
        NbFrOffset = 500
        NbFrRSAPos = 1
        ServerOffset = 780
        ServerRSAPos = 3
        ConnectDeconnect = True

        LicenceFileExist = False
        LicenceFromFile = False
        LicenceNoSérie = ""
        LicenceName = ""
        LicenceFromMail = False
        LicenceUserEmail = ""

        PrimaryServer = GetSetting("ObnoRio", "Config", "PrimaryServer", "203.0.113.10")
        SecondaryServer = GetSetting("ObnoRio", "Config", "SecondaryServer", "203.0.113.11")

        ' L’appel à InitializeComponent() est requis par le Concepteur Windows Form.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        EZRF_CBOX_NOTIFY = RegisterWindowMessage("CBox Notification")
    End Sub

    'Initialise l'interface, détecte la box et lit les informations de licence
    Private Sub LorraNorForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim availableBHs As BoxHandle()
        Dim VersionInfo As FileVersionInfo

        'Lit la version et la langue enregistrées
        General.EzrfVersion = GetSetting("ObnoRio", "Config", "Version", "")
        ' When no language is stored the default is 2. Any non-zero value shows English, and only
        ' 0 keeps the French texts.
        General.ApplicLanguageFrEn = CInt(GetSetting("ObnoRio", "Config", "Langue", CStr(2)))

        'Affiche l'interface en anglais
        If General.ApplicLanguageFrEn <> 0 Then
            Me.Text = "ObnoRio Update"
            UsrNameLabel.Text = "User name"
            LicenseLabel.Text = "Licence"
            ExpDateLabel.Text = "End of technical support"
            VersionActuelleLabel.Text = "Current version"
            VersionRécenteLabel.Text = "Latest version"
            MAJBtn.Text = "Update"
            CancelBtn.Text = "Cancel"
        End If

        'Vérifie la connexion internet
        If Not IsConnectionAvailable() Then
            If General.ApplicLanguageFrEn = 0 Then
                MsgBox("Aucune connexion internet n'a été détectée. La mise à jour ne peut pas être effectuée.")
            Else
                MsgBox("No internet connection was detected. The update cannot be performed.")
            End If
            Me.Close()
            Exit Sub
        End If

        General.TodayDate = GetLogicalDate()
        _cbManager = New CBIOS4NET.LocalCBManager()
        EnableNotifications()

        'Récupère la liste des box hermes détectées par le cbios
        availableBHs = _cbManager.DetectableBoxes

        'Test si le cbios a détecté une box
        If (availableBHs.Length = 0) Then
            ' Sources are tried in a fixed order: licence file first, then a purchase .eml, then a
            ' purchase .txt. The box error appears only when none exist.
            If My.Computer.FileSystem.FileExists("C:\ObnoRio\Licence\Licence.lic") Then
                LireFichierLicence()
            ElseIf My.Computer.FileSystem.FileExists("C:\ObnoRio\Licence\Achat.eml") Or My.Computer.FileSystem.FileExists("C:\ObnoRio\Licence\Purchase.eml") Then
                LireEmlAchat()
            ElseIf My.Computer.FileSystem.FileExists("C:\ObnoRio\Licence\Achat.txt") Or My.Computer.FileSystem.FileExists("C:\ObnoRio\Licence\Purchase.txt") Then
                LireEmailAchat()
            Else
                If General.ApplicLanguageFrEn = 0 Then
                    MsgBox("Aucune box hermès n'a été détecté sur le port. Veuillez vérifier la connection de la box")
                Else
                    MsgBox("No Hermès box was detected on the port. Please check the connection of the box")
                End If
                Me.Close()
            End If
        ElseIf (availableBHs.Count <= 1) Then
            ' Si la box est une hermès
            If (availableBHs(0).GetBoxInfo() = BoxTypeInfo.Hermes) Then
                'Sélectionne la première box d'hermès détectée par le cbios
                _bhObnoRio = availableBHs(0)
                'Connecte la box hermès détectée
                ConnectClicked()
            Else
                If General.ApplicLanguageFrEn = 0 Then
                    MsgBox("Veuillez connectez une box Hermès" & vbCrLf & _
                            "Ce module ne fonctionne pas avec une HV2" & vbCrLf & _
                            "Pour plus d'informations, contactez le Service Technique de PELDARO")
                Else
                    MsgBox("Please connect a Hermès box" & vbCrLf & _
                            "This module does not work with a HV2" & vbCrLf & _
                            "For more information, contact the PELDARO Technical Service")
                End If
                Me.Close()
            End If
        End If

        'Lit la version installée
        VersionInfo = FileVersionInfo.GetVersionInfo("C:\Program Files\ObnoRio\ObnoRio.exe")
        ' FileVersion must be at least 12 characters long, or Substring throws. The character at
        ' index 7 is dropped, so "1.00.00.0012" becomes "1.00.000012".
        General.EzrfVersion = VersionInfo.FileVersion.Substring(0, 7) & VersionInfo.FileVersion.Substring(8, 4)
        ObnoRioVersionTextBox.Text = General.EzrfVersion
        ' With no stored setting the automatic licence method is used.
        General.AutoLicenceMethod = CBool(GetSetting("ObnoRio", "Config", "AutoLicence", CStr(True)))

        ' The server flag file switches to the manual method. It is only checked when a connection
        ' is available, so offline the automatic method is kept.
        If General.AutoLicenceMethod Then
            If IsConnectionAvailable() Then
                If CheckIfFileExistsOnObnoRioServer("ManualLicence.flag") Then
                    General.AutoLicenceMethod = False
                End If
            End If
        End If

        If General.AutoLicenceMethod Then
            If IsConnectionAvailable() Then
                If CheckIfFileExistsOnObnoRioServer("Licences.iso") Then
                    DownloadPrivateFileFromVeldatoRFserverToIsolatedStorage("Licences.iso", General.IsoEncodFilename)
                    Application.DoEvents()
                End If
            End If
            ' The list is read even when nothing was downloaded, so a file left from an earlier
            ' run is used.
            ReadIsoLicenceList(General.IsoEncodFilename)
            ' The lookup needs both a loaded list and a non-empty serial number. Otherwise the end
            ' of support box stays blank.
            If General.LicenceDataList.Count > 0 And Len(LicenceNoSérie) > 0 Then
                If General.LicenceDataList.ContainsKey(LicenceNoSérie) Then
                    General.LicenceUserData = General.LicenceDataList(LicenceNoSérie)
                    ' Each entry in the list must be a LicenceData, or DirectCast throws.
                    General.UserLicenceExpiration = DirectCast(General.LicenceUserData, LicenceData).DateExpiration
                    General.UserLicenceExpirationAngl = DirectCast(General.LicenceUserData, LicenceData).DateExpEng
                    ' UserLicenceExpiration is read as "dd/mm/yy" and rebuilt as "20yymmdd", so
                    ' the support date sorts as text. A shorter string makes Substring throw.
                    General.SoutienTechDate = "20" & General.UserLicenceExpiration.Substring(6, 2) & General.UserLicenceExpiration.Substring(3, 2) & General.UserLicenceExpiration.Substring(0, 2)
                    If General.ApplicLanguageFrEn <> 0 Then
                        FinSoutienTechTextBox.Text = General.UserLicenceExpirationAngl
                    Else
                        FinSoutienTechTextBox.Text = General.UserLicenceExpiration
                    End If
                End If
            End If
        Else
            CheckLicenceSoutien()
        End If

        GetLastObnoRioVersion()
    End Sub

    'Empèche l'application de bloquer lors de son fermeture avec le Cbox
    Private Sub LorraNorForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        DisableNotifications()
        ' Any exception from Logout is ignored so closing the form always completes.
        Try
            If Crypto._cboxObnoRio IsNot Nothing Then
                Crypto._cboxObnoRio.Logout()
            End If
        Catch ex As Exception
        End Try
    End Sub

    'Importe le message de CBOX
    Protected Overrides Sub WndProc(ByRef msg As System.Windows.Forms.Message)
        ' The base handler runs first, so normal window messages are processed before the key box
        ' check.
        MyBase.WndProc(msg)

        ' RegisterWindowMessage returns the same id each time "CBox Notification" is registered,
        ' so notifications sent by the key box software match here.
        If msg.Msg = EZRF_CBOX_NOTIFY Then
            CBoxEventNotify(CInt(msg.LParam))
        End If
    End Sub

End Class
End Namespace
