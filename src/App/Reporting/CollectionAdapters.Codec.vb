' Helps a key-based verifier and computes a table-driven CRC-32, both inside CollectionAdapters.
' HandleHolder keeps one CustomRsa instance, created on first use. Its shared one-line wrappers
' cast Object arguments to streams, readers, strings, keys and hash algorithms. The two hash
' wrappers catch every exception and return an empty array or False instead. Codec keeps shared
' state: a polynomial, a 256-entry table and a flag. The table must be filled once by BuildTable,
' directly or through an Initialize method, before ComputeCrc or its text and ASCII variants are
' called, or ComputeCrc throws.
Imports System.Security.Cryptography

Namespace App.Reporting
Partial Friend NotInheritable Class CollectionAdapters

#Region "SecureTools"


    Partial Friend NotInheritable Class HandleHolder
        ''' <summary>
        ''' Typed Object, so any value can be stored here, but GetVerifier casts it back to
        ''' CustomRsa.
        ''' </summary>
        Private _byteSource As Object

        ''' <summary>
        ''' Creates the instance on the first call and returns the same one afterwards. If the
        ''' constructor throws, the error is swallowed, Nothing is returned, and the next call tries
        ''' again.
        ''' </summary>
        Public Function GetVerifier() As CustomRsa
            Try
                If _byteSource Is Nothing Then
                    _byteSource = New CustomRsa
                End If
            Catch
            End Try
            Return CType(_byteSource, CustomRsa)
        End Function
        ''' <summary>
        ''' Replaces the instance that later GetVerifier calls return. Passing Nothing makes the
        ''' next GetVerifier create a new one.
        ''' </summary>
        Public Sub SetVerifier(ByVal o As CustomRsa)
            _byteSource = o
        End Sub

        ''' <summary>
        ''' Builds a HashAlgorithm from a string-table name and passes it, with the byte array, to
        ''' the CustomRsa method called by ComputeHash. Any exception, including a failed cast of
        ''' objClass or objBytPassword, gives an empty array, so callers must treat a zero-length
        ''' result as failure.
        ''' </summary>
        Friend Shared Function ComputeAlgorithmHash(ByVal objClass As Object, ByVal objBytPassword As Object) As Byte()
            Try
                Return CType(ComputeHash(objClass, objBytPassword, CreateHashAlgorithm(StringTable.StringLookup.GetString(12808))), Byte())
            Catch
                Return New Byte() {}
            End Try
        End Function

        ''' <summary>
        ''' Works like ComputeAlgorithmHash but takes the algorithm name from a different
        ''' string-table entry and passes the expected bytes in baPasswordHash. Every exception
        ''' becomes False, so bad input looks the same as a mismatch.
        ''' </summary>
        Friend Shared Function VerifyAlgorithmHash(ByVal objClass As Object, ByVal objBytPassword As Object, _
            ByVal baPasswordHash As Object) As Boolean
            Try
                Return VerifySignature(objClass, objBytPassword, CreateHashAlgorithm(StringTable.StringLookup.GetString(12818)), baPasswordHash)
            Catch
                Return False
            End Try
        End Function

        Friend Shared Sub EnsureInitialized()
            Bootstrap.Bootstrapper.Js1xF4fzXMLMJ()
        End Sub

        ''' <summary>
        ''' Fills every element of the passed array in place. The array's length decides how many
        ''' random bytes are made, and an empty array is left unchanged.
        ''' </summary>
        Friend Shared Sub FillRandomBytes(ByVal secureRandomProvider As Object, _
            ByVal saltBytes As Object)
            CType(secureRandomProvider, RandomNumberGenerator).GetBytes(CType(saltBytes, Byte()))
        End Sub

        Friend Shared Function IsAlwaysTrue() As Boolean
            Return True
        End Function
        Friend Shared Function IsAlwaysFalse() As Boolean
            Return False
        End Function
        Friend Shared Function GetReaderStream(ByVal binaryReaderObject As Object) As Object
            Return CType(binaryReaderObject, System.IO.BinaryReader).BaseStream
        End Function
        Friend Shared Function GetStreamLength(ByVal streamObject As Object) As Long
            Return CType(streamObject, System.IO.Stream).Length
        End Function
        ''' <summary>
        ''' ReadBytes returns fewer than uIntCounter bytes once the end of the stream is reached, so
        ''' callers should check the returned length.
        ''' </summary>
        Friend Shared Function ReadReaderBytes(ByVal binaryReaderObject As Object, _
            ByVal uIntCounter As Integer) As Object
            Return CType(binaryReaderObject, System.IO.BinaryReader).ReadBytes(uIntCounter)
        End Function
        Friend Shared Sub CloseReader(ByVal binaryReaderObject As Object)
            CType(binaryReaderObject, System.IO.BinaryReader).Close()
        End Sub
        Friend Shared Sub CloseStream(ByVal streamObject As Object)
            CType(streamObject, System.IO.Stream).Close()
        End Sub
        Friend Shared Function ReadTextLine(ByVal streamReaderObject As Object) As Object
            Return CType(streamReaderObject, System.IO.TextReader).ReadLine
        End Function
        Friend Shared Function SplitText(ByVal stringObject As Object, _
            ByVal charArrayObject As Object) As Object
            Return DirectCast(stringObject, String).Split(CType(charArrayObject, Char()))
        End Function
        Friend Shared Function DecodeBase64(ByVal strObject As Object) As Object
            Return System.Convert.FromBase64String(DirectCast(strObject, String))
        End Function
        Friend Shared Sub LoadXmlKey(ByVal cryptoServiceObj As Object, _
            ByVal rsaFileXmlStringObject As Object)
            CType(cryptoServiceObj, AsymmetricAlgorithm).FromXmlString(DirectCast(rsaFileXmlStringObject, String))
        End Sub
        Friend Shared Function GetTextLength(ByVal stringObject As Object) As Integer
            Return DirectCast(stringObject, String).Length
        End Function
        Friend Shared Function ExportXmlKey(ByVal RSACryptoSvcProvider As Object, _
            ByVal includePrivateKeyObject As Boolean) As Object
            ' When includePrivateKeyObject is True the XML also carries the private key
            ' parameters, not only the public ones.
            Return CType(RSACryptoSvcProvider, AsymmetricAlgorithm).ToXmlString(includePrivateKeyObject)
        End Function
        Friend Shared Sub DisposeObject(ByVal disposeObj As Object)
            CType(disposeObj, IDisposable).Dispose()
        End Sub
        Friend Shared Function TrimText(ByVal stringObject As Object) As Object
            Return DirectCast(stringObject, String).Trim
        End Function
        ''' <summary>
        ''' Uses VB string equality, which treats Nothing and an empty string as equal.
        ''' </summary>
        Friend Shared Function TextEquals(ByVal strObject As Object, _
            ByVal strTestObject As Object) As Boolean
            Return DirectCast(strObject, String) = DirectCast(strTestObject, String)
        End Function
        Friend Shared Function GetCharArray(ByVal stringObject As Object) As Object
            Return DirectCast(stringObject, String).ToCharArray
        End Function
        Friend Shared Function SubstringOf(ByVal stringObject As Object, _
            ByVal bytIndex As Integer, ByVal bytLength As Integer) As Object
            ' Throws ArgumentOutOfRangeException when bytIndex plus bytLength runs past the end.
            ' Despite the names, both values count characters, not bytes.
            Return DirectCast(stringObject, String).Substring(bytIndex, bytLength)
        End Function
        Friend Shared Function ParseByte(ByVal stringObject As Object) As Byte
            ' Parses decimal text: "255" gives 255, "256" raises OverflowException, and
            ' non-numeric text raises FormatException.
            Return System.Convert.ToByte(DirectCast(stringObject, String))
        End Function
        Friend Shared Function EncodeBase64(ByVal bigHexStrObject As Object) As Object
            Return System.Convert.ToBase64String(CType(bigHexStrObject, Byte()))
        End Function
        Friend Shared Function JoinThreeStrings(ByVal firstStrObject As Object, _
            ByVal secondStrObject As Object, ByVal bigHexStrObject As Object) As Object
            Return String.Concat(DirectCast(firstStrObject, String), DirectCast(secondStrObject, String), DirectCast(bigHexStrObject, String))
        End Function
        Friend Shared Sub WriteText(ByVal streamWriterObject As Object, _
            ByVal bigHexStrObject As Object)
            CType(streamWriterObject, System.IO.TextWriter).Write(DirectCast(bigHexStrObject, String))
        End Sub
        Friend Shared Function OpenFile(ByVal rsaFileNameWithPathObject As Object, _
            ByVal fileModeString As System.IO.FileMode, _
            ByVal fileAccessString As System.IO.FileAccess, _
            ByVal fileShareString As System.IO.FileShare) As Object
            ' Returns the opened FileStream as Object. The caller owns it and must close it, for
            ' example with CloseStream or DisposeObject.
            Return System.IO.File.Open(DirectCast(rsaFileNameWithPathObject, String), _
                fileModeString, fileAccessString, fileShareString)
        End Function
        Friend Shared Function ReadStreamBytes(ByVal streamTextObject As Object, _
            ByVal encryptedDataArrayObject As Object, ByVal uIntFirst As Integer, _
            ByVal uIntSecond As Integer) As Integer
            ' Returns how many bytes were actually stored, starting at index uIntFirst. This can
            ' be fewer than uIntSecond, and it is zero at the end of the stream.
            Return CType(streamTextObject, System.IO.Stream).Read(CType(encryptedDataArrayObject, Byte()), uIntFirst, uIntSecond)
        End Function
        Friend Shared Function CreateHashAlgorithm(ByVal strHashCriptoSvcProvider As Object) As Object
            ' HashAlgorithm.Create returns Nothing for a name it does not recognise, instead of
            ' throwing.
            Return System.Security.Cryptography.HashAlgorithm.Create(DirectCast(strHashCriptoSvcProvider, String))
        End Function
        Friend Shared Function ComputeHash(ByVal objClass As Object, _
            ByVal objBytPassword As Object, ByVal objSHA512CryptoSvcProvider As Object) As Object
            ' A cast failure here surfaces as InvalidCastException, which the catch in
            ' ComputeAlgorithmHash turns into an empty array.
            Return CType(objClass, CustomRsa).eMluC3Devr(CType(objBytPassword, Byte()), CType(objSHA512CryptoSvcProvider, System.Security.Cryptography.HashAlgorithm))
        End Function
        Friend Shared Function VerifySignature(ByVal objClass As Object, _
            ByVal objBytPassword As Object, ByVal objSHA512CryptoSvcProvider As Object, _
            ByVal baPasswordHash As Object) As Boolean
            Return CType(objClass, CustomRsa).eTcuay1ntT(CType(objBytPassword, Byte()), CType(objSHA512CryptoSvcProvider, System.Security.Cryptography.HashAlgorithm), CType(baPasswordHash, Byte()))
        End Function
    End Class
#End Region

#Region "Crypto"

    Partial Friend NotInheritable Class Codec

        ' Lookup table
        Public Const TableSize As Integer = 256 '0 ... 255 (1 BYTE)
        ' Polynom (according RFC - IEEE 802-3)
        <CLSCompliant(False)> _
        Public Const DefaultPolynomial As UInt32 = &HEDB88320UI

        ' Tabellen-Lookup
        Private Shared _table As Object
        ' aktuelles Polynom
        Private Shared _polynomial As UInt32
        ' Array-Flag (Wird beim ersten Start auf True gesetzt nach dem Einlesen des Arrays)
        Private Shared _initialized As Boolean

        ' Konstruktor (Privat)
        Private Sub New()
            ' Initialisieren
            EnsureInitialized()
            U63Oj0c8CnhNZsReeIR(Me)
        End Sub

        ' Shared Konstruktor (Einmaliger Aufruf nach dem Laden der Klasse in den AppDomain)
        Shared Sub New()
            ' Sets the default polynomial and allocates a zeroed 256-element table but does not
            ' fill it. _initialized therefore stays False until BuildTable runs.
            EnsureInitialized()
            ' Polynom setzen (DefaultPolynomial = Konstante)
            _polynomial = DefaultPolynomial
            ' neue CRC-Lookup-Tabelle anlegen
            _table = New UInt32(Codec.TableSize - 1) {}

        End Sub

        ''' <summary>
        ''' True only after BuildTable has filled the table. ComputeCrc checks the same flag before
        ''' it reads the table.
        ''' </summary>
        Public Shared Function IsInitialized() As Boolean
            Return _initialized
        End Function

        ' öffentliche Properties
        <CLSCompliant(False)> _
        Public Shared ReadOnly Property CurrentPolynomial() As UInt32
            Get
                ' Before the table is built this reports DefaultPolynomial. Afterwards it reports
                ' the value the table was built with, because BuildTable sets both together.
                Return _polynomial
            End Get
        End Property

        ' Lookup-Tabelle erzeugen
        <CLSCompliant(False)> _
        Public Shared Sub BuildTable(ByVal value As UInt32)
            ' Tabelle nur einmal erzeugen
            If _initialized Then
                ' Because of this return the first polynomial wins. After InitializeDefault, a
                ' later InitializeFromInt64 with another value leaves both the table and
                ' CurrentPolynomial unchanged.
                Return
            End If
            ' Polynom setzen
            _polynomial = value
            ' Tabelle füllen
            Dim i As UInt32
            ' Each entry is the reflected CRC of one byte value. The value is shifted right eight
            ' times, and the polynomial is xored in whenever the bit shifted out is 1. Entry 0
            ' stays 0. For entry 128 with the default polynomial, seven zero bits shift out,
            ' leaving 1; the eighth step gives 0 xor &HEDB88320, so entry 128 is &HEDB88320.
            For i = 0 To Codec.TableSize - 1
                Dim uiCrcValue As UInt32
                uiCrcValue = i
                Dim uiBit As UInt32
                uiBit = 0
                While uiBit < 8
                    If (uiCrcValue And &H1UI) <> 0 Then
                        uiCrcValue = (uiCrcValue >> 1) Xor _polynomial
                    Else
                        uiCrcValue = uiCrcValue >> 1
                    End If
                    uiBit += 1UI
                End While
                DirectCast(_table, UInt32())(CInt(i)) = uiCrcValue
            Next i
            ' Tabelle ist erzeugt
            _initialized = True
        End Sub

        ' Initialisieren der Klasse
        Public Shared Sub InitializeFromInt32(ByVal uiSize As Integer)
            ' Byte-Array
            Dim buf As Byte()
            ' The Integer's four bytes are reinterpreted rather than converted to unsigned. So -1
            ' becomes &HFFFFFFFF, and negative inputs give polynomials above &H7FFFFFFF without
            ' raising an overflow.
            Dim uiCrc As UInt32
            'reading certain bytes
            buf = CType(Codec.GetInt32Bytes(uiSize), Byte())
            'read UInt 32 (4Bytes)
            uiCrc = Codec.ToUInt32(buf, 0)
            ' Lookup erzeugen (wenn nicht schon vorhanden)
            ApplyPolynomial(uiCrc)
        End Sub

        ' Initialisieren der Klasse
        Public Shared Sub InitializeFromInt64(ByVal lValue As Long)
            ' 64Bit auf 32Bit runterrechnen
            Dim v As UInt32
            ' Keeps only the low 32 bits, so &H1EDB88320 becomes &HEDB88320. After the mask the
            ' value always fits a UInt32, so CUInt cannot overflow.
            v = CUInt(lValue And &HFFFFFFFFL)
            ApplyPolynomial(v)
        End Sub

        ' Initialisieren der Klasse
        Public Shared Sub InitializeDefault()
            ApplyPolynomial(Codec.DefaultPolynomial)
        End Sub

        ' CRC-Kalkulation starten
        Public Shared Function ComputeCrc(ByVal bytesToCalculate As Object) As Byte()
            ' Return-Wert
            Dim bytesValue As Byte()
            ' lokale Variablen
            Dim ui1, uiLen, ui2, uiCrc As UInt32
            ' Tabelle muss initialisiert sein
            If _initialized = False Then
                ' Raised until BuildTable has run; until then every table entry is still zero.
                Throw New InvalidOperationException(StringTable.StringLookup.GetString(12828))
            End If
            ' Länge des Arrays
            uiLen = CType(CType(bytesToCalculate, Array).Length, UInt32)
            ' uiCrc-Startwert setzen
            uiCrc = UInt32.MaxValue
            ' Alle Bytes kalkulieren
            ui2 = 0
            While True
                If ui2 >= uiLen Then
                    Exit While
                End If
                ' The next input byte is xored with the CRC's low byte to pick a table entry,
                ' which is then xored into the CRC shifted right by eight bits. The input must be
                ' a Byte array, because the Array cast above only supplies the length.
                uiCrc = (uiCrc >> 8) Xor DirectCast(_table, UInt32())(CInt(CType(bytesToCalculate, Byte())(CInt(ui2)) Xor (uiCrc And &HFFUI)))
                ui2 += 1UI
            End While
            ' Undoes the all-ones starting value. For empty input the loop never runs, so
            ' &HFFFFFFFF xor &HFFFFFFFF gives 0 and the result is four zero bytes. With the
            ' default polynomial, the ASCII text "123456789" gives &HCBF43926.
            ui1 = uiCrc Xor UInt32.MaxValue
            ' CRC als Bytes codieren
            bytesValue = CType(Codec.GetUInt32Bytes(ui1), Byte())
            ' The bytes come out in BitConverter order, which is least significant first on
            ' little-endian machines. For the value above that is 26 39 F4 CB (hex).
            Return bytesValue
        End Function

        ''' <summary>
        ''' ASCII encoding turns characters outside 0 to 127 into '?', so texts that differ only in
        ''' such characters get the same CRC.
        ''' </summary>
        Public Shared Function ComputeAsciiCrc(ByVal password As Object) As Byte()
            Return CType(EncodeAndComputeCrc(password, GetAsciiEncoding()), Byte())
        End Function

        ' CRC des ASCII-Texts als Text
        Public Shared Function ComputeAsciiCrcText(ByVal objByteP As Object) As String
            ' Return-Wert initialisieren
            Dim strValue As String
            ' lokale Variablen
            Dim bytes As Byte()
            Dim i As Integer
            strValue = ""
            ' The CRC is always four bytes. Each byte is formatted with a string-table format and
            ' appended in array order, so the text's length depends on that format.
            bytes = CType(EncodeAndComputeCrc(objByteP, Codec.GetAsciiEncoding), Byte())
            ' alle Bytes konvertieren
            i = 0
            While True
                If i >= bytes.Length Then
                    Exit While
                End If
                ' Wert anhängen
                strValue = DirectCast(Codec.ConcatStrings(strValue, bytes(i).ToString(StringTable.StringLookup.GetString(12998))), String)
                i += 1
            End While
            Return strValue
        End Function

        ''' <summary>
        ''' The caller chooses the encoding. The same string encoded differently, for example as
        ''' UTF-8 and as UTF-16, gives different bytes and therefore different CRCs.
        ''' </summary>
        Public Shared Function ComputeTextCrc(ByVal strValue As Object, ByVal objEncoding As Object) As Byte()
            Dim bytesValue As Byte()
            bytesValue = CType(Codec.GetEncodedBytes(objEncoding, strValue), Byte())
            Return CType(ComputeCrcOf(bytesValue), Byte())
        End Function

        ' Folgende Funktionen sind nur dazu da, um die Feststellung von
        ' statischen Code-Zeilen zu erschweren.
        Friend Shared Sub EnsureInitialized()
            Bootstrap.Bootstrapper.Js1xF4fzXMLMJ()
        End Sub
        Friend Shared Function IsAlwaysTrue() As Boolean
            Return True
        End Function
        Friend Shared Function IsAlwaysFalse() As Boolean
            Return False
        End Function
        Friend Shared Function GetInt32Bytes(ByVal uiValue As Integer) As Object
            Return BitConverter.GetBytes(uiValue)
        End Function
        ''' <summary>
        ''' Reads four bytes starting at uiOffset in machine byte order. Paired with GetInt32Bytes,
        ''' this round-trips an Integer's bit pattern into a UInt32.
        ''' </summary>
        Friend Shared Function ToUInt32(ByVal sOBytes As Object, ByVal uiOffset As Integer) As UInt32
            Return BitConverter.ToUInt32(CType(sOBytes, Byte()), uiOffset)
        End Function
        ''' <summary>
        ''' Goes through BuildTable, so every Initialize method inherits its build-once rule.
        ''' </summary>
        Friend Shared Sub ApplyPolynomial(ByVal uiValue As UInt32)
            BuildTable(uiValue)
        End Sub
        Friend Shared Function GetUInt32Bytes(ByVal uiValue As UInt32) As Object
            Return BitConverter.GetBytes(uiValue)
        End Function
        Friend Shared Function GetAsciiEncoding() As Object
            Return System.Text.Encoding.ASCII
        End Function
        Friend Shared Function EncodeAndComputeCrc(ByVal password As Object, _
            ByVal objEncoding As Object) As Object
            ' Shared path for the ASCII helpers: the text is encoded with the given encoding and
            ' then passed to ComputeCrc through ComputeCrcOf.
            Return ComputeTextCrc(password, objEncoding)
        End Function
        Friend Shared Function ConcatStrings(ByVal strFirstString As Object, _
            ByVal strSecondString As Object) As Object
            Return String.Concat(DirectCast(strFirstString, String), DirectCast(strSecondString, String))
        End Function
        Friend Shared Function GetEncodedBytes(ByVal objEncoding As Object, _
            ByVal strValue As Object) As Object
            Return CType(objEncoding, System.Text.Encoding).GetBytes(DirectCast(strValue, String))
        End Function
        Friend Shared Function ComputeCrcOf(ByVal bytesValue As Object) As Object
            ' Passes the bytes straight through, so the same not-initialized exception reaches
            ' callers of ComputeTextCrc and the ASCII helpers.
            Return Codec.ComputeCrc(bytesValue)
        End Function
    End Class
#End Region

    <System.Reflection.DefaultMember("Item")> _
    Partial Friend NotInheritable Class BufferHolder
        Private _buffer As Object
    End Class
End Class
End Namespace
