' Fills a license record's fields from one keyed entry of an info table, and turns raw license
' bytes into such a table. ReadLicense picks a single cache entry out of the table and then reads
' each setting from it with ResolveValue, using keys taken from the string table. Most reads sit
' in their own Try block, so a missing or unparseable value falls back to a fixed default instead
' of stopping the remaining reads. WriteLicense copies the given bytes into a memory stream,
' decodes them with a new HardwareInfoReader, wraps the result in an InfoTable and passes that
' table to LoadLicense. IsTransparent must be read before Data, because it decides how Data is
' produced.
#Region "Imports"
Imports System.IO
Imports System.Runtime.CompilerServices
#End Region

Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader
Partial Friend NotInheritable Class LicenseData

#Region "LoadData"
    ''' <summary>
    ''' This file never assigns this field; ReadLicense only passes it to SetName together with a
    ''' value from the entry.
    ''' </summary>
    Friend CipherHandle As Object
    Public AllowOffline As Boolean
    Public AllowExport As Boolean
    Public AllowPrint As Boolean
    Public AllowEdit As Boolean
    Public Depth As Integer
    Public Limit As Integer
    Public AllowSync As Boolean
    Public IsTransparent As Boolean
    Public Data As Object
    Public AllowShare As Boolean
    Public AllowBackup As Boolean
    Public CipherStream As Object
    Public Customer As Object
    Public IsActive As Boolean
    Public ExpiryDate As DateTime
    Public AllowRead As Boolean
    ''' <summary>
    ''' Falls back to Trial_Days when the value is absent or cannot be parsed as a TrialLimit
    ''' member.
    ''' </summary>
    Public Edition As Licensing.TrialLimit
    Public Index As Integer
    ''' <summary>
    ''' This file never assigns this field; ReadLicense clears it and then refills it with key/value
    ''' pairs.
    ''' </summary>
    Public Lookup As Object

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub ReadLicense(ByVal table As InfoTable)
        Dim entry As CacheEntry
        Dim yearText As String
        Dim monthText As String
        Dim dayText As String
        Dim encodedText As String
        Dim bytes As Byte()
        Dim position As Integer
        Dim octetText As String
        Dim stream As MemoryStream
        Dim lookupText As String
        Dim parts As String()
        Dim i As Integer
        ' Every setting below is read from this one entry.
        entry = CType(LookupValue(GetEntries(table), Resources2.StringTable.GetString(39540)), CacheEntry)
        Try
            ' IsActive is set only when the value exists and has a nonzero length; otherwise it
            ' keeps its earlier value. Only an exception forces it to False.
            If ResolveValue(entry, Resources2.StringTable.GetString(39576)) IsNot Nothing Then
                If GetLength(ResolveValue(entry, Resources2.StringTable.GetString(39618))) > 0 Then
                    IsActive = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(39660)))
                End If
            End If
        Catch
            IsActive = False
        End Try
        Try
            ' The value is cut by position: characters 0 to 3 give the year, 4 and 5 the month,
            ' and 6 and 7 the day. A value that is too short or forms an invalid date throws here,
            ' and the empty Catch leaves ExpiryDate unchanged.
            If ResolveValue(entry, Resources2.StringTable.GetString(39702)) IsNot Nothing Then
                yearText = CStr(SubstringRange(ResolveValue(entry, Resources2.StringTable.GetString(39762)), 0, 4))
                monthText = CStr(SubstringRange(ResolveValue(entry, Resources2.StringTable.GetString(39822)), 4, 2))
                dayText = CStr(SubstringRange(ResolveValue(entry, Resources2.StringTable.GetString(39882)), 6, 2))
                ExpiryDate = New DateTime(ParseInt(yearText), ParseInt(monthText), ParseInt(dayText))
            End If
        Catch
        End Try
        SetName(CipherHandle, ResolveValue(entry, Resources2.StringTable.GetString(39942)))
        Try
            ' The reads from here on share one pattern: an absent value and a parse failure give
            ' the same default. Backup, offline, read, sync and share default to False. Export,
            ' print, edit and transparent default to True.
            If ResolveValue(entry, Resources2.StringTable.GetString(39964)) Is Nothing Then
                AllowBackup = False
            Else
                AllowBackup = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40014)))
            End If
        Catch
            AllowBackup = False
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40064)) Is Nothing Then
                AllowOffline = False
            Else
                AllowOffline = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40102)))
            End If
        Catch
            AllowOffline = False
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40140)) Is Nothing Then
                AllowExport = True
            Else
                AllowExport = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40178)))
            End If
        Catch
            AllowExport = True
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40216)) Is Nothing Then
                AllowPrint = True
            Else
                AllowPrint = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40258)))
            End If
        Catch
            AllowPrint = True
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40300)) Is Nothing Then
                AllowEdit = True
            Else
                AllowEdit = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40338)))
            End If
        Catch
            AllowEdit = True
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40376)) Is Nothing Then
                AllowRead = False
            Else
                AllowRead = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40430)))
            End If
        Catch
            AllowRead = False
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40484)) Is Nothing Then
                Edition = Licensing.TrialLimit.Trial_Days
            Else
                Edition = CType(ParseEnum(ToType(GetType(Licensing.TrialLimit).TypeHandle), ResolveValue(entry, Resources2.StringTable.GetString(40534))), Licensing.TrialLimit)
            End If
        Catch
            Edition = Licensing.TrialLimit.Trial_Days
        End Try
        ' Index defaults to 1 whenever the value is absent or not an integer.
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40584)) Is Nothing Then
                Index = 1
            Else
                Index = ParseInt(ResolveValue(entry, Resources2.StringTable.GetString(40634)))
            End If
        Catch
            Index = 1
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40684)) Is Nothing Then
                AllowSync = False
            Else
                AllowSync = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40746)))
            End If
        Catch
            AllowSync = False
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(40808)) Is Nothing Then
                IsTransparent = True
            Else
                IsTransparent = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(40880)))
            End If
        Catch
            IsTransparent = True
        End Try
        ' A transparent license gets newly generated key material and ignores the stored value.
        ' Otherwise Data is decoded from Base64. This step is not inside a Try, so a malformed
        ' value throws out of ReadLicense, and every field from AllowShare onward is left unread.
        If IsTransparent Then
            Data = New KeyMaterial().Generate()
        Else
            Data = FromBase64(ResolveValue(entry, Resources2.StringTable.GetString(40952)))
        End If
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(41000)) Is Nothing Then
                AllowShare = False
            Else
                AllowShare = ParseBool(ResolveValue(entry, Resources2.StringTable.GetString(41080)))
            End If
        Catch
            AllowShare = False
        End Try
        ' Depth defaults to 1 and Limit defaults to 5, both on absence and on parse failure.
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(41160)) Is Nothing Then
                Depth = 1
            Else
                Depth = ParseInt(ResolveValue(entry, Resources2.StringTable.GetString(41208)))
            End If
        Catch
            Depth = 1
        End Try
        Try
            If ResolveValue(entry, Resources2.StringTable.GetString(41256)) Is Nothing Then
                Limit = 5
            Else
                Limit = ParseInt(ResolveValue(entry, Resources2.StringTable.GetString(41314)))
            End If
        Catch
            Limit = 5
        End Try
        ' The raw value is stored, so it can be Nothing when the key is absent. The empty string
        ' is used only if the lookup itself throws.
        Try
            Customer = ResolveValue(entry, Resources2.StringTable.GetString(41372))
        Catch
            Customer = ""
        End Try
        Try
            ' CipherStream is cleared first and assigned only at the end, so an absent or
            ' malformed value leaves it Nothing rather than holding a stale stream.
            CipherStream = Nothing
            If ResolveValue(entry, Resources2.StringTable.GetString(41416)) IsNot Nothing Then
                encodedText = CStr(ResolveValue(entry, Resources2.StringTable.GetString(41456)))
                ' The text is read in three-character groups, one group per byte. Integer division
                ' drops any leftover characters: a 14-character value gives 14 \ 3 = 4 bytes, and
                ' the last two characters are ignored.
                bytes = New Byte(GetLength(encodedText) \ 3 - 1) {}
                position = 0
                While position < bytes.Length
                    octetText = CStr(SubstringRange(encodedText, position * 3, 3))
                    bytes(position) = ParseByte(octetText)
                    position += 1
                End While
                stream = New MemoryStream()
                WriteBytes(stream, bytes, 0, bytes.Length)
                ' The stream is rewound after writing so the InfoTable reads the bytes from the
                ' beginning.
                SetPosition(stream, 0L)
                CipherStream = New InfoTable(CType(stream, Stream))
            End If
        Catch
        End Try
        Try
            ' Lookup is cleared before parsing starts. If an exception occurs partway through, it
            ' keeps only the pairs added before the failure.
            ClearTable(Lookup)
            lookupText = CStr(ResolveValue(entry, Resources2.StringTable.GetString(41496)))
            ' The value is a pipe-separated list of alternating keys and values.
            parts = CType(SplitByChars(lookupText, New Char() {"|"c}), String())
            i = 0
            ' parts.Length \ 2 sets the number of pairs, so an unpaired last item is dropped. For
            ' example, "a|1|b|2|c" splits into 5 parts, which gives 2 pairs.
            While i < parts.Length \ 2
                ' Before being added, each key and each value goes through two text replacements,
                ' using search and replacement strings from the string table.
                AddEntry(Lookup, ReplaceText(ReplaceText(parts(i * 2), Resources2.StringTable.GetString(41554), Resources2.StringTable.GetString(41570)), Resources2.StringTable.GetString(41576), Resources2.StringTable.GetString(41592)), ReplaceText(ReplaceText(parts(i * 2 + 1), Resources2.StringTable.GetString(41598), Resources2.StringTable.GetString(41614)), Resources2.StringTable.GetString(41620), Resources2.StringTable.GetString(41636)))
                i += 1
            End While
        Catch
        End Try
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub WriteLicense(ByVal licenseBytes As Byte())
        Dim inputStream As MemoryStream
        Dim reader As HardwareInfoReader
        Dim decoded As Byte()
        Dim outputStream As MemoryStream
        Dim table As InfoTable
        inputStream = New MemoryStream()
        WriteBytes(inputStream, licenseBytes, 0, licenseBytes.Length)
        reader = New HardwareInfoReader()
        ' The decoding uses a new HardwareInfoReader created only for this call, together with the
        ' stream that holds the license bytes.
        decoded = CType(DecodeStream(reader, inputStream, True), Byte())
        ' The decoded bytes are copied into a second stream sized to fit them and rewound so the
        ' table reads from the start. That stream is closed right after the InfoTable is
        ' constructed, before the table goes to LoadLicense.
        outputStream = New MemoryStream(decoded.Length)
        SetPosition(outputStream, 0L)
        WriteBytes(outputStream, decoded, 0, decoded.Length)
        SetPosition(outputStream, 0L)
        table = New InfoTable(CType(outputStream, Stream))
        CloseStream(outputStream)
        LoadLicense(table)
    End Sub
#End Region

End Class
End Class
End Namespace
