Namespace App.Reporting
Partial Friend NotInheritable Class CollectionAdapters

    Partial Friend Class ColorConverter
        ''' <summary>
        ''' Casts the argument to a String() array, so any other type throws InvalidCastException,
        ''' while Nothing elements inside the array join as empty strings.
        ''' </summary>
        Shared Function ConcatStrings(parts As Object) As Object
            Return String.Concat(CType(parts, String()))
        End Function

        Shared Function AlwaysTrue() As Boolean
            Return True
        End Function

        Shared Function AlwaysFalse() As Boolean
            Return False
        End Function

        Shared Function BuildFlagBlockA(flag1 As Boolean, flag2 As Boolean, flag3 As Boolean, flag4 As Boolean) As Object
            Return BuildFlagSummary(flag1, flag2, flag3, flag4)
        End Function

        Shared Function BuildFlagBlockB(flag1 As Boolean, flag2 As Boolean, flag3 As Boolean, flag4 As Boolean) As Object
            Return BuildPrimaryText(flag1, flag2, flag3, flag4)
        End Function

        Shared Function BuildFlagBlockC(flag1 As Boolean, flag2 As Boolean, flag3 As Boolean, flag4 As Boolean) As Object
            Return BuildHashedPrimaryText(flag1, flag2, flag3, flag4)
        End Function

        Shared Function BuildFlagBlockD(flag1 As Boolean, flag2 As Boolean, flag3 As Boolean, flag4 As Boolean) As Object
            Return BuildHashedSecondaryText(flag1, flag2, flag3, flag4)
        End Function

        Shared Function WrapObject(value As Object) As Object
            Return ComputeDigestBytes(value)
        End Function

        Shared Function BuildFlagBlockE(flag1 As Boolean, flag2 As Boolean, flag3 As Boolean, flag4 As Boolean) As Object
            Return BuildSecondaryText(flag1, flag2, flag3, flag4)
        End Function

        Shared Sub InitializeProvider()
            Bootstrap.Bootstrapper.Initialize()
        End Sub

        ''' <summary>
        ''' CType from Object to String converts its argument (an Integer 5 becomes "5"), and
        ''' String.Concat then treats any Nothing part as empty.
        ''' </summary>
        Shared Function ConcatThreeStrings(first As Object, second As Object, third As Object) As Object
            Return String.Concat(CType(first, String), CType(second, String), CType(third, String))
        End Function

        ''' <summary>
        ''' Accepts only 0 to 255. Larger values throw OverflowException, non-numeric text throws
        ''' FormatException, and Nothing gives 0.
        ''' </summary>
        Shared Function ParseByte(value As Object) As Byte
            Return System.Convert.ToByte(CType(value, String))
        End Function

        ''' <summary>
        ''' Alpha is always 255. Any component outside 0 to 255 throws ArgumentException.
        ''' </summary>
        Shared Function MakeColor(red As Int32, green As Int32, blue As Int32) As System.Drawing.Color
            Return System.Drawing.Color.FromArgb(red, green, blue)
        End Function

        Shared Sub DrawIconAt(graphics As Object, icon As Object, x As Int32, y As Int32)
            CType(graphics, System.Drawing.Graphics).DrawIcon(CType(icon, System.Drawing.Icon), x, y)
        End Sub

        ''' <summary>
        ''' Nothing passes the cast but then throws NullReferenceException on Length.
        ''' </summary>
        Shared Function GetStringLength(value As Object) As Int32
            Return CType(value, System.String).Length
        End Function

    End Class
    Partial Friend Class CustomRsa
        Inherits System.Security.Cryptography.RSA

        Const FormatOne As Integer = 1
        Const FormatTwo As Integer = 2

        Private Shared _cachedState As Object
        Private Shared _cachedHandle As Object

        ''' <summary>
        ''' The key length in bytes. It is 128 by default, keySize \ 8 from the second constructor,
        ''' or the modulus length after ImportParameters. EncryptBlock and DecryptBlock accept only
        ''' blocks of exactly this length.
        ''' </summary>
        Dim _keySizeBytes As Integer
        Dim _modulus As Object
        Dim _exponent As Object
        Dim _primeP As Object
        Dim _primeQ As Object
        Dim _exponentP As Object
        Dim _exponentQ As Object
        Dim _coefficient As Object
        Dim _privateExponent As Object

        Public Sub New()
            MyBase.New()
            _keySizeBytes = 128
        End Sub

        ''' <summary>
        ''' Integer division drops leftover bits, so 2048 gives 256 but 1020 gives 127.
        ''' </summary>
        Public Sub New(keySize As Integer)
            MyBase.New()
            _keySizeBytes = keySize \ 8
        End Sub

        ''' <summary>
        ''' Modulus and Exponent are read without a Nothing check, so a missing Modulus throws here.
        ''' The private parts are optional: a public-only import leaves them Nothing, and
        ''' DecryptBlock then throws.
        ''' </summary>
        Public Overrides Sub ImportParameters(parameters As System.Security.Cryptography.RSAParameters)
            _keySizeBytes = parameters.Modulus.Length
            _modulus = New BigNumber(parameters.Modulus)
            _exponent = New BigNumber(parameters.Exponent)
            _primeP = If(parameters.P IsNot Nothing, New BigNumber(parameters.P), Nothing)
            _primeQ = If(parameters.Q IsNot Nothing, New BigNumber(parameters.Q), Nothing)
            _exponentP = If(parameters.DP IsNot Nothing, New BigNumber(parameters.DP), Nothing)
            _exponentQ = If(parameters.DQ IsNot Nothing, New BigNumber(parameters.DQ), Nothing)
            _coefficient = If(parameters.InverseQ IsNot Nothing, New BigNumber(parameters.InverseQ), Nothing)
            _privateExponent = If(parameters.D IsNot Nothing, New BigNumber(parameters.D), Nothing)
        End Sub

        Public Overrides Function ExportParameters(includePrivateParameters As Boolean) As System.Security.Cryptography.RSAParameters
            Dim result As System.Security.Cryptography.RSAParameters = New System.Security.Cryptography.RSAParameters()
            result.Modulus = ToByteArray(_modulus)
            result.Exponent = ToByteArray(_exponent)

            If includePrivateParameters Then
                result.P = ToByteArray(_primeP)
                result.Q = ToByteArray(_primeQ)
                result.DP = ToByteArray(_exponentP)
                result.DQ = ToByteArray(_exponentQ)
                result.InverseQ = ToByteArray(_coefficient)
                result.D = ToByteArray(_privateExponent)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Raw RSA on one block with the public exponent. The length, modulus and range checks all
        ''' run before the block is raised to _exponent modulo _modulus.
        ''' </summary>
        Public Function EncryptBlock(block As Byte()) As Byte()
            If block.Length <> Me._keySizeBytes Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11526))
            End If

            If _modulus Is Nothing Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11598))
            End If

            Dim number As BigNumber = New BigNumber(block)

            If IsAtLeast(number, _modulus) Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11624))
            End If

            number = ModPow(number, _exponent, _modulus)

            Dim bytes As Byte() = ToByteArray(number)
            Return PadToLength(bytes, Me._keySizeBytes)
        End Function

        ''' <summary>
        ''' Uses the private exponent directly, so P, Q, DP, DQ and InverseQ are not needed for
        ''' decryption.
        ''' </summary>
        Public Function DecryptBlock(block As Byte()) As Byte()
            If block.Length <> Me._keySizeBytes Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11670))
            End If

            If _privateExponent Is Nothing Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11742))
            End If

            Dim number As BigNumber = New BigNumber(block)

            If IsAtLeast(number, _modulus) Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11784))
            End If

            number = ModPow(number, _privateExponent, _modulus)

            Dim bytes As Byte() = ToByteArray(number)
            Return PadToLength(bytes, Me._keySizeBytes)
        End Function


        ''' <summary>
        ''' Checks n = p*q and gcd(e, (p-1)(q-1)) = 1. For p=61 and q=53, n must be 3233 and phi is
        ''' 60*52=3120. With e=17 the gcd is 1, giving True; with e=3 the gcd is 3, giving False.
        ''' </summary>
        Public Function CheckKeyConsistency() As Boolean
            Dim product As BigNumber = Multiply(_primeP, _primeQ)

            If AreNotEqual(product, _modulus) Then
                Return False
            End If

            Dim pMinusOne As BigNumber = Subtract(_primeP, ToBigNumber(1))
            Dim qMinusOne As BigNumber = Subtract(_primeQ, ToBigNumber(1))
            Dim phi As BigNumber = Multiply(pMinusOne, qMinusOne)
            Dim divisor As BigNumber = Gcd(_exponent, phi)

            If DiffersFrom(divisor, 1UI) Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Builds a PKCS#1 v1.5 type-2 block of the form 00 02, padding, 00, data, with at least 8
        ''' padding bytes. With a 128-byte key, padLength is 128-3-dataLength, so 117 data bytes is
        ''' the most allowed and 118 throws.
        ''' </summary>
        Public Function EncryptPkcs1(data As Byte(), useOaep As Boolean) As Byte()
            If useOaep Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11830))
            End If

            Dim dataLength As Integer = data.Length
            Dim padLength As Integer = _keySizeBytes - 3 - dataLength

            If padLength < 8 Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11900))
            End If

            Dim block As Byte() = New Byte(_keySizeBytes - 1) {}
            block(0) = 0
            block(1) = 2

            Dim padding As Byte() = New Byte(padLength - 1) {}
            Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetNonZeroBytes(padding)
            rng.Dispose()

            Dim index As Integer = 0

            ' Any position whose index is a multiple of 256 is set to 1, so the first padding byte
            ' is always 1. A zero byte elsewhere is replaced by its index's low byte, which is
            ' never zero there. The padding therefore holds no zero, and the separator that
            ' follows is the first zero after the 02.
            While index < padLength
                If padding(index) = 0 Then
                    padding(index) = CByte(index And &HFF)
                End If

                If CByte(index And &HFF) = 0 Then
                    padding(index) = 1
                End If

                index += 1
            End While

            Array.Copy(padding, 0, block, 2, padLength)
            ' DecryptPkcs1 finds the start of the data by locating this zero.
            block(padLength + 2) = 0
            Array.Copy(data, 0, block, padLength + 3, dataLength)

            Return Me.EncryptBlock(block)
        End Function

        ''' <summary>
        ''' Reverses EncryptPkcs1. It decrypts the block, requires the 00 02 header, and returns
        ''' everything after the first zero found from index 2 onward.
        ''' </summary>
        Public Function DecryptPkcs1(data As Byte(), useOaep As Boolean) As Byte()
            If useOaep Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(11932))
            End If

            Dim block As Byte() = Me.DecryptBlock(data)

            If block(0) <> 0 OrElse block(1) <> 2 Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(12002))
            End If

            Dim blockLength As Integer = block.Length
            Dim index As Integer = 2

            ' The scan stops at the first zero or at the last byte. With a 128-byte block and the
            ' zero at index 10, the message starts at 11 and is 117 bytes long. A zero only in the
            ' last byte leaves index at 127, which throws, so an empty message is rejected.
            While index < blockLength - 1 AndAlso block(index) <> 0
                index += 1
            End While

            If index >= blockLength - 1 Then
                Throw New ArgumentException(StringTable.StringLookup.GetString(12052))
            End If

            index += 1

            Dim messageLength As Int32 = blockLength - index
            Dim message As Byte() = New Byte(messageLength - 1) {}

            Array.Copy(block, index, message, 0, messageLength)

            Return message
        End Function

        ''' <summary>
        ''' The third argument of String.Compare makes the match case-insensitive. Any name other
        ''' than the two looked-up ones throws.
        ''' </summary>
        Public Function ParsePaddingMode(name As String) As HashAlgorithmId
            Dim mode As HashAlgorithmId

            If String.Compare(name, StringTable.StringLookup.GetString(12086), True) = 0 Then
                mode = HashAlgorithmId.Sha1
            ElseIf String.Compare(name, StringTable.StringLookup.GetString(12096), True) = 0 Then
                mode = HashAlgorithmId.Md5
            Else
                Throw New ArgumentException(StringTable.StringLookup.GetString(12108))
            End If

            Return mode
        End Function

        ''' <summary>
        ''' The name is parsed first, so an unrecognised hash name throws before any decryption is
        ''' attempted.
        ''' </summary>
        Public Function DecryptWithPadding(data As Byte(), hashName As String) As Byte()
            Dim algorithm As HashAlgorithmId = Me.ParsePaddingMode(hashName)
            Return DecryptWithAlgorithm(data, algorithm)
        End Function

    End Class

End Class

End Namespace
