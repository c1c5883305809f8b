Namespace LorraNor
Partial Public Class LorraNorForm
    Inherits System.Windows.Forms.Form

    'Se connecte à la box hermès détectée puis lit les informations de licence
    Private Sub ConnectClicked()
        _bhObnoRio.Login(AppID, UserPassword)
        Crypto._cboxObnoRio = _bhObnoRio
        LireLicenceInfo()
    End Sub

End Class
End Namespace
