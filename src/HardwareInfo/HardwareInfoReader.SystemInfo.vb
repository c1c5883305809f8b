' Reads system details through WMI management classes and provides helpers that turn bytes and
' dates into text. GetSerialNumber scans the instances of one class and returns the first
' non-empty property value it finds. CollectSystemInfo queries three classes in turn and adds at
' most one entry per class to an InfoTable. EncodeDate packs a date into four bytes and encodes
' them as Base64. DecodeDate and TransformToString route byte data through a new
' HardwareInfoReader's DecodeStream or EncodeStream. Failures inside the WMI queries are
' swallowed, so callers get an empty string or a partial table instead of an exception.
Imports System.IO
Imports System.Management

Namespace HardwareInfo
    Partial Friend NotInheritable Class HardwareInfoReader

        ''' <summary>
        ''' Returns the first instance whose property converts to a non-empty string, or an empty
        ''' string when no instance qualifies or the query itself throws.
        ''' </summary>
        Private Shared Function GetSerialNumber() As String
            Try
                Dim strSN As String = String.Empty
                Dim mc As New ManagementClass(Messages.Resources2.GetString(16270))
                Dim moc As ManagementObjectCollection = mc.GetInstances()
                For Each mo As ManagementObject In moc
                    ' The inner Try skips an instance whose property access throws and moves on to
                    ' the next, so one bad instance does not end the scan.
                    Try
                        If strSN = String.Empty Then
                            If mo.Properties(Messages.Resources2.GetString(16304)) IsNot Nothing Then
                                If mo.Properties(Messages.Resources2.GetString(16332)).Value IsNot Nothing Then
                                    strSN = mo.Properties(Messages.Resources2.GetString(16360)).Value.ToString()
                                    ' An empty converted value resets strSN, so the strSN =
                                    ' String.Empty guard lets the next instance be read.
                                    If Len(strSN) <> 0 Then
                                        Exit For
                                    End If
                                    strSN = String.Empty
                                End If
                            End If
                        End If
                    Catch
                    End Try
                Next
                If strSN = String.Empty Then
                    strSN = ""
                End If
                Return strSN
            Catch
                ' Any failure while creating the class or enumerating its instances ends up here
                ' and yields an empty string.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Runs three independent queries, each in its own Try, so a failing class does not stop
        ''' the later ones. The returned table can hold anywhere from zero to three entries.
        ''' </summary>
        Friend Shared Function CollectSystemInfo() As InfoTable
            Dim CIs As New InfoTable
            Dim mc As ManagementClass = Nothing
            Dim moc As ManagementObjectCollection = Nothing
            Try
                mc = New ManagementClass(Messages.Resources2.GetString(16388))
                moc = mc.GetInstances()
                For Each mo As ManagementObject In moc
                    Dim ci As New CacheEntry(Messages.Resources2.GetString(16412))
                    ' A property with no value is stored as an empty string instead of being
                    ' skipped, so the entry still gets a value for it.
                    If mo.Properties(Messages.Resources2.GetString(16424)).Value IsNot Nothing Then
                        ci.SetValue(Messages.Resources2.GetString(16452), mo.Properties(Messages.Resources2.GetString(16480)).Value.ToString(), "")
                    Else
                        ci.SetValue(Messages.Resources2.GetString(16508), "", "")
                    End If
                    If mo.Properties(Messages.Resources2.GetString(16536)).Value IsNot Nothing Then
                        ci.SetValue(Messages.Resources2.GetString(16554), mo.Properties(Messages.Resources2.GetString(16572)).Value.ToString(), "")
                    Else
                        ci.SetValue(Messages.Resources2.GetString(16590), "", "")
                    End If
                    If mo.Properties(Messages.Resources2.GetString(16608)).Value IsNot Nothing Then
                        ci.SetValue(Messages.Resources2.GetString(16646), mo.Properties(Messages.Resources2.GetString(16684)).Value.ToString(), "")
                    Else
                        ci.SetValue(Messages.Resources2.GetString(16722), "", "")
                    End If
                    CIs.Items.Add(ci)
                    ' Only the first instance is used. If the class returns several instances, the
                    ' rest are ignored, and if it returns none, no entry is added.
                    Exit For
                Next
            Catch
            End Try
            ' The second query reads a single property into its own entry.
            Try
                mc = New ManagementClass(Messages.Resources2.GetString(16760))
                moc = mc.GetInstances()
                For Each mo As ManagementObject In moc
                    Dim ci As New CacheEntry(Messages.Resources2.GetString(16794))
                    If mo.Properties(Messages.Resources2.GetString(16808)).Value IsNot Nothing Then
                        ci.SetValue(Messages.Resources2.GetString(16836), mo.Properties(Messages.Resources2.GetString(16864)).Value.ToString(), "")
                    Else
                        ci.SetValue(Messages.Resources2.GetString(16892), "", "")
                    End If
                    CIs.Items.Add(ci)
                    Exit For
                Next
            Catch
            End Try
            ' The third query reads three properties, with the same null handling as the first.
            Try
                mc = New ManagementClass(Messages.Resources2.GetString(16920))
                moc = mc.GetInstances()
                For Each mo As ManagementObject In moc
                    Dim ci As New CacheEntry(Messages.Resources2.GetString(16954))
                    If mo.Properties(Messages.Resources2.GetString(16976)).Value IsNot Nothing Then
                        ci.SetValue(Messages.Resources2.GetString(17004), mo.Properties(Messages.Resources2.GetString(17032)).Value.ToString(), "")
                    Else
                        ci.SetValue(Messages.Resources2.GetString(17060), "", "")
                    End If
                    If mo.Properties(Messages.Resources2.GetString(17088)).Value IsNot Nothing Then
                        ci.SetValue(Messages.Resources2.GetString(17100), mo.Properties(Messages.Resources2.GetString(17112)).Value.ToString(), "")
                    Else
                        ci.SetValue(Messages.Resources2.GetString(17124), "", "")
                    End If
                    If mo.Properties(Messages.Resources2.GetString(17136)).Value IsNot Nothing Then
                        ci.SetValue(Messages.Resources2.GetString(17162), mo.Properties(Messages.Resources2.GetString(17188)).Value.ToString(), "")
                    Else
                        ci.SetValue(Messages.Resources2.GetString(17214), "", "")
                    End If
                    CIs.Items.Add(ci)
                    Exit For
                Next
            Catch
            End Try
            Return CIs
        End Function

        ''' <summary>
        ''' Appends each byte from GetBytes, formatted with a format string taken from the
        ''' resources. With &amp;= in the loop, a new string is built for every byte.
        ''' </summary>
        Public Function ToHexString() As String
            Dim data As Byte() = GetBytes()
            Dim HexStr As String = ""
            For I As Integer = 0 To data.Length - 1
                HexStr &= data(I).ToString(Messages.Resources2.GetString(17240))
            Next
            Return HexStr
        End Function

        ''' <summary>
        ''' Stores the formatted year as two bytes, its first two and last two characters, followed
        ''' by the month and the day. For a year text of 1999 and the date 7 March, the bytes are
        ''' 19, 99, 3, 7, and those are then Base64-encoded.
        ''' </summary>
        Public Shared Function EncodeDate(ByVal ti As DateTime) As String
            Dim esd(3) As Byte
            esd(0) = Convert.ToByte((ti.Year.ToString(Messages.Resources2.GetString(17248))).Substring(0, 2))
            esd(1) = Convert.ToByte((ti.Year.ToString(Messages.Resources2.GetString(17256))).Substring(2, 2))
            esd(2) = Convert.ToByte(ti.Month)
            esd(3) = Convert.ToByte(ti.Day)
            Return Convert.ToBase64String(esd)
        End Function

        Public Shared Function DecodeDate(ByVal esd As Object) As DateTime
            ' Treats the input as groups of three decimal characters, one group per byte. A
            ' 12-character input gives 4 bytes, and any leftover characters beyond a multiple of
            ' three are dropped by the integer division.
            Dim eb3 As Byte() = New Byte((esd.Length \ 3) - 1) {}
            For I As Integer = 0 To eb3.Length - 1
                eb3(I) = Convert.ToByte(esd.Substring(I * 3, 3))
            Next
            Dim ms As New MemoryStream()
            ms.Write(eb3, 0, eb3.Length)
            ' Rewinding is needed because Write leaves the position at the end, and DecodeStream
            ' would otherwise read nothing.
            ms.Position = 0
            Dim ed As New HardwareInfoReader()
            Dim ts As Byte() = CType(ed.DecodeStream(ms, True), Byte())

            ' Bytes 0 and 1 are formatted and joined to rebuild the year, while bytes 2 and 3
            ' become the month and day.
            Return New DateTime(Convert.ToInt32(ts(0).ToString(Messages.Resources2.GetString(17264)) & ts(1).ToString(Messages.Resources2.GetString(17272))), _
             CInt(ts(2)), CInt(ts(3)))
        End Function

        ''' <summary>
        ''' Formats the bytes the same way as ToHexString, but for a byte array the caller supplies
        ''' as Object.
        ''' </summary>
        Public Shared Function FormatBytesAsHex(ByVal eb3 As Object) As String
            Dim HexStr As String = ""
            For I As Integer = 0 To CType(eb3, Array).Length - 1
                HexStr &= CType(eb3, Byte())(I).ToString(Messages.Resources2.GetString(17280))
            Next
            Return HexStr
        End Function

        ''' <summary>
        ''' Copies the bytes into a memory stream and rewinds it for EncodeStream, then returns that
        ''' method's result as Base64.
        ''' </summary>
        Public Shared Function TransformToString(ByVal eb3 As Object) As String
            Dim ms As New MemoryStream()
            ms.Write(eb3, 0, CType(eb3, Array).Length)
            ms.Position = 0
            Dim ksn As New HardwareInfoReader()
            Return Convert.ToBase64String(ksn.EncodeStream(ms, True))
        End Function
    End Class
End Namespace
