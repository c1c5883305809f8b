' Collects machine identification strings from WMI through three cached readers and exposes one
' cached stored entry. Each follows the same pattern: a shared Boolean marks that the first call
' has happened, the result is kept in a shared Object field and returned on every later call, and
' an exception yields "" (or a string-table fallback for the stored entry). ReadDeviceKey and
' ReadDeviceKeyAlt scan instances of a WMI class for the first property value that survives a set
' of exclusion checks. ReadSystemIdentifier tries a direct identifier from one query, then falls
' back to matching keys against a second query. Every class, query and property name comes from
' StringTable.StringLookup.
Imports System.Management

Namespace App.Reporting
    Partial Friend NotInheritable Class CollectionAdapters

        ''' <summary>
        ''' Holds the computed key as Object and is read back through CStr; it starts unset until
        ''' the first call fills it.
        ''' </summary>
        Private Shared _deviceKeyCache As Object
        Private Shared _deviceKeyLoaded As Boolean
        Private Shared Function ReadDeviceKey() As String
            If _deviceKeyLoaded Then
                Return CStr(_deviceKeyCache)
            End If
            ' The flag is set before any WMI work, so the lookup runs once per process even if it
            ' throws or finds nothing; later calls return the cached "" with no retry.
            _deviceKeyLoaded = True
            Try

                Dim serial As String = String.Empty
                Dim emptyText As String = String.Empty
                Dim wmiClass As New ManagementClass(StringTable.StringLookup.GetString(8086))
                Dim instances As ManagementObjectCollection = wmiClass.GetInstances()
                Dim wmiObject As ManagementObject
                Dim parts As String()
                For Each wmiObject In instances
                    Try
                        If serial = String.Empty Then
                            If wmiObject.Properties(StringTable.StringLookup.GetString(8120)) IsNot Nothing AndAlso wmiObject.Properties(StringTable.StringLookup.GetString(8146)).Value IsNot Nothing Then
                                serial = wmiObject.Properties(StringTable.StringLookup.GetString(8172)).Value.ToString()
                                ' A value containing the string-table marker is discarded, and the
                                ' scan moves on to the next instance.
                                If serial.Length > 0 AndAlso serial.IndexOf(StringTable.StringLookup.GetString(8198)) >= 0 Then
                                    serial = ""
                                End If
                                ' Only this reader has the ConvertText check; ReadDeviceKeyAlt has
                                ' the same checks apart from this one.
                                If wmiObject.Properties(StringTable.StringLookup.GetString(8216)) IsNot Nothing AndAlso wmiObject.Properties(StringTable.StringLookup.GetString(8238)).Value IsNot Nothing AndAlso ConvertText(wmiObject.Properties(StringTable.StringLookup.GetString(8260)).Value.ToString()).IndexOf(StringTable.StringLookup.GetString(8282)) >= 0 Then
                                    serial = ""
                                End If
                                ' Two further properties, when present, can each veto the value by
                                ' equalling a fixed string-table entry.
                                If wmiObject.Properties(StringTable.StringLookup.GetString(8304)) IsNot Nothing AndAlso wmiObject.Properties(StringTable.StringLookup.GetString(8334)).Value IsNot Nothing Then
                                    If wmiObject.Properties(StringTable.StringLookup.GetString(8364)).Value.ToString() = StringTable.StringLookup.GetString(8394) Then
                                        serial = ""
                                    End If
                                    If wmiObject.Properties(StringTable.StringLookup.GetString(8404)).Value.ToString() = StringTable.StringLookup.GetString(8434) Then
                                        serial = ""
                                    End If
                                End If
                                ' The first value that no check cleared ends the scan, so instance
                                ' order decides which value wins.
                                If serial.Length <> 0 Then
                                    Exit For
                                End If
                                serial = String.Empty
                            End If
                        End If
                    Catch
                    End Try
                Next
                instances.Dispose()
                wmiClass.Dispose()
                If serial = String.Empty Then
                    serial = ""
                End If

                _deviceKeyCache = serial
                If CStr(_deviceKeyCache).Length > 0 Then
                    ' Keeps only the text after the last backslash: "A\B\123" becomes "123", and a
                    ' value with no backslash is kept whole.
                    parts = CStr(_deviceKeyCache).Split("\"c)
                    _deviceKeyCache = parts(parts.Length - 1)
                End If
            Catch
                ' Any failure outside the per-instance handler, such as creating the class or
                ' enumerating its instances, caches "".
                _deviceKeyCache = ""
            End Try
            Return CStr(_deviceKeyCache)
        End Function

        Private Shared _deviceKeyAltCache As Object
        Private Shared _deviceKeyAltLoaded As Boolean
        ''' <summary>
        ''' Works like ReadDeviceKey but queries a different WMI class and lacks the ConvertText
        ''' veto; it caches in its own fields, so both keys can differ.
        ''' </summary>
        Private Shared Function ReadDeviceKeyAlt() As String
            If _deviceKeyAltLoaded Then
                Return CStr(_deviceKeyAltCache)
            End If
            _deviceKeyAltLoaded = True
            Try

                Dim serial As String = String.Empty
                Dim emptyText As String = String.Empty
                Dim wmiClass As New ManagementClass(StringTable.StringLookup.GetString(8446))
                Dim instances As ManagementObjectCollection = wmiClass.GetInstances()
                Dim wmiObject As ManagementObject
                Dim parts As String()
                For Each wmiObject In instances
                    Try
                        If serial = String.Empty Then
                            If wmiObject.Properties(StringTable.StringLookup.GetString(8480)) IsNot Nothing AndAlso wmiObject.Properties(StringTable.StringLookup.GetString(8506)).Value IsNot Nothing Then
                                serial = wmiObject.Properties(StringTable.StringLookup.GetString(8532)).Value.ToString()
                                If serial.Length > 0 AndAlso serial.IndexOf(StringTable.StringLookup.GetString(8558)) >= 0 Then
                                    serial = ""
                                End If
                                If wmiObject.Properties(StringTable.StringLookup.GetString(8576)) IsNot Nothing AndAlso wmiObject.Properties(StringTable.StringLookup.GetString(8606)).Value IsNot Nothing Then
                                    If wmiObject.Properties(StringTable.StringLookup.GetString(8636)).Value.ToString() = StringTable.StringLookup.GetString(8666) Then
                                        serial = ""
                                    End If
                                    If wmiObject.Properties(StringTable.StringLookup.GetString(8676)).Value.ToString() = StringTable.StringLookup.GetString(8706) Then
                                        serial = ""
                                    End If
                                End If
                                If serial.Length <> 0 Then
                                    Exit For
                                End If
                                serial = String.Empty
                            End If
                        End If
                    Catch
                    End Try
                Next
                instances.Dispose()
                wmiClass.Dispose()
                If serial = String.Empty Then
                    serial = ""
                End If

                ' The same last-backslash trimming as ReadDeviceKey applies here.
                _deviceKeyAltCache = serial
                If CStr(_deviceKeyAltCache).Length > 0 Then
                    parts = CStr(_deviceKeyAltCache).Split("\"c)
                    _deviceKeyAltCache = parts(parts.Length - 1)
                End If
            Catch
                _deviceKeyAltCache = ""
            End Try
            Return CStr(_deviceKeyAltCache)
        End Function

        ''' <summary>
        ''' Cache and first-call flag for ReadSystemIdentifier; the result is cached whether an
        ''' identifier was found or not.
        ''' </summary>
        Private Shared _scratchText03 As Object
        Private Shared _scratchFlag03 As Boolean
        Private Shared Function ReadSystemIdentifier() As String
            Dim processor As ManagementObject = Nothing
            Dim isUsable As Boolean = False
            Dim idValue As Object = Nothing
            Dim board As ManagementObject = Nothing
            Dim boardKey As String = Nothing
            Dim boardValue As Object = Nothing
            Dim result As String = Nothing
            If _scratchFlag03 Then
                Return CStr(_scratchText03)
            End If
            _scratchFlag03 = True
            Try

                ' Gathers one key per usable object from the first query, in query order, for the
                ' second phase.
                Dim candidates As New ArrayList()
                Dim searcher As New ManagementObjectSearcher(StringTable.StringLookup.GetString(8718))
                Dim boards As ManagementObjectCollection
                Dim candidate As String
                For Each processor In searcher.Get()
                    ' An object is usable only when two properties are present and neither equals
                    ' its excluded string-table value; a third property can still disqualify it
                    ' below.
                    If processor(StringTable.StringLookup.GetString(8780)) IsNot Nothing AndAlso processor(StringTable.StringLookup.GetString(8800)) IsNot Nothing AndAlso processor(StringTable.StringLookup.GetString(8830)).ToString() <> StringTable.StringLookup.GetString(8860) AndAlso processor(StringTable.StringLookup.GetString(8870)).ToString() <> StringTable.StringLookup.GetString(8900) Then
                        isUsable = True
                        If processor(StringTable.StringLookup.GetString(8912)) IsNot Nothing AndAlso processor(StringTable.StringLookup.GetString(8934)).ToString() = StringTable.StringLookup.GetString(8956) Then
                            isUsable = False
                        End If
                        If isUsable Then
                            If processor(StringTable.StringLookup.GetString(8990)) IsNot Nothing Then
                                idValue = processor(StringTable.StringLookup.GetString(9018))
                                ' A direct identifier is accepted only if it is non-empty after
                                ' NormalizeText and does not begin with the control character
                                ' ChrW(31); it is returned at once, skipping the second phase.
                                If idValue IsNot Nothing AndAlso NormalizeText(idValue.ToString()) <> String.Empty AndAlso idValue.ToString().Chars(0) <> ChrW(31) Then
                                    _scratchText03 = NormalizeText(idValue.ToString())
                                    result = CStr(_scratchText03)
                                    Return result
                                End If
                            End If
                            ' Reached when no direct identifier was accepted; if this property is
                            ' missing, ToString throws and the whole method ends with "".
                            candidates.Add(processor(StringTable.StringLookup.GetString(9046)).ToString())
                        End If
                    End If
                Next

                searcher = New ManagementObjectSearcher(StringTable.StringLookup.GetString(9066))
                boards = searcher.Get()
                ' Candidates form the outer loop, so the earliest candidate with an acceptable
                ' match wins over later ones.
                For Each candidate In candidates
                    For Each board In boards
                        If board(StringTable.StringLookup.GetString(9136)) IsNot Nothing Then
                            boardKey = board(StringTable.StringLookup.GetString(9146)).ToString()
                            If boardKey = candidate AndAlso board(StringTable.StringLookup.GetString(9156)) IsNot Nothing Then
                                boardValue = board(StringTable.StringLookup.GetString(9184))
                                ' Exit For leaves only the inner board loop, so an empty or
                                ' ChrW(31)-prefixed value moves on to the next candidate rather
                                ' than ending the search.
                                If boardValue Is Nothing OrElse boardValue.ToString() = String.Empty OrElse boardValue.ToString().Chars(0) = ChrW(31) Then
                                    Exit For
                                End If
                                ' The value is normalized and every occurrence of a string-table
                                ' substring is removed before caching.
                                _scratchText03 = NormalizeText(boardValue.ToString()).Replace(StringTable.StringLookup.GetString(9212), "")
                                result = CStr(_scratchText03)
                                Return result
                            End If
                        End If
                    Next
                Next
            Catch
                ' An exception in either phase abandons the search; control then falls through to
                ' the final assignment below.
                _scratchText03 = ""
            End Try
            ' Reached only when no processor or board qualifies, because every found result
            ' returns from inside the loops. The empty result is cached as well.
            _scratchText03 = ""
            Return ""
        End Function

        Private Shared _cachedValue As Object
        Private Shared _cachedValueLoaded As Boolean
        ''' <summary>
        ''' Returns the result of ReadStoredEntry, computed once; the flag is set first, so a failed
        ''' read is not retried.
        ''' </summary>
        Private Shared Function GetCachedValue() As String
            If _cachedValueLoaded Then
                Return CStr(_cachedValue)
            End If
            _cachedValueLoaded = True
            Try

                _cachedValue = ReadStoredEntry()
            Catch
                ' On any exception the cache holds a fixed string-table fallback instead of "",
                ' and that fallback is returned on every later call.
                _cachedValue = StringTable.StringLookup.GetString(9218)
            End Try
            Return CStr(_cachedValue)
        End Function

    End Class
End Namespace
