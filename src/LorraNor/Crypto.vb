Namespace LorraNor
Module Crypto

    ' Session of the Hermès box once logged in: closing the form or a failed read logs it out.
    Public _cboxObnoRio As CBIOS4NET.BoxHandle

    ' A block is one RSA-1024 cipher text.
    Private Const BlockLength As Integer = 128

    ''' <summary>
    ''' Reads the block at Offset of the box memory zone and decrypts it with the box's RSA key
    ''' number RSAPos. Returns Nothing when the block is blank.
    ''' </summary>
    Public Function ReadEncryptedString(ByVal Zone As CBIOS4NET.RAM, ByVal RSAPos As Integer, ByVal Offset As Integer) As String
        Dim Block As Byte() = _cboxObnoRio.ReadMemory(Zone, Offset, BlockLength)
        If Array.TrueForAll(Block, Function(b) b = 0) Then
            Return Nothing
        End If
        Return System.Text.Encoding.UTF8.GetString(_cboxObnoRio.RSADecrypt(RSAPos, Block))
    End Function

End Module
End Namespace
