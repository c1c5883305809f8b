' Turns text into encrypted, encoded or hashed strings and back, and gives the rest of the class
' thin typed wrappers over streams, encodings, ciphers, WMI enumeration and the cached hardware
' lookups. The text routines treat each character as one byte. They copy those bytes into a
' rewound MemoryStream and hand it, with a fresh HardwareInfoReader instance, to the stream
' encrypt or decrypt routines. The shared constructor runs the startup hook and then resets the
' shared caches, so each cached lookup starts out empty and unresolved.
Imports System.Management
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography


Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader
    ''' <summary>
    ''' Set to an empty string by the shared constructor before any shared member runs.
    ''' </summary>
    Shared _scratchValue02 As Object
    Shared _scratchValue03 As Object
    ''' <summary>
    ''' Starts as False; the shared constructor sets it explicitly.
    ''' </summary>
    Shared _scratchFlag03 As Boolean
    Shared _cacheLoadedNine As Boolean
    ''' <summary>
    ''' Each character becomes one byte through ToByteValue, so characters above code 255 raise an
    ''' OverflowException. Empty text gives a zero-length array. The encrypted bytes are
    ''' Base64-encoded and then passed through ProcessEncodedText.
    ''' </summary>
    Public Shared Function EncryptText(text As Object, key As Object) As String
        ' The bound works out to length minus one, so the array holds exactly one byte per
        ' character; "abc" gives New Byte(2) {}.
        Dim enc As Byte() = New Byte((CInt((HardwareInfoReader.GetStringLength(text)) - 1) + 1) - 1) {}
        Dim i As Integer = 0
        ' ReturnTrue always yields True, so this condition is just i < length.
        Do While If(HardwareInfoReader.ReturnTrue(), i < HardwareInfoReader.GetStringLength(text), False)
            enc(i) = HardwareInfoReader.ToByteValue(HardwareInfoReader.GetCharAt(text, i))
            i += 1
        Loop
        Dim ms As MemoryStream = New MemoryStream
        HardwareInfoReader.WriteStream(ms, enc, 0, enc.Length)
        ' The stream must be rewound to the start, or the encryptor would read from the end and
        ' see no data.
        HardwareInfoReader.SetStreamPosition(ms, 0L)
        Dim c As HardwareInfoReader = New HardwareInfoReader
        Dim k() As Byte = DirectCast(HardwareInfoReader.EncryptStream(c, ms, key, True), Byte())
        Return CStr(HardwareInfoReader.ProcessEncodedText(HardwareInfoReader.ToBase64String(k)))
    End Function

    ''' <summary>
    ''' Same path as EncryptText, but it returns the plain Base64 text without the extra
    ''' ProcessEncodedText step.
    ''' </summary>
    Public Shared Function EncryptTextBase64(text As Object, key As Object) As String
        Dim enc As Byte() = New Byte((CInt((HardwareInfoReader.GetStringLength(text)) - 1) + 1) - 1) {}
        Dim i As Integer = 0
        Do While i < HardwareInfoReader.GetStringLength(text)
            enc(i) = HardwareInfoReader.ToByteValue(HardwareInfoReader.GetCharAt(text, i))
            i += 1
        Loop
        Dim ms As MemoryStream = New MemoryStream
        HardwareInfoReader.WriteStream(ms, enc, 0, enc.Length)
        HardwareInfoReader.SetStreamPosition(ms, 0L)
        Dim c As HardwareInfoReader = New HardwareInfoReader
        Dim k() As Byte = DirectCast(HardwareInfoReader.EncryptStream(c, ms, key, True), Byte())
        Return CStr(HardwareInfoReader.ToBase64String(k))
    End Function

    ''' <summary>
    ''' The reverse of the text encryption: the input is decoded to bytes, decrypted, and each byte
    ''' is widened back to a character with ChrW. This recovers text that was made of codes 0–255.
    ''' </summary>
    Public Shared Function DecryptText(text As Object, key As Object) As String
        Dim k As Byte() = DirectCast(HardwareInfoReader.DecodeTextBytes(text), Byte())
        Dim ms As MemoryStream = New MemoryStream
        HardwareInfoReader.WriteStream(ms, k, 0, k.Length)
        HardwareInfoReader.SetStreamPosition(ms, 0L)
        Dim c As HardwareInfoReader = New HardwareInfoReader
        Dim bytesD() As Byte = DirectCast(HardwareInfoReader.DecryptStream(c, ms, key, True), Byte())
        Dim result As String = ""
        Dim i As Integer = 0
        Do While i < bytesD.Length
            ' Each step concatenates onto the whole result so far, so the cost grows quadratically
            ' with the decrypted length.
            result = CStr(HardwareInfoReader.ConcatObjects(result, ChrW(bytesD(i))))
            i += 1
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Turns the text into one byte per character, as EncryptText does, and returns the string
    ''' HashBytes produces; codes above 255 raise an OverflowException.
    ''' </summary>
    Public Shared Function HashText(text As Object) As String
        Dim b As Byte() = New Byte((CInt((HardwareInfoReader.GetStringLength(text)) - 1) + 1) - 1) {}
        Dim i As Integer = 0
        Do While If(HardwareInfoReader.ReturnTrue(), i < HardwareInfoReader.GetStringLength(text), False)
            b(i) = HardwareInfoReader.ToByteValue(HardwareInfoReader.GetCharAt(text, i))
            i += 1
        Loop
        Return CStr(HardwareInfoReader.HashBytes(b))
    End Function

    ''' <summary>
    ''' Reads the input as fixed three-character groups, one byte per group. It decrypts them
    ''' without a caller-supplied key and maps each byte back to a character.
    ''' </summary>
    Public Shared Function DecryptPackedText(text As Object) As String
        ' Integer division drops a partial group: ten characters give three bytes, and the last
        ' character is ignored.
        Dim b As Byte() = New Byte(HardwareInfoReader.GetStringLength(text) \ 3 - 1) {}
        Dim i As Integer = 0
        Do While i < HardwareInfoReader.GetStringLength(text) \ 3
            b(i) = HardwareInfoReader.ParseByte(HardwareInfoReader.GetSubstring(text, i * 3, 3))
            i += 1
        Loop
        Dim ms As MemoryStream = New MemoryStream
        HardwareInfoReader.WriteStream(ms, b, 0, b.Length)
        HardwareInfoReader.SetStreamPosition(ms, 0L)
        Dim c As HardwareInfoReader = New HardwareInfoReader
        b = DirectCast(HardwareInfoReader.DecryptStreamData(c, ms, True), Byte())
        Dim result As String = ""
        Dim j As Integer = 0
        Do While j < b.Length
            result = CStr(HardwareInfoReader.ConcatObjects(result, HardwareInfoReader.CharFromCode(b(j))))
            j += 1
        Loop
        Return result
    End Function


    ''' <summary>
    ''' Runs once, before the first use of any shared member. Startup initialization happens first,
    ''' then every cached value becomes an empty string and every loaded flag becomes False.
    ''' </summary>
    Shared Sub New()
        RunSetup()
        _cachedModelName = ""
        _modelNameResolved = False
        _scratchValue02 = ""
        _scratchFlag02 = False
        _scratchValue03 = ""
        _scratchFlag03 = False
        _cachedFallbackId = ""
        _fallbackIdResolved = False
        _cachedValueOne = ""
        _cacheLoadedOne = False
        _cachedValueTwo = ""
        _cacheLoadedTwo = False
        _cachedValueThree = ""
        _cacheLoadedThree = False
        _cachedValueFour = ""
        _cacheLoadedFour = False
        _cachedValueFive = ""
        _cacheLoadedFive = False
        _cachedValueSix = ""
        _cacheLoadedSix = False
        _cachedValueSeven = ""
        _cacheLoadedSeven = False
        _cachedValueEight = ""
        _cacheLoadedEight = False
        _cachedValueNine = ""
        _cacheLoadedNine = False
    End Sub

    ''' <summary>
    ''' Throws InvalidCastException for a non-string and NullReferenceException for Nothing.
    ''' </summary>
    Friend Shared Function GetStringLength(text As Object) As Integer
        Return DirectCast(text, String).Length
    End Function

    ''' <summary>
    ''' String.Concat treats a Nothing argument as an empty string.
    ''' </summary>
    Friend Shared Function ConcatStrings(first As Object, second As Object) As Object
        Return String.Concat(DirectCast(first, String), DirectCast(second, String))
    End Function

    Friend Shared Function ReturnTrue() As Boolean
        Return True
    End Function

    Friend Shared Function ReturnFalse() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Called only from the shared constructor, ahead of the cache resets.
    ''' </summary>
    Friend Shared Sub RunSetup()
        Global.Bootstrap.Startup.Initialize()
    End Sub

    Friend Shared Function GetStreamLength(stream As Object) As Long
        Return DirectCast(stream, Stream).Length
    End Function

    ''' <summary>
    ''' Returns the number of bytes actually read, which can be less than count at the end of the
    ''' stream.
    ''' </summary>
    Friend Shared Function ReadStream(stream As Object, buffer As Object, offset As Integer, count As Integer) As Integer
        Return DirectCast(stream, Stream).Read(DirectCast(buffer, Byte()), offset, count)
    End Function

    Friend Shared Sub WriteStream(stream As Object, buffer As Object, offset As Integer, count As Integer)
        DirectCast(stream, Stream).Write(DirectCast(buffer, Byte()), offset, count)
    End Sub

    Friend Shared Sub CloseStream(stream As Object)
        DirectCast(stream, Stream).Close()
    End Sub

    ''' <summary>
    ''' UTF-16 little-endian, two bytes per character, unlike the one-byte-per-character conversion
    ''' used by the text routines.
    ''' </summary>
    Friend Shared Function GetUnicodeEncoding() As Object
        Return Encoding.Unicode
    End Function

    Friend Shared Function GetEncodedBytes(encoding As Object, text As Object) As Object
        Return DirectCast(encoding, Encoding).GetBytes(DirectCast(text, String))
    End Function

    ''' <summary>
    ''' Returns Nothing when the path is a root or Nothing.
    ''' </summary>
    Friend Shared Function GetDirectoryPath(path As Object) As Object
        Return System.IO.Path.GetDirectoryName(DirectCast(path, String))
    End Function

    ''' <summary>
    ''' Creates every missing level of the path and succeeds silently if the directory already
    ''' exists.
    ''' </summary>
    Friend Shared Function CreateDirectoryPath(path As Object) As Object
        Return Directory.CreateDirectory(DirectCast(path, String))
    End Function

    Friend Shared Function DecodeBytes(encoding As Object, bytes As Object, index As Integer, count As Integer) As Object
        Return DirectCast(encoding, Encoding).GetString(DirectCast(bytes, Byte()), index, count)
    End Function

    Friend Shared Function GetCharAt(text As Object, index As Integer) As Char
        Return DirectCast(text, String).Chars(index)
    End Function

    ''' <summary>
    ''' Convert.ToByte(Char) raises an OverflowException for any code above 255.
    ''' </summary>
    Friend Shared Function ToByteValue(value As Char) As Byte
        Return Convert.ToByte(value)
    End Function

    Friend Shared Sub SetCipherMode(algorithm As Object, mode As CipherMode)
        DirectCast(algorithm, SymmetricAlgorithm).Mode = mode
    End Sub

    ''' <summary>
    ''' The key and IV lengths must be ones the algorithm accepts, or CreateEncryptor throws.
    ''' </summary>
    Friend Shared Function CreateEncryptorFor(algorithm As Object, keyBytes As Object, iv As Object) As Object
        Return DirectCast(algorithm, SymmetricAlgorithm).CreateEncryptor(DirectCast(keyBytes, Byte()), DirectCast(iv, Byte()))
    End Function

    ''' <summary>
    ''' ToArray returns the whole buffer whatever the current Position is.
    ''' </summary>
    Friend Shared Function GetStreamBytes(stream As Object) As Object
        Return DirectCast(stream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Writes the final padded block. The output is complete only after this call, and a second
    ''' call throws.
    ''' </summary>
    Friend Shared Sub FlushCryptoStream(stream As Object)
        DirectCast(stream, CryptoStream).FlushFinalBlock()
    End Sub

    Friend Shared Function ConcatFourStrings(first As Object, second As Object, third As Object, fourth As Object) As Object
        Return String.Concat(DirectCast(first, String), DirectCast(second, String), DirectCast(third, String), DirectCast(fourth, String))
    End Function

    ''' <summary>
    ''' Shows a modal box and blocks the calling thread until the user closes it.
    ''' </summary>
    Friend Shared Function ShowMessage(message As Object) As DialogResult
        Return MessageBox.Show(DirectCast(message, String))
    End Function

    Friend Shared Function CreateDecryptorFor(algorithm As Object, keyBytes As Object, iv As Object) As Object
        Return DirectCast(algorithm, SymmetricAlgorithm).CreateDecryptor(DirectCast(keyBytes, Byte()), DirectCast(iv, Byte()))
    End Function

    Friend Shared Function GetManagementInstances(managementClass As Object) As Object
        Return DirectCast(managementClass, ManagementClass).GetInstances()
    End Function

    Friend Shared Function GetCollectionEnumerator(collection As Object) As Object
        Return DirectCast(collection, ManagementObjectCollection).GetEnumerator()
    End Function

    ''' <summary>
    ''' Valid only after MoveNextEntry has returned True.
    ''' </summary>
    Friend Shared Function GetEnumeratorCurrent(enumerator As Object) As Object
        Return DirectCast(enumerator, ManagementObjectCollection.ManagementObjectEnumerator).Current
    End Function

    Friend Shared Function GetObjectProperties(managementObject As Object) As Object
        Return DirectCast(managementObject, ManagementBaseObject).Properties
    End Function

    ''' <summary>
    ''' Item throws if no property of that name exists on the object.
    ''' </summary>
    Friend Shared Function GetPropertyByName(properties As Object, name As Object) As Object
        Return DirectCast(properties, PropertyDataCollection).Item(DirectCast(name, String))
    End Function

    Friend Shared Function GetPropertyValue([property] As Object) As Object
        Return DirectCast([property], PropertyData).Value
    End Function

    Friend Shared Sub ForwardToSetter(entry As Object, first As Object, second As Object, third As Object)
        DirectCast(entry, CacheEntry).AddValue3(DirectCast(first, String), DirectCast(second, String), DirectCast(third, String))
    End Sub

    Friend Shared Function ReadFromTarget(table As Object) As Object
        Return DirectCast(table, InfoTable).ReadData()
    End Function

    Friend Shared Sub PassToHandler(collection As Object, entry As Object)
        DirectCast(collection, EntryCollection).Add2(DirectCast(entry, CacheEntry))
    End Sub

    ''' <summary>
    ''' Must be called once before the first Current read; it returns False after the last instance.
    ''' </summary>
    Friend Shared Function MoveNextEntry(enumerator As Object) As Boolean
        Return DirectCast(enumerator, ManagementObjectCollection.ManagementObjectEnumerator).MoveNext()
    End Function

    ''' <summary>
    ''' Use on the WMI collection and enumerator once iteration ends, to release the underlying COM
    ''' objects.
    ''' </summary>
    Friend Shared Sub DisposeObject(target As Object)
        DirectCast(target, IDisposable).Dispose()
    End Sub

    Friend Shared Sub WriteTo(table As Object, writer As Object)
        DirectCast(table, InfoTable).WriteSettings(DirectCast(writer, TextWriter))
    End Sub

    Friend Shared Function CreateSha256() As Object
        Return SHA256.Create()
    End Function

    Friend Shared Function ComputeHashOf(algorithm As Object, data As Object) As Object
        Return DirectCast(algorithm, HashAlgorithm).ComputeHash(DirectCast(data, Byte()))
    End Function

    ''' <summary>
    ''' Passes the bytes straight to TransformToString and returns its result unchanged.
    ''' </summary>
    Friend Shared Function HashBytes(data As Object) As Object
        Return TransformToString(data)
    End Function

    ''' <summary>
    ''' Reverses the array in place rather than returning a copy.
    ''' </summary>
    Friend Shared Sub ReverseArray(items As Object)
        Array.Reverse(DirectCast(items, Array))
    End Sub

    Friend Shared Function ToBase64String(data As Object) As Object
        Return Convert.ToBase64String(DirectCast(data, Byte()))
    End Function

    Friend Shared Function GetProviderInstance() As Object
        Return CollectSystemInfo()
    End Function

    Friend Shared Function ForwardToProvider(value As Object) As Object
        Return LicenseData.Process(value)
    End Function

    ''' <summary>
    ''' The ordinal names here do not follow the lookup numbering: First maps to One, Second to
    ''' Three, Third to Five, Fourth to Two and Sixth to Four.
    ''' </summary>
    Friend Shared Function ObtainFirstProvider() As Object
        Return QueryWmiValueOne()
    End Function

    Friend Shared Function ObtainSecondProvider() As Object
        Return QueryWmiValueThree()
    End Function

    Friend Shared Function ObtainThirdProvider() As Object
        Return QueryWmiValueFive()
    End Function

    Friend Shared Function ObtainFourthProvider() As Object
        Return QueryWmiValueTwo()
    End Function

    ''' <summary>
    ''' Returns the fallback identifier instead of a numbered WMI value.
    ''' </summary>
    Friend Shared Function ObtainFifthProvider() As Object
        Return GetFallbackId()
    End Function

    Friend Shared Function ObtainSixthProvider() As Object
        Return QueryWmiValueFour()
    End Function

    Friend Shared Function ObtainSeventhProvider() As Object
        Return QueryWmiValueSix()
    End Function

    Friend Shared Function ObtainEighthProvider() As Object
        Return ReadDeviceModel()
    End Function

    ''' <summary>
    ''' This is a process-wide static setting; it affects every RSACryptoServiceProvider created
    ''' afterwards, not just one instance.
    ''' </summary>
    Friend Shared Sub SetUseMachineKeyStore(value As Boolean)
        RSACryptoServiceProvider.UseMachineKeyStore = value
    End Sub

    Friend Shared Function ConcatThreeStrings(first As Object, second As Object, third As Object) As Object
        Return String.Concat(DirectCast(first, String), DirectCast(second, String), DirectCast(third, String))
    End Function

    Friend Shared Function ObtainNinthProvider() As Object
        Return ReadDeviceModelFallback()
    End Function

    Friend Shared Function ObtainTenthProvider() As Object
        Return ReadAdapterAddresses()
    End Function

    ''' <summary>
    ''' Ordinal, case-sensitive comparison; two Nothing values compare equal, and Nothing never
    ''' equals an empty string.
    ''' </summary>
    Friend Shared Function AreStringsEqual(first As Object, second As Object) As Boolean
        Return String.Equals(DirectCast(first, String), DirectCast(second, String))
    End Function


End Class
End Namespace
