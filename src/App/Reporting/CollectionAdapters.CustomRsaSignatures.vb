' Builds and checks PKCS#1 v1.5 style signature blocks for an RSA subclass whose key size is fixed
' by _keySizeBytes. It also supplies small shared helpers that wrap XmlReader, BigNumber, array
' and crypto-library calls behind Object parameters. SignData and VerifyData hash the input, map
' the hash object to a HashAlgorithmId, and hand off to SignHash or VerifyHash. SignHash lays out
' 00 01, a run of FF bytes, 00, an optional prefix from _cachedState or _cachedHandle, and the
' hash, then passes the block to DecryptBlock. VerifyHash runs a signature through EncryptBlock
' and parses the same layout back, so both sides depend on the same two prefix fields.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Xml

Namespace App.Reporting
    Partial Friend NotInheritable Class CollectionAdapters
        Partial Friend Class CustomRsa
            Inherits RSA

            ''' <summary>
            ''' Builds a block exactly _keySizeBytes long and returns what DecryptBlock produces
            ''' from it. The hash must already be computed; its length is checked only in the MD and
            ''' SHA-1 cases.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Public Function SignHash(hash() As Byte, algorithm As HashAlgorithmId) As Byte()
                Dim hashLength As Integer = hash.Length
                Dim padLength As Integer = 0
                ' padLength is the number of FF bytes: key length minus the three fixed bytes (00,
                ' 01, 00) minus the payload. The MD payload is 34 bytes (18-byte prefix plus
                ' 16-byte hash), SHA-1's is 35 (15 plus 20), and with None the hash alone is the
                ' payload. Any other algorithm value leaves padLength at 0, which the check below
                ' rejects.
                Select Case algorithm
                    Case HashAlgorithmId.MD2, HashAlgorithmId.MD4, HashAlgorithmId.MD5
                        If hashLength <> 16 Then
                            Throw New ArgumentException(StringTable.StringLookup.GetString(12164))
                        End If
                        padLength = _keySizeBytes - 3 - 34
                    Case HashAlgorithmId.None
                        padLength = _keySizeBytes - 3 - hashLength
                    Case HashAlgorithmId.Sha1
                        If hashLength <> 20 Then
                            Throw New ArgumentException(StringTable.StringLookup.GetString(12232))
                        End If
                        padLength = _keySizeBytes - 3 - 35
                End Select
                ' At least eight FF bytes are required, so the key must be at least 45 bytes for
                ' the MD cases, 46 for SHA-1, and hash length plus 11 for None; a None hash longer
                ' than the key makes padLength negative and also lands here.
                If padLength < 8 Then
                    Throw New ArgumentException(StringTable.StringLookup.GetString(12302))
                End If
                ' Worked layout for a 128-byte key with MD5: padLength is 91, bytes 2 to 92 are
                ' FF, byte 93 is 0, the prefix fills 94 to 111 and the hash fills 112 to 127,
                ' ending exactly at the last index.
                Dim block As Byte() = New Byte(_keySizeBytes - 1) {}
                block(0) = 0
                block(1) = 1
                Dim index As Integer = 0
                While index < padLength
                    block(index + 2) = 255
                    index += 1
                End While
                ' Zero separator after the FF run; VerifyHash scans for this byte to find where
                ' the payload starts.
                block(padLength + 2) = 0
                Select Case algorithm
                    Case HashAlgorithmId.None
                        ArrayCopy(hash, 0, block, padLength + 3, hashLength)
                    Case HashAlgorithmId.Sha1
                        ' SHA-1 layout for a 128-byte key: padLength is 90, the prefix fills 93 to
                        ' 107 and the hash fills 108 to 127.
                        ArrayCopy(_cachedHandle, 0, block, padLength + 3, 15)
                        ArrayCopy(hash, 0, block, padLength + 3 + 15, hashLength)
                    Case HashAlgorithmId.MD2, HashAlgorithmId.MD4, HashAlgorithmId.MD5
                        ArrayCopy(_cachedState, 0, block, padLength + 3, 18)
                        ' Byte 13 of the copied prefix is overwritten with the enum value, which
                        ' is what distinguishes MD2, MD4 and MD5 blocks; VerifyHash reads it back
                        ' from the same position.
                        block(padLength + 3 + 13) = CByte(algorithm)
                        ArrayCopy(hash, 0, block, padLength + 3 + 18, hashLength)
                End Select
                Return DecryptBlock(block)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Public Function VerifyHash(hash() As Byte, algorithmName As String, signature() As Byte) As Boolean
                ' Name-based overload; ParsePaddingMode turns the string into a HashAlgorithmId
                ' before the shared check runs.
                Dim algorithm As HashAlgorithmId = ParsePaddingMode(algorithmName)
                Return VerifyHash(hash, signature, algorithm)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Public Function VerifyHash(hash() As Byte, signature() As Byte, algorithm As HashAlgorithmId) As Boolean
                Dim signatureLength As Integer = signature.Length
                If signatureLength <> _keySizeBytes Then
                    Return False
                End If
                Dim block As Byte() = EncryptBlock(signature)
                If block(0) <> 0 Then
                    Return False
                End If
                If block(1) <> 1 Then
                    Return False
                End If
                Dim blockLength As Integer = block.Length
                Dim index As Integer = 2
                ' Skips the FF run from index 2 and stops just past the first 0, so index ends at
                ' the payload start. Any byte other than FF or 0 fails, and reaching the final
                ' byte without a 0 fails, which leaves at least one payload byte.
                Do
                    If index >= blockLength - 1 Then
                        Return False
                    End If
                    Dim current As Byte = block(index)
                    If current = 0 Then
                        index += 1
                        Exit Do
                    End If
                    If current <> 255 Then
                        Return False
                    End If
                    index += 1
                Loop
                ' The payload length selects the layout: 34 bytes means an MD block, 35 with Sha1
                ' means a SHA-1 block, and anything else is treated as a bare hash. For a 128-byte
                ' key and MD5, the 0 sits at 93, index becomes 94 and remaining is 34.
                Dim remaining As Integer = blockLength - index
                If remaining = 34 Then
                    If block(index + 13) <> CByte(algorithm) Then
                        Return False
                    End If
                    ' The algorithm byte is zeroed in the decoded block before the 18-byte prefix
                    ' comparison, because SignHash wrote the enum value over that position of its
                    ' prefix copy. Only the local block is changed.
                    block(index + 13) = 0
                    If Not BytesEqual(block, index, DirectCast(_cachedState, Byte()), 0, 18) Then
                        Return False
                    End If
                    ' The hash must hold at least 16 bytes, otherwise BytesEqual indexes past its
                    ' end.
                    Return BytesEqual(block, index + 18, hash, 0, 16)
                End If
                If remaining = 35 AndAlso algorithm = HashAlgorithmId.Sha1 Then
                    If Not BytesEqual(block, index, DirectCast(_cachedHandle, Byte()), 0, 15) Then
                        Return False
                    End If
                    Return BytesEqual(block, index + 15, hash, 0, 20)
                End If
                ' Bare-hash case: accepted only when the payload length equals the hash length and
                ' the caller asked for None.
                If remaining <> hash.Length Then
                    Return False
                End If
                If algorithm <> HashAlgorithmId.None Then
                    Return False
                End If
                Return BytesEqual(block, index, hash, 0, remaining)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Public Function SignData(data() As Byte, hashAlgorithm As HashAlgorithm) As Byte()
                ' GetAlgorithmId runs first, so an unsupported hash object throws before any
                ' hashing work is done.
                Dim algorithm As HashAlgorithmId = GetAlgorithmId(hashAlgorithm)
                Dim hash As Byte() = hashAlgorithm.ComputeHash(data)
                Dim signature As Byte() = SignHash(hash, algorithm)
                Return signature
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Public Function VerifyData(data() As Byte, hashAlgorithm As HashAlgorithm, signature() As Byte) As Boolean
                ' Mirrors SignData: the hash is recomputed from data with the same algorithm
                ' object and checked by the HashAlgorithmId overload of VerifyHash.
                Dim algorithm As HashAlgorithmId = GetAlgorithmId(hashAlgorithm)
                Dim hash As Byte() = hashAlgorithm.ComputeHash(data)
                Return VerifyHash(hash, signature, algorithm)
            End Function

            ''' <summary>
            ''' The raw value operations add no padding; they pass the bytes straight to the block
            ''' routines that signing and verification use.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Public Overrides Function EncryptValue(rgb() As Byte) As Byte()
                Return EncryptBlock(rgb)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Public Overrides Function DecryptValue(rgb() As Byte) As Byte()
                Return DecryptBlock(rgb)
            End Function

            Public Overrides ReadOnly Property KeyExchangeAlgorithm() As String
                <MethodImpl(MethodImplOptions.NoInlining)> _
                Get
                    Return StringTable.StringLookup.GetString(12334)
                End Get
            End Property

            Public Overrides ReadOnly Property SignatureAlgorithm() As String
                <MethodImpl(MethodImplOptions.NoInlining)> _
                Get
                    Return StringTable.StringLookup.GetString(12368)
                End Get
            End Property

            ''' <summary>
            ''' Size is reported in bits from the byte count in _keySizeBytes; the setter always
            ''' throws, so the key size cannot be changed through this property.
            ''' </summary>
            Public Overrides Property KeySize() As Integer
                <MethodImpl(MethodImplOptions.NoInlining)> _
                Get
                    Return _keySizeBytes * 8
                End Get
                <MethodImpl(MethodImplOptions.NoInlining)> _
                Set(value As Integer)
                    Throw New ArgumentException()
                End Set
            End Property

            ''' <summary>
            ''' Drops the references to the stored key components, from private exponent to modulus.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Protected Overrides Sub Dispose(disposing As Boolean)
                _privateExponent = Nothing
                _coefficient = Nothing
                _exponentQ = Nothing
                _exponentP = Nothing
                _primeQ = Nothing
                _primeP = Nothing
                _exponent = Nothing
                _modulus = Nothing
            End Sub

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Private Function BytesEqual(first() As Byte, firstOffset As Integer, second() As Byte, secondOffset As Integer, count As Integer) As Boolean
                Dim index As Integer = 0
                While index < count
                    If first(index + firstOffset) <> second(index + secondOffset) Then
                        Return False
                    End If
                    index += 1
                End While
                Return True
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Private Function PadLeft(data() As Byte, length As Integer) As Byte()
                Dim dataLength As Integer = data.Length
                If dataLength >= length Then
                    Return data
                End If
                Dim result() As Byte = New Byte(length - 1) {}
                Dim padCount As Integer = length - dataLength
                Dim index As Integer = 0
                While index < padCount
                    result(index) = 0
                    index += 1
                End While
                ArrayCopy(data, 0, result, padCount, dataLength)
                Return result
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Private Function ToBase64(value As BigNumber) As String
                Dim bytes As Byte() = CType(BigNumberToBytes(value), Byte())
                Return CType(BytesToBase64(bytes), String)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Private Function TryReadBigNumber(reader As XmlReader, elementName As String, expectedName As String, ByRef value As BigNumber) As Boolean
                If CompareStrings(elementName, expectedName, True) <> 0 Then
                    Return False
                End If
                Dim text As String = CType(ReaderReadString(reader), String)
                Dim bytes As Byte() = CType(Base64ToBytes(text), Byte())
                Dim number As BigNumber = New BigNumber(bytes)
                value = number
                Return True
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Private Function GetAlgorithmId(hashAlgorithm As HashAlgorithm) As HashAlgorithmId
                Dim hashType As Type = hashAlgorithm.GetType()
                If hashType Is GetType(MD5CryptoServiceProvider) Then
                    Return HashAlgorithmId.MD5
                End If
                If hashType Is GetType(SHA1CryptoServiceProvider) Then
                    Return HashAlgorithmId.Sha1
                End If
                Throw New ArgumentException(StringTable.StringLookup.GetString(12456))
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Sub RunBootstrap()
                Bootstrap.Bootstrapper.Initialize()
            End Sub

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function AlwaysTrue() As Boolean
                Return True
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function AlwaysFalse() As Boolean
                Return False
            End Function

            ''' <summary>
            ''' These shared wrappers take Object and cast to the concrete type before delegating,
            ''' so an argument of the wrong type raises InvalidCastException at the cast rather than
            ''' a compile-time error.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function ReaderMoveToContent(reader As Object) As XmlNodeType
                Return CType(reader, XmlReader).MoveToContent()
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function ReaderName(reader As Object) As Object
                Return CType(reader, XmlReader).Name
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function ReaderReadString(reader As Object) As Object
                Return CType(reader, XmlReader).ReadString()
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Sub ReaderReadEndElement(reader As Object)
                CType(reader, XmlReader).ReadEndElement()
            End Sub

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function AreSameReference(first As Object, second As Object) As Boolean
                Return first Is second
            End Function

            ''' <summary>
            ''' The BigNumber helpers follow the same pattern: each casts its Object arguments to
            ''' BigNumber and returns the operator or method result, boxed as Object where the
            ''' return type is Object.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberToBytes(value As Object) As Object
                Return CType(value, BigNumber).GetBytes()
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberGreaterOrEqual(first As Object, second As Object) As Boolean
                Return CType(first, BigNumber) >= CType(second, BigNumber)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberModPow(value As Object, exponent As Object, modulus As Object) As Object
                Return CType(value, BigNumber).ModPow(CType(exponent, BigNumber), CType(modulus, BigNumber))
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberMultiply(first As Object, second As Object) As Object
                Return CType(first, BigNumber) * CType(second, BigNumber)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberNotEqual(first As Object, second As Object) As Boolean
                Return CType(first, BigNumber) <> CType(second, BigNumber)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function ToBigNumber(value As Integer) As Object
                Return CType(value, BigNumber)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberSubtract(first As Object, second As Object) As Object
                Return CType(first, BigNumber) - CType(second, BigNumber)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberModInverse(value As Object, modulus As Object) As Object
                Return CType(value, BigNumber).ModInverse(CType(modulus, BigNumber))
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function BigNumberNotEqualUInt(first As Object, second As UInteger) As Boolean
                Return CType(first, BigNumber) <> second
            End Function

            ''' <summary>
            ''' Fills the whole buffer in place; the buffer must be a Byte array.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Sub FillRandomBytes(generator As Object, buffer As Object)
                CType(generator, RandomNumberGenerator).GetBytes(CType(buffer, Byte()))
            End Sub

            ''' <summary>
            ''' Wraps Array.Copy; SignHash relies on it to place prefixes and hashes at computed
            ''' offsets, so a length that runs past either array surfaces as an ArgumentException
            ''' from Array.Copy.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Sub ArrayCopy(source As Object, sourceIndex As Integer, destination As Object, destinationIndex As Integer, length As Integer)
                Array.Copy(CType(source, Array), sourceIndex, CType(destination, Array), destinationIndex, length)
            End Sub

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function MapNameToOid(name As Object) As Object
                Return CryptoConfig.MapNameToOID(CType(name, String))
            End Function

            ''' <summary>
            ''' Returns the usual String.Compare ordering value; TryReadBigNumber treats 0 as a
            ''' match.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function CompareStrings(first As Object, second As Object, ignoreCase As Boolean) As Integer
                Return String.Compare(CType(first, String), CType(second, String), ignoreCase)
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function ComputeHashProxy(hashAlgorithm As Object, data As Object) As Object
                Return CType(hashAlgorithm, HashAlgorithm).ComputeHash(CType(data, Byte()))
            End Function
        End Class
    End Class
End Namespace
