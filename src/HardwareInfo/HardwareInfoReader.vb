' Reads machine identifiers through WMI and caches each one in shared fields, so each lookup runs
' its queries at most once per process. Every reader pairs a cached value with a resolved flag
' that is set before querying, so a failed or empty lookup is not retried and later calls return
' the cached result, often an empty string. The two model readers walk the instances of a
' management class, reject values that match filter strings, and keep the text after the last
' backslash. The adapter reader tries a direct property first, then a second query matched against
' the keys it collected.
Imports System.Management

Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader
#Region "HardWare Identifiers"
    ''' <summary>
    ''' Each cached value is paired with a flag, and the value is meaningful only once its flag is
    ''' True.
    ''' </summary>
    Private Shared _cachedModelName As Object
    Private Shared _modelNameResolved As Boolean
    Private Shared _cachedFallbackModelName As Object
    ''' <summary>
    ''' Acts as the resolved flag for _cachedFallbackModelName in ReadDeviceModelFallback.
    ''' </summary>
    Private Shared _scratchFlag02 As Boolean
    Private Shared _cachedAdapterAddress As Object
    Private Shared _adapterAddressResolved As Boolean
    Private Shared _cachedFallbackId As Object
    Private Shared _fallbackIdResolved As Boolean

    ''' <summary>
    ''' Returns the first instance value that passes every filter, reduced to its last backslash
    ''' segment, or an empty string when none qualifies or the query fails.
    ''' </summary>
    Private Shared Function ReadDeviceModel() As String
        If Not _modelNameResolved Then
            ' The flag is set before the Try, so an exception still marks the lookup resolved and
            ' the Catch caches an empty string.
            _modelNameResolved = True
            Try
                Dim sUUID As String = String.Empty

                Dim sMsg As String = String.Empty
                Dim mc As New ManagementClass(Messages.Resources2.GetString(14390))
                Dim moc As ManagementObjectCollection = mc.GetInstances()

                ' Instances are checked in enumeration order, and the loop stops at the first
                ' value that survives the filters.
                For Each mo As ManagementObject In moc
                    ' An instance whose properties throw when read is skipped, and the next one is
                    ' tried.
                    Try
                        ' A rejected candidate is reset to empty further down, so this test lets
                        ' each following instance be examined.
                        If sUUID = String.Empty Then
                            If mo.Properties(Messages.Resources2.GetString(14424)) IsNot Nothing AndAlso mo.Properties(Messages.Resources2.GetString(14450)).Value IsNot Nothing Then
                                sUUID = mo.Properties(Messages.Resources2.GetString(14476)).Value.ToString()
                                ' A value containing the filter substring is discarded even though
                                ' it is non-empty.
                                If sUUID.Length > 0 AndAlso sUUID.IndexOf(Messages.Resources2.GetString(14502)) >= 0 Then
                                    sUUID = ""
                                End If
                                ' A second property is upper-cased before its substring test, so
                                ' this rejection ignores letter case.
                                If mo.Properties(Messages.Resources2.GetString(14520)) IsNot Nothing AndAlso mo.Properties(Messages.Resources2.GetString(14542)).Value IsNot Nothing AndAlso mo.Properties(Messages.Resources2.GetString(14564)).Value.ToString().ToUpper().IndexOf(Messages.Resources2.GetString(14586)) >= 0 Then
                                    sUUID = ""
                                End If
                                If mo.Properties(Messages.Resources2.GetString(14608)) IsNot Nothing AndAlso mo.Properties(Messages.Resources2.GetString(14638)).Value IsNot Nothing Then
                                    ' Exact matches on another property also reject the candidate;
                                    ' these comparisons are case-sensitive.
                                    If mo.Properties(Messages.Resources2.GetString(14668)).Value.ToString() = Messages.Resources2.GetString(14698) Then
                                        sUUID = ""
                                    End If
                                    If mo.Properties(Messages.Resources2.GetString(14708)).Value.ToString() = Messages.Resources2.GetString(14738) Then
                                        sUUID = ""
                                    End If
                                End If
                                ' Only a value that survived all three filters ends the search.
                                If sUUID.Length <> 0 Then
                                    Exit For
                                End If
                                sUUID = String.Empty
                            End If
                        End If
                    Catch
                    End Try
                Next
                If sUUID = String.Empty Then
                    sUUID = ""
                End If
                _cachedModelName = sUUID
                If _cachedModelName.Length > 0 Then
                    ' Keeps the part after the last backslash; for example A\B\C gives C, and a
                    ' value without a backslash is kept whole.
                    _cachedModelName = CStr(_cachedModelName).Split(“\”.ToCharArray())(CStr(_cachedModelName).Split(“\”.ToCharArray()).Length - 1)
                End If
            Catch
                _cachedModelName = ""
            End Try
        End If
        Return CStr(_cachedModelName)
    End Function


    ''' <summary>
    ''' Uses the same search and trimming as ReadDeviceModel against a different management class,
    ''' without the upper-cased substring check.
    ''' </summary>
    Private Shared Function ReadDeviceModelFallback() As String
        If Not _scratchFlag02 Then
            _scratchFlag02 = True
            Try
                Dim sUUID As String = String.Empty

                Dim sMsg As String = String.Empty
                Dim mc As New ManagementClass(Messages.Resources2.GetString(14750))
                Dim moc As ManagementObjectCollection = mc.GetInstances()

                For Each mo As ManagementObject In moc
                    Try
                        If sUUID = String.Empty Then
                            If mo.Properties(Messages.Resources2.GetString(14784)) IsNot Nothing AndAlso mo.Properties(Messages.Resources2.GetString(14810)).Value IsNot Nothing Then
                                sUUID = mo.Properties(Messages.Resources2.GetString(14836)).Value.ToString()
                                If sUUID.Length > 0 AndAlso sUUID.IndexOf(Messages.Resources2.GetString(14862)) >= 0 Then
                                    sUUID = ""
                                End If
                                If mo.Properties(Messages.Resources2.GetString(14880)) IsNot Nothing AndAlso mo.Properties(Messages.Resources2.GetString(14910)).Value IsNot Nothing Then
                                    If mo.Properties(Messages.Resources2.GetString(14940)).Value.ToString() = Messages.Resources2.GetString(14970) Then
                                        sUUID = ""
                                    End If
                                    If mo.Properties(Messages.Resources2.GetString(14980)).Value.ToString() = Messages.Resources2.GetString(15010) Then
                                        sUUID = ""
                                    End If
                                End If
                                If sUUID.Length <> 0 Then
                                    Exit For
                                End If
                                sUUID = String.Empty
                            End If
                        End If
                    Catch
                    End Try
                Next

                ' An empty result is cached too, so callers receive an empty string rather than a
                ' retry.
                If sUUID = String.Empty Then
                    sUUID = ""
                End If

                _cachedFallbackModelName = sUUID
                If _cachedFallbackModelName.Length > 0 Then
                    ' As in ReadDeviceModel, X\Y becomes Y.
                    _cachedFallbackModelName = CStr(_cachedFallbackModelName).Split(“\”.ToCharArray())(CStr(_cachedFallbackModelName).Split(“\”.ToCharArray()).Length - 1)
                End If
            Catch
                _cachedFallbackModelName = ""
            End Try
        End If
        Return CStr(_cachedFallbackModelName)
    End Function

    ''' <summary>
    ''' Resolves an address in two passes: a direct property on qualifying objects, then a lookup in
    ''' a second query keyed by values collected in the first pass.
    ''' </summary>
    Private Shared Function ReadAdapterAddresses() As String
        Dim isCandidate As Boolean
        Dim Syst As Object
        Dim procName As String
        Dim procValue As Object
        Dim dt As String
        ' Once resolved, the cached value is returned without querying, even when it is empty.
        If _adapterAddressResolved Then
            Return CStr(_cachedAdapterAddress)
        End If
        _adapterAddressResolved = True
        Try
            Dim listUUID As New ArrayList
            Dim mos As New ManagementObjectSearcher(Messages.Resources2.GetString(15022))
            Dim moc As ManagementObjectCollection
            Dim procID As String

            For Each mo As ManagementObject In mos.Get()
                If mo.Item(Messages.Resources2.GetString(15084)) IsNot Nothing Then
                    ' An object is a candidate only if one property contains both filter strings.
                    If mo.Item(Messages.Resources2.GetString(15104)) IsNot Nothing AndAlso mo.Item(Messages.Resources2.GetString(15134)).ToString().Contains(Messages.Resources2.GetString(15164)) AndAlso mo.Item(Messages.Resources2.GetString(15174)).ToString().Contains(Messages.Resources2.GetString(15204)) Then
                        isCandidate = True
                        ' An exact match on this property excludes the object from both passes.
                        If mo.Item(Messages.Resources2.GetString(15216)) IsNot Nothing AndAlso mo.Item(Messages.Resources2.GetString(15238)).ToString() = Messages.Resources2.GetString(15260) Then
                            isCandidate = False
                        End If
                        If isCandidate Then
                            If mo.Item(Messages.Resources2.GetString(15294)) IsNot Nothing Then
                                Syst = mo.Item(Messages.Resources2.GetString(15322))
                                ' Accepts the first value that is non-blank and whose first
                                ' character is not character code 31, returning it trimmed.
                                If Syst IsNot Nothing AndAlso Syst.ToString().Trim() <> String.Empty AndAlso Syst.ToString().Chars(0) <> Convert.ToChar(31) Then
                                    _cachedAdapterAddress = Syst.ToString().Trim()
                                    dt = CStr(_cachedAdapterAddress)
                                    Return dt
                                End If
                            End If
                            ' A candidate without a usable direct value contributes its key to the
                            ' second pass, in the order found.
                            listUUID.Add(mo.Item(Messages.Resources2.GetString(15350)).ToString())
                        End If
                    End If
                End If
            Next

            ' The second query runs only when no candidate yielded a direct value.
            mos = New ManagementObjectSearcher(Messages.Resources2.GetString(15370))
            moc = mos.Get()

            ' Keys are tried in collection order; the first matching object with a usable value
            ' wins.
            For Each procID In listUUID
                For Each FriendProc As ManagementObject In moc
                    If FriendProc.Item(Messages.Resources2.GetString(15440)) IsNot Nothing Then
                        procName = FriendProc.Item(Messages.Resources2.GetString(15450)).ToString()
                        If procName = procID AndAlso FriendProc.Item(Messages.Resources2.GetString(15460)) IsNot Nothing Then
                            procValue = FriendProc.Item(Messages.Resources2.GetString(15488))
                            ' The same usability test as the first pass, except that the value is
                            ' not trimmed before the emptiness check.
                            If procValue IsNot Nothing AndAlso procValue.ToString() <> String.Empty AndAlso procValue.ToString().Chars(0) <> Convert.ToChar(31) Then
                                ' Trims the value and removes every occurrence of the filter
                                ' substring before caching it.
                                _cachedAdapterAddress = procValue.ToString().Trim().Replace(Messages.Resources2.GetString(15516), "")
                                dt = CStr(_cachedAdapterAddress)
                                Return dt
                            End If
                            ' Only the first object whose name matches the key is considered; if
                            ' its value is unusable, the search moves to the next key.
                            Exit For
                        End If
                    End If
                Next
            Next
        Catch
            ' Execution then falls through to the empty-result path below.
            _cachedAdapterAddress = ""
        End Try
        ' No usable value was found here, and the empty result is cached.
        _cachedAdapterAddress = ""
        Return ""
    End Function

    ''' <summary>
    ''' Produces an identifier once from Helpers.HexNumb.RandomSerial16 and returns the same value
    ''' on every later call.
    ''' </summary>
    Private Shared Function GetFallbackId() As String
        If Not _fallbackIdResolved Then
            _fallbackIdResolved = True
            Try
                _cachedFallbackId = Helpers.HexNumb.RandomSerial16()
            Catch
                ' If generation throws, a fixed resource string is cached instead, so the result
                ' stays stable for the process.
                _cachedFallbackId = Messages.Resources2.GetString(15522)
            End Try
        End If
        Return CStr(_cachedFallbackId)
    End Function


#End Region

End Class
End Namespace
