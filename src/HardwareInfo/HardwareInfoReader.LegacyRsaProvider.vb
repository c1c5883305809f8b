Option Compare Text

Imports System.Security.Cryptography

Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader
    Partial Friend Class LegacyRsaProvider
        Inherits RSA

        Private Shared DigestInfoPrefix As Byte()

        Private Shared DigestPrefixSha1 As Byte()

        ''' <summary>
        ''' Byte length of every raw block. The parameterless constructor sets 128, the other uses
        ''' integer division (2048 bits gives 256), and ImportParameters replaces it with the
        ''' modulus array length.
        ''' </summary>
        Private _keySizeBytes As Integer

        ''' <summary>
        ''' Holds the modulus, taken from parameters.Modulus. Both raw operations reduce by it, and
        ''' IsKeyValid compares it with P times Q.
        ''' </summary>
        Private _inverseQ As BigNumber

        Private _publicExponent As BigNumber

        ''' <summary>
        ''' Holds the prime P, taken from parameters.P.
        ''' </summary>
        Private _exponentP As BigNumber

        Private _primeQ As BigNumber

        ''' <summary>
        ''' DP and DQ are only stored and exported; the raw operations use the full private
        ''' exponent, not these parts.
        ''' </summary>
        Private _exponentDP As BigNumber

        Private _exponentDQ As BigNumber

        Private _coefficientQInv As BigNumber

        ''' <summary>
        ''' Holds the private exponent, taken from parameters.D. DecryptRaw, and therefore
        ''' SignDigest, throws while it is Nothing.
        ''' </summary>
        Private _modulus As BigNumber

        Public Sub New()
            _keySizeBytes = 128
        End Sub

        Public Sub New(ByVal keySize As Integer)
            _keySizeBytes = keySize \ 8
        End Sub

        Public Overrides Sub ImportParameters(ByVal parameters As RSAParameters)
            _keySizeBytes = parameters.Modulus.Length
            _inverseQ = New BigNumber(parameters.Modulus)
            _publicExponent = New BigNumber(parameters.Exponent)
            ' Each private part is optional, so a key with only modulus and exponent can be
            ' imported; any missing part stays Nothing.
            _exponentP = If(Not (CObj(parameters.P) Is Nothing), New BigNumber(parameters.P), Nothing)
            _primeQ = If(Not (CObj(parameters.Q) Is Nothing), New BigNumber(parameters.Q), Nothing)
            _exponentDP = If(Not (CObj(parameters.DP) Is Nothing), New BigNumber(parameters.DP), Nothing)
            _exponentDQ = If(Not (CObj(parameters.DQ) Is Nothing), New BigNumber(parameters.DQ), Nothing)
            _coefficientQInv = If(Not (CObj(parameters.InverseQ) Is Nothing), New BigNumber(parameters.InverseQ), Nothing)
            _modulus = If(Not (CObj(parameters.D) Is Nothing), New BigNumber(parameters.D), Nothing)
        End Sub

        Public Overrides Function ExportParameters(ByVal includePrivateParameters As Boolean) As RSAParameters
            Dim result As RSAParameters
            result = New RSAParameters With {
                .Modulus = _inverseQ.GetBytes(),
                .Exponent = _publicExponent.GetBytes()
            }
            If Not includePrivateParameters Then
                Return result
            End If
            result.P = _exponentP.GetBytes()
            result.Q = _primeQ.GetBytes()
            result.DP = _exponentDP.GetBytes()
            result.DQ = _exponentDQ.GetBytes()
            result.InverseQ = _coefficientQInv.GetBytes()
            result.D = _modulus.GetBytes()
            Return result
        End Function

        ''' <summary>
        ''' Public-key operation: the input must be exactly one block long and, read as a number,
        ''' below the modulus; it is raised to the public exponent mod the modulus and handed to
        ''' ResizeBuffer with the block length.
        ''' </summary>
        Public Function EncryptRaw(ByVal data As Byte()) As Byte()
            If data.Length <> _keySizeBytes Then
                Throw New ArgumentException(Resources2.StringTable.GetString(17830))
            End If
            If _inverseQ Is Nothing Then
                Throw New ArgumentException(Resources2.StringTable.GetString(17902))
            End If
            Dim value As BigNumber
            value = New BigNumber(data)
            ' A value at or above the modulus would be reduced before exponentiation, so a
            ' different value would come back out.
            If value >= _inverseQ Then
                Throw New ArgumentException(Resources2.StringTable.GetString(17928))
            End If
            value = value.ModPow(_publicExponent, _inverseQ)
            Dim bytes As Byte()
            bytes = value.GetBytes()
            Return ResizeBuffer(bytes, _keySizeBytes)
        End Function

        ''' <summary>
        ''' Private-key operation, built like EncryptRaw but raising to D; SignDigest calls it to
        ''' produce signatures.
        ''' </summary>
        Public Function DecryptRaw(ByVal data As Byte()) As Byte()
            If data.Length <> _keySizeBytes Then
                Throw New ArgumentException(Resources2.StringTable.GetString(17974))
            End If
            If _modulus Is Nothing Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18046))
            End If
            Dim value As BigNumber
            value = New BigNumber(data)
            If value >= _inverseQ Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18088))
            End If
            value = value.ModPow(_modulus, _inverseQ)
            Dim bytes As Byte()
            bytes = value.GetBytes()
            Return ResizeBuffer(bytes, _keySizeBytes)
        End Function

        ''' <summary>
        ''' Checks only that the modulus equals P times Q and that the public exponent shares no
        ''' factor with (P-1)(Q-1). For P=5 and Q=11, phi is 40: exponent 3 passes, exponent 5 gives
        ''' gcd 5 and fails.
        ''' </summary>
        Public Function IsKeyValid() As Boolean
            Dim product As BigNumber
            product = _exponentP * _primeQ
            If product <> _inverseQ Then
                Return False
            End If
            Dim pMinusOne As BigNumber
            pMinusOne = _exponentP - 1
            Dim qMinusOne As BigNumber
            qMinusOne = _primeQ - 1
            Dim phi As BigNumber
            phi = pMinusOne * qMinusOne
            Dim divisor As BigNumber
            divisor = _publicExponent.Gcd(phi)
            If divisor <> 1UI Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Builds a type 2 block: 00, 02, random padding, 00, then the data. At least 8 padding
        ''' bytes are required, so a 128-byte block carries at most 117 data bytes (128-3-117=8).
        ''' </summary>
        Public Function EncryptPadded(ByVal data As Byte(), ByVal useOaep As Boolean) As Byte()
            If useOaep Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18134))
            End If
            Dim dataLength As Integer
            dataLength = data.Length
            Dim padLength As Integer
            padLength = _keySizeBytes - 3 - dataLength
            If padLength < 8 Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18204))
            End If
            Dim block As Byte()
            block = New Byte(_keySizeBytes - 1) {}
            block(0) = 0
            block(1) = 2
            Dim padding As Byte()
            padding = New Byte(padLength - 1) {}
            Dim rng As RNGCryptoServiceProvider
            rng = New RNGCryptoServiceProvider()
            rng.GetNonZeroBytes(padding)
            rng.Dispose()
            ' After this loop no padding byte is zero, because a zero would be taken as the
            ' separator when DecryptPadded scans the block.
            For i As Integer = 0 To padLength - 1
                If padding(i) = 0 Then
                    padding(i) = CByte(i And &HFF)
                End If
                If CByte(i And &HFF) = 0 Then
                    padding(i) = 1
                End If
            Next
            Array.Copy(padding, 0, block, 2, padLength)
            ' The separator sits right after the padding, and the data then fills the block
            ' exactly to its end.
            block(padLength + 2) = 0
            Array.Copy(data, 0, block, padLength + 3, dataLength)
            Return EncryptRaw(block)
        End Function

        ''' <summary>
        ''' Reverses EncryptPadded: after the 00 02 header, the first zero byte from index 2 onward
        ''' ends the padding, and every byte after it is returned.
        ''' </summary>
        Public Function DecryptPadded(ByVal data As Byte(), ByVal useOaep As Boolean) As Byte()
            If useOaep Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18236))
            End If
            Dim block As Byte()
            block = DecryptRaw(data)
            If block(0) <> 0 OrElse block(1) <> 2 Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18306))
            End If
            Dim length As Integer
            length = block.Length
            Dim index As Integer
            index = 2
            While index < length - 1 AndAlso block(index) <> 0
                index += 1
            End While
            ' A block with no zero before its last byte throws; a zero found only at the last byte
            ' also throws, because the scan stops before reading that byte.
            If index >= length - 1 Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18356))
            End If
            index += 1
            Dim resultLength As Integer
            resultLength = length - index
            Dim result As Byte()
            result = New Byte(resultLength - 1) {}
            Array.Copy(block, index, result, 0, resultLength)
            Return result
        End Function

        ''' <summary>
        ''' Option Compare Text makes these Select Case string tests case-insensitive. Only two
        ''' names are accepted, so SignHash and VerifyHash reach just two of the kinds that
        ''' SignDigest handles.
        ''' </summary>
        Public Function ParseDigestKind(ByVal hashName As String) As DigestKind
            Dim kind As DigestKind
            Select Case hashName
                Case Resources2.StringTable.GetString(18390)
                    kind = DigestKind.Md5
                Case Resources2.StringTable.GetString(18400)
                    kind = DigestKind.Sha1
                Case Else
                    Throw New ArgumentException(Resources2.StringTable.GetString(18412))
            End Select
            Return kind
        End Function

        Public Function SignHash(ByVal hash As Byte(), ByVal hashName As String) As Byte()
            Dim kind As DigestKind
            kind = ParseDigestKind(hashName)
            Return SignDigest(hash, kind)
        End Function

        ''' <summary>
        ''' Builds a type 1 block: 00, 01, FF bytes, 00, the digest prefix, then the hash. With
        ''' SHA-1 and a 128-byte block, padLength is 128-3-35=90, the prefix takes bytes 93 to 107,
        ''' and the hash takes 108 to 127.
        ''' </summary>
        Public Function SignDigest(ByVal hash As Byte(), ByVal kind As DigestKind) As Byte()
            Dim hashLength As Integer
            hashLength = hash.Length
            Dim padLength As Integer
            padLength = 0
            ' Any kind not listed leaves padLength at 0, so the check below throws.
            Select Case kind
                Case DigestKind.None
                    padLength = _keySizeBytes - 3 - hashLength
                Case DigestKind.Sha1
                    If hashLength <> 20 Then
                        Throw New ArgumentException(Resources2.StringTable.GetString(18536))
                    End If
                    padLength = _keySizeBytes - 3 - 35
                Case DigestKind.Md2, DigestKind.Md4, DigestKind.Md5
                    If hashLength <> 16 Then
                        Throw New ArgumentException(Resources2.StringTable.GetString(18468))
                    End If
                    padLength = _keySizeBytes - 3 - 34
            End Select
            If padLength < 8 Then
                Throw New ArgumentException(Resources2.StringTable.GetString(18606))
            End If
            Dim block As Byte()
            block = New Byte(_keySizeBytes - 1) {}
            block(0) = 0
            block(1) = 1
            For i As Integer = 0 To padLength - 1
                block(i + 2) = 255
            Next
            block(padLength + 2) = 0
            Select Case kind
                Case DigestKind.None
                    Array.Copy(hash, 0, block, padLength + 3, hashLength)
                Case DigestKind.Sha1
                    Array.Copy(DigestPrefixSha1, 0, block, padLength + 3, 15)
                    Array.Copy(hash, 0, block, padLength + 3 + 15, hashLength)
                Case DigestKind.Md2, DigestKind.Md4, DigestKind.Md5
                    Array.Copy(DigestInfoPrefix, 0, block, padLength + 3, 18)
                    ' Byte 13 of the shared prefix is overwritten with the numeric kind, so one
                    ' 18-byte prefix serves MD2, MD4 and MD5.
                    block(padLength + 3 + 13) = CByte(kind)
                    Array.Copy(hash, 0, block, padLength + 3 + 18, hashLength)
            End Select
            ' Signing is the raw private-exponent operation applied to the formatted block.
            Return DecryptRaw(block)
        End Function

        ''' <summary>
        ''' The name is resolved as in SignHash; the check itself is done by VerifyDigestSignature,
        ''' which takes the signature before the kind.
        ''' </summary>
        Public Function VerifyHash(ByVal hash As Byte(), ByVal hashName As String, ByVal signature As Byte()) As Boolean
            Dim kind As DigestKind
            kind = ParseDigestKind(hashName)
            Return VerifyDigestSignature(hash, signature, kind)
        End Function

    End Class

End Class
End Namespace
