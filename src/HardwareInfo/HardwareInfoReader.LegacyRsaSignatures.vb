Imports System.Security.Cryptography
Imports System.Xml

Namespace HardwareInfo
    Partial Friend NotInheritable Class HardwareInfoReader

        Partial Friend Class LegacyRsaProvider
            Inherits RSA

            Private _privateExponent As Object

            ''' <summary>
            ''' Checks a PKCS#1 v1.5 style signature m against the digest e for digest kind o. The
            ''' signature is run through PublicOperation, the padding is walked, and what follows is
            ''' matched in one of three layouts: an 18-byte prefix plus 16 digest bytes, a 15-byte
            ''' SHA-1 prefix plus 20 digest bytes, or the bare digest when o is zero. Any mismatch
            ''' returns False rather than throwing.
            ''' </summary>
            Public Function VerifyDigestSignature(ByVal e As Byte(), ByVal m As Byte(), ByVal o As DigestKind) As Boolean
                Dim v As Integer = m.Length
                ' The signature must be exactly the modulus length in bytes, so a 1024-bit key
                ' only accepts 128-byte signatures.
                If v <> _keySizeBytes Then
                    Return False
                End If
                Dim w As Byte() = PublicOperation(m)
                ' The recovered block must start with 00 01. Both bytes are checked before the
                ' padding loop reads index 2 onward.
                If w(0) <> 0 Then
                    Return False
                End If
                If w(1) <> 1 Then
                    Return False
                End If
                Dim x As Integer = w.Length
                Dim y As Integer = 2
                Dim z As Byte
                ' Steps over the 0xFF padding run until the zero separator. If the separator is
                ' not found before the last byte, or any padding byte is not 0xFF, the check
                ' fails.
                Do
                    If y >= x - 1 Then
                        Return False
                    End If
                    z = w(y)
                    If z = 0 Then
                        Exit Do
                    End If
                    If z <> 255 Then
                        Return False
                    End If
                    y += 1
                Loop
                ' Moves y past the zero separator, so aa counts only the bytes that carry the
                ' digest structure. Example: a 128-byte block with 91 0xFF bytes has its separator
                ' at index 93, so y becomes 94 and aa is 128 - 94 = 34.
                y += 1
                Dim aa As Integer = x - y
                ' A 34-byte tail is 18 prefix bytes followed by a 16-byte digest. The byte at
                ' offset 13 inside the prefix must hold the numeric DigestKind value.
                If aa = 34 Then
                    If w(y + 13) <> CByte(o) Then
                        Return False
                    End If
                    ' That kind byte is zeroed in w before the prefix is compared, so the
                    ' comparison against DigestInfoPrefix expects a zero at that offset. This
                    ' mutates w, which is a local result and is not returned.
                    w(y + 13) = 0
                    If Not RangeEquals(w, y, CType(DigestInfoPrefix, Byte()), 0, 18) Then
                        Return False
                    End If
                    Return RangeEquals(w, y + 18, e, 0, 16)
                End If
                ' A 35-byte tail is only accepted for SHA-1: 15 prefix bytes followed by the
                ' 20-byte digest.
                If aa = 35 AndAlso o = DigestKind.Sha1 Then
                    If Not RangeEquals(w, y, CType(DigestPrefixSha1, Byte()), 0, 15) Then
                        Return False
                    End If
                    Return RangeEquals(w, y + 15, e, 0, 20)
                End If
                ' In any other layout the tail must be the bare digest. It is accepted only when
                ' its length equals e.Length and o is numerically zero.
                If aa <> e.Length Then
                    Return False
                End If
                If CInt(o) <> 0 Then
                    Return False
                End If
                Return RangeEquals(w, y, e, 0, aa)
            End Function

            ''' <summary>
            ''' Hashes e with m and wraps the hash through BuildDigestInfo for the digest kind
            ''' derived from m's exact runtime type. Unsupported hash types throw from GetDigestKind
            ''' before any hashing happens.
            ''' </summary>
            Public Function EncodePkcs1Digest(ByVal e As Byte(), ByVal m As HashAlgorithm) As Byte()
                Dim o As DigestKind = GetDigestKind(m)
                Dim v As Byte() = CType(ComputeHashOf(m, e), Byte())
                Dim w As Byte() = BuildDigestInfo(v, o)
                Return w
            End Function

            ''' <summary>
            ''' Hashes the message e with m, then delegates to VerifyDigestSignature with signature
            ''' o. The digest kind comes from the type of m, so the same hash object decides both
            ''' the hash and the expected prefix layout.
            ''' </summary>
            Public Function VerifyHashSignature(ByVal e As Byte(), ByVal m As HashAlgorithm, ByVal o As Byte()) As Boolean
                Dim v As DigestKind = GetDigestKind(m)
                Dim w As Byte() = CType(ComputeHashOf(m, e), Byte())
                Return VerifyDigestSignature(w, o, v)
            End Function

            ''' <summary>
            ''' Both RSA overrides map directly onto the class's raw key operations: EncryptValue
            ''' uses PublicOperation and DecryptValue uses PrivateOperation.
            ''' </summary>
            Public Overrides Function EncryptValue(ByVal e As Byte()) As Byte()
                Return PublicOperation(e)
            End Function

            Public Overrides Function DecryptValue(ByVal e As Byte()) As Byte()
                Return PrivateOperation(e)
            End Function

            Public Overrides ReadOnly Property KeyExchangeAlgorithm As String
                Get
                    Return Messages.Resources2.GetString(18638)
                End Get
            End Property

            Public Overrides ReadOnly Property SignatureAlgorithm As String
                Get
                    Return Messages.Resources2.GetString(18672)
                End Get
            End Property

            ''' <summary>
            ''' Key size is derived from the stored byte length, for example 128 bytes gives 1024
            ''' bits. Setting it always throws, so the size can only come from the key material.
            ''' </summary>
            Public Overrides Property KeySize As Integer
                Get
                    Return _keySizeBytes * 8
                End Get
                Set(ByVal value As Integer)
                    Throw New ArgumentException()
                End Set
            End Property

            ''' <summary>
            ''' Drops the references to the modulus and all private components. After this, any
            ''' operation that reads them sees Nothing.
            ''' </summary>
            Protected Overrides Sub Dispose(ByVal e As Boolean)
                _modulus = Nothing
                _coefficientQInv = Nothing
                _exponentDQ = Nothing
                _exponentDP = Nothing
                _primeQ = Nothing
                _exponentP = Nothing
                _privateExponent = Nothing
                _inverseQ = Nothing
            End Sub

            ''' <summary>
            ''' Compares w bytes of e starting at m with o starting at v. It returns at the first
            ''' difference, and a count of zero returns True. Indexes are not checked first, so a
            ''' range past either array end raises IndexOutOfRangeException.
            ''' </summary>
            Private Function RangeEquals(ByVal e As Byte(), ByVal m As Integer, ByVal o As Byte(), ByVal v As Integer, ByVal w As Integer) As Boolean
                Dim x As Integer = 0
                Do While x < w
                    If e(x + m) <> o(x + v) Then
                        Return False
                    End If
                    x += 1
                Loop
                Return True
            End Function

            ''' <summary>
            ''' Left-pads e with zeros to length m, so { AB, CD } with m = 4 becomes { 00, 00, AB,
            ''' CD }. An array already at least m long is returned as the same instance, without
            ''' truncation.
            ''' </summary>
            Private Function ResizeBuffer(ByVal e As Byte(), ByVal m As Integer) As Byte()
                Dim o As Integer = e.Length
                If o >= m Then
                    Return e
                End If
                Dim v As Byte() = New Byte(m - 1) {}
                Dim w As Integer = m - o
                Dim x As Integer = 0
                Do While x < w
                    v(x) = 0
                    x += 1
                Loop
                ArrayCopy(e, 0, v, w, o)
                Return v
            End Function

            Private Function BigNumberToBase64(ByVal e As BigNumber) As String
                Dim m As Byte() = CType(BigNumberToBytes(e), Byte())
                Return CStr(ToBase64(m))
            End Function

            ''' <summary>
            ''' Element name m is compared with the expected name o ignoring case. On a mismatch it
            ''' returns False and leaves v unchanged. On a match the element text is read,
            ''' Base64-decoded and wrapped in a new BigNumber. Malformed Base64 surfaces as the
            ''' FormatException from Convert.FromBase64String.
            ''' </summary>
            Private Function ReadXmlBigNumber(ByVal e As XmlReader, ByVal m As String, ByVal o As String, ByRef v As BigNumber) As Boolean
                If CompareStrings(m, o, True) <> 0 Then
                    Return False
                End If
                Dim w As String = CStr(ReaderReadString(e))
                Dim x As Byte() = CType(FromBase64(w), Byte())
                Dim y As New BigNumber(x)
                v = y
                Return True
            End Function

            ''' <summary>
            ''' Matches the exact runtime type by reference, so only MD5CryptoServiceProvider and
            ''' SHA1CryptoServiceProvider are accepted. Derived classes and other MD5 or SHA-1
            ''' implementations fall through to the ArgumentException.
            ''' </summary>
            Private Function GetDigestKind(ByVal e As HashAlgorithm) As DigestKind
                Dim m As Type = e.GetType()
                If SameReference(m, TypeFromHandle(GetType(MD5CryptoServiceProvider).TypeHandle)) Then
                    Return DigestKind.Md5
                End If
                If SameReference(m, TypeFromHandle(GetType(SHA1CryptoServiceProvider).TypeHandle)) Then
                    Return DigestKind.Sha1
                End If
                Throw New ArgumentException(Messages.Resources2.GetString(18760))
            End Function

            ''' <summary>
            ''' These shared helpers take Object and cast before calling the framework member.
            ''' Passing the wrong type raises InvalidCastException at the cast rather than at the
            ''' caller.
            ''' </summary>
            Friend Shared Function ReaderMoveToContent(ByVal e As Object) As XmlNodeType
                Return CType(e, XmlReader).MoveToContent()
            End Function

            Friend Shared Function ReaderName(ByVal e As Object) As Object
                Return CType(e, XmlReader).Name
            End Function

            Friend Shared Function ReaderReadString(ByVal e As Object) As Object
                Return CType(e, XmlReader).ReadString()
            End Function

            Friend Shared Sub ReaderReadEndElement(ByVal e As Object)
                CType(e, XmlReader).ReadEndElement()
            End Sub

            ''' <summary>
            ''' Used for Type comparisons, where reference equality is sufficient because the
            ''' runtime keeps one Type object per loaded type.
            ''' </summary>
            Friend Shared Function SameReference(ByVal e As Object, ByVal m As Object) As Boolean
                Return Object.ReferenceEquals(e, m)
            End Function

            Friend Shared Function BigNumberToBytes(ByVal e As Object) As Object
                Return CType(e, BigNumber).ToByteArray()
            End Function

            Friend Shared Function BigNumberGreaterOrEqual(ByVal e As Object, ByVal m As Object) As Boolean
                Return CType(e, BigNumber) >= CType(m, BigNumber)
            End Function

            Friend Shared Function BigNumberModPow(ByVal e As Object, ByVal m As Object, ByVal o As Object) As Object
                Return CType(e, BigNumber).ModPow(CType(m, BigNumber), CType(o, BigNumber))
            End Function

            Friend Shared Function BigNumberMultiply(ByVal e As Object, ByVal m As Object) As Object
                Return CType(e, BigNumber) * CType(m, BigNumber)
            End Function

            Friend Shared Function BigNumberNotEqual(ByVal e As Object, ByVal m As Object) As Boolean
                Return CType(e, BigNumber) <> CType(m, BigNumber)
            End Function

            Friend Shared Function ToBigNumber(ByVal e As Integer) As Object
                Return CType(e, BigNumber)
            End Function

            Friend Shared Function BigNumberSubtract(ByVal e As Object, ByVal m As Object) As Object
                Return CType(e, BigNumber) - CType(m, BigNumber)
            End Function

            Friend Shared Function BigNumberModInverse(ByVal e As Object, ByVal m As Object) As Object
                Return CType(e, BigNumber).ModInverse(CType(m, BigNumber))
            End Function

            Friend Shared Function BigNumberNotEqualToUInt(ByVal e As Object, ByVal m As UInteger) As Boolean
                Return CType(e, BigNumber) <> m
            End Function

            Friend Shared Sub FillRandomBytes(ByVal e As Object, ByVal m As Object)
                CType(e, RandomNumberGenerator).GetBytes(CType(m, Byte()))
            End Sub

            Friend Shared Sub ArrayCopy(ByVal e As Object, ByVal m As Integer, ByVal o As Object, ByVal v As Integer, ByVal w As Integer)
                Array.Copy(CType(e, Array), m, CType(o, Array), v, w)
            End Sub

            Friend Shared Function MapNameToOid(ByVal e As Object) As Object
                Return CryptoConfig.MapNameToOID(CStr(e))
            End Function

            Friend Shared Function CompareStrings(ByVal e As Object, ByVal m As Object, ByVal o As Boolean) As Integer
                Return String.Compare(CStr(e), CStr(m), o)
            End Function

            Friend Shared Function ComputeHashOf(ByVal e As Object, ByVal m As Object) As Object
                Return CType(e, HashAlgorithm).ComputeHash(CType(m, Byte()))
            End Function

            Friend Shared Function ToBase64(ByVal e As Object) As Object
                Return Convert.ToBase64String(CType(e, Byte()))
            End Function

            Friend Shared Function FromBase64(ByVal e As Object) As Object
                Return Convert.FromBase64String(CStr(e))
            End Function

            Friend Shared Function TypeFromHandle(ByVal e As RuntimeTypeHandle) As Type
                Return Type.GetTypeFromHandle(e)
            End Function

            Friend Shared Sub InitializeArrayData(ByVal e As Object, ByVal m As RuntimeFieldHandle)
                System.Runtime.CompilerServices.RuntimeHelpers.InitializeArray(CType(e, Array), m)
            End Sub
        End Class

        Partial Friend Class BigNumber
            ''' <summary>
            ''' The number of digits currently in use. It can be smaller than the length of the
            ''' _digits array.
            ''' </summary>
            Friend _digitCount As UInteger
            ''' <summary>
            ''' A UInteger array stored as Object. Code that indexes it casts it back first, as the
            ''' third constructor does.
            ''' </summary>
            Friend _digits As Object

            ''' <summary>
            ''' Allocates m digits and counts all of them as used. m must be at least 1, since New
            ''' UInteger(CInt(m) - 1) with m = 0 yields an empty array while _digitCount still
            ''' reports 0.
            ''' </summary>
            Public Sub New(ByVal e As ModularResult, ByVal m As UInteger)
                If Not IsInitialized() Then
                    EnsureInitialized()
                End If
                _digitCount = 1UI
                InitializeBase(Me)
                _digits = New UInteger(CInt(m) - 1) {}
                _digitCount = m
                IsReady()
            End Sub

            ''' <summary>
            ''' The digit array is cloned from e only when IsReady returns True. The digit count is
            ''' copied from e in every case.
            ''' </summary>
            Public Sub New(ByVal e As BigNumber)
                EnsureInitialized()
                IsInitialized()
                If IsReady() Then
                    _digitCount = 1UI
                    InitializeBase(Me)
                    _digits = CType(CloneDigits(e._digits), UInteger())
                End If
                _digitCount = e._digitCount
            End Sub

            ''' <summary>
            ''' Copies e's used digits into _digits. When IsInitialized is False, the array is first
            ''' allocated with capacity m, which must be at least e._digitCount or the copy loop
            ''' goes out of range. When both IsInitialized and IsReady are True, only the count is
            ''' taken and the loop is skipped.
            ''' </summary>
            Public Sub New(ByVal e As BigNumber, ByVal m As UInteger)
                Dim o As UInteger
                EnsureInitialized()
                _digitCount = 1UI
                InitializeBase(Me)
                If IsInitialized() Then
                    If IsReady() Then
                        _digitCount = e._digitCount
                        Return
                    End If
                Else
                    _digits = New UInteger(CInt(m) - 1) {}
                End If
                o = 0UI
                Do While o < e._digitCount
                    DirectCast(_digits, UInteger())(CInt(o)) = DirectCast(e._digits, UInteger())(CInt(o))
                    o += 1UI
                Loop
                _digitCount = e._digitCount
            End Sub
        End Class

    End Class
End Namespace
