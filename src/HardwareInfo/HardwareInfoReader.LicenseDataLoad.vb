Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader

    Partial Friend NotInheritable Class LicenseData
        Public Sub LoadLicense(ByVal e As InfoTable)
            ' The first section supplies the flags, the text fields and the pipe-separated pair
            ' list loaded into Lookup. DirectCast throws InvalidCastException if the looked-up
            ' value is some other non-null type.
            Dim m As CacheEntry = DirectCast(LookupValue(GetSections(e), Messages.Resources2.GetString(29986)), CacheEntry)

            ' Flag01 has no presence check and no Try. If the lookup or parse fails here,
            ' LoadLicense ends before any other field is touched.
            Flag01 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30022)))

            ' Most fields use this pattern. The value is parsed only when the presence check
            ' returns non-null; otherwise a fixed default is stored. The Catch stores the same
            ' default, so a missing entry and an unparsable one give the same result. ResolveValue
            ' runs twice per field, once for the check and once for the read.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(30084)) IsNot Nothing Then
                    IsLoaded = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30116)))
                Else
                    IsLoaded = False
                End If
            Catch
                IsLoaded = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(30148)) IsNot Nothing Then
                    Flag02 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30188)))
                Else
                    Flag02 = False
                End If
            Catch
                Flag02 = False
            End Try

            ' IsReady defaults to True when absent or unreadable, unlike the False defaults of the
            ' two fields above it.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(30228)) IsNot Nothing Then
                    IsReady = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30284)))
                Else
                    IsReady = True
                End If
            Catch
                IsReady = True
            End Try

            ' Prefix is always reset to an empty string; no entry is read for it.
            Prefix = ""

            ' Text fields fall back to "" rather than Nothing when missing or failing, so callers
            ' can use Description, Author and Notes without a null check.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(30340)) IsNot Nothing Then
                    Description = ResolveValue(m, Messages.Resources2.GetString(30360))
                Else
                    Description = ""
                End If
            Catch
                Description = ""
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(30380)) IsNot Nothing Then
                    Author = ResolveValue(m, Messages.Resources2.GetString(30400))
                Else
                    Author = ""
                End If
            Catch
                Author = ""
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(30420)) IsNot Nothing Then
                    Notes = ResolveValue(m, Messages.Resources2.GetString(30448))
                Else
                    Notes = ""
                End If
            Catch
                Notes = ""
            End Try

            ' Unlike the neighbouring blocks there is no Try here. An entry that is present but
            ' that ParseBool rejects escapes LoadLicense, and Flag04 is not reached.
            If ResolveValue(m, Messages.Resources2.GetString(30476)) IsNot Nothing Then
                Flag03 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30518)))
            Else
                Flag03 = False
            End If

            If ResolveValue(m, Messages.Resources2.GetString(30560)) IsNot Nothing Then
                Flag04 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30600)))
            Else
                Flag04 = False
            End If

            ' A missing entry sets Flag05 to True, but the empty Catch leaves Flag05 at its value
            ' from before the call when reading or parsing fails. Flag06, IsEnabled, IsVisible and
            ' IsLocked below behave the same way.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(30640)) IsNot Nothing Then
                    Flag05 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30684)))
                Else
                    Flag05 = True
                End If
            Catch
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(30728)) IsNot Nothing Then
                    Flag06 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30766)))
                Else
                    Flag06 = False
                End If
            Catch
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(30804)) IsNot Nothing Then
                    Flag07 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(30878)))
                Else
                    Flag07 = False
                End If
            Catch
                Flag07 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(30952)) IsNot Nothing Then
                    IsEnabled = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31002)))
                Else
                    IsEnabled = True
                End If
            Catch
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31052)) IsNot Nothing Then
                    Flag08 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31090)))
                Else
                    Flag08 = False
                End If
            Catch
                Flag08 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31128)) IsNot Nothing Then
                    IsActive2 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31174)))
                Else
                    IsActive2 = True
                End If
            Catch
                IsActive2 = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31220)) IsNot Nothing Then
                    Flag09 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31256)))
                Else
                    Flag09 = False
                End If
            Catch
                Flag09 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31292)) IsNot Nothing Then
                    IsHidden = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31330)))
                Else
                    IsHidden = False
                End If
            Catch
                IsHidden = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31368)) IsNot Nothing Then
                    Flag10 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31414)))
                Else
                    Flag10 = False
                End If
            Catch
                Flag10 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31460)) IsNot Nothing Then
                    Flag11 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31498)))
                Else
                    Flag11 = False
                End If
            Catch
                Flag11 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31536)) IsNot Nothing Then
                    Flag12 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31572)))
                Else
                    Flag12 = False
                End If
            Catch
                Flag12 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31608)) IsNot Nothing Then
                    Flag13 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31650)))
                Else
                    Flag13 = False
                End If
            Catch
                Flag13 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31692)) IsNot Nothing Then
                    Flag14 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31730)))
                Else
                    Flag14 = False
                End If
            Catch
                Flag14 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31768)) IsNot Nothing Then
                    Flag15 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31800)))
                Else
                    Flag15 = False
                End If
            Catch
                Flag15 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31832)) IsNot Nothing Then
                    IsSelected = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31864)))
                Else
                    IsSelected = True
                End If
            Catch
                IsSelected = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(31896)) IsNot Nothing Then
                    IsExpanded = ParseBool(ResolveValue(m, Messages.Resources2.GetString(31972)))
                Else
                    IsExpanded = True
                End If
            Catch
                IsExpanded = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(32048)) IsNot Nothing Then
                    Flag16 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(32112)))
                Else
                    Flag16 = False
                End If
            Catch
                Flag16 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(32176)) IsNot Nothing Then
                    Flag17 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(32226)))
                Else
                    Flag17 = False
                End If
            Catch
                Flag17 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(32276)) IsNot Nothing Then
                    Flag18 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(32340)))
                Else
                    Flag18 = False
                End If
            Catch
                Flag18 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(32404)) IsNot Nothing Then
                    IsFocused = ParseBool(ResolveValue(m, Messages.Resources2.GetString(32450)))
                Else
                    IsFocused = True
                End If
            Catch
                IsFocused = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(32496)) IsNot Nothing Then
                    Flag19 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(32564)))
                Else
                    Flag19 = False
                End If
            Catch
                Flag19 = False
            End Try

            ' Priority is an Integer read through ParseInt. The value 9 is used both when the
            ' entry is absent and when parsing fails.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(32632)) IsNot Nothing Then
                    Priority = ParseInt(ResolveValue(m, Messages.Resources2.GetString(32712)))
                Else
                    Priority = 9
                End If
            Catch
                Priority = 9
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(32792)) IsNot Nothing Then
                    Flag20 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(32888)))
                Else
                    Flag20 = False
                End If
            Catch
                Flag20 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(32984)) IsNot Nothing Then
                    Flag21 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(33070)))
                Else
                    Flag21 = False
                End If
            Catch
                Flag21 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(33156)) IsNot Nothing Then
                    IsDirty = ParseBool(ResolveValue(m, Messages.Resources2.GetString(33208)))
                Else
                    IsDirty = True
                End If
            Catch
                IsDirty = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(33260)) IsNot Nothing Then
                    IsVisible = ParseBool(ResolveValue(m, Messages.Resources2.GetString(33312)))
                Else
                    IsVisible = True
                End If
            Catch
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(33364)) IsNot Nothing Then
                    IsLocked = ParseBool(ResolveValue(m, Messages.Resources2.GetString(33426)))
                Else
                    IsLocked = True
                End If
            Catch
            End Try

            ' IsCached defaults to True when absent. There is no Try, so a present but unparsable
            ' value throws out of the method.
            If ResolveValue(m, Messages.Resources2.GetString(33488)) IsNot Nothing Then
                IsCached = ParseBool(ResolveValue(m, Messages.Resources2.GetString(33580)))
            Else
                IsCached = True
            End If

            ' Label, Header and Token are stored as returned, so a missing entry can leave them
            ' Nothing, unlike Url and Path, which fall back to "".
            Label = ResolveValue(m, Messages.Resources2.GetString(33672))
            Header = ResolveValue(m, Messages.Resources2.GetString(33742))
            Token = ResolveValue(m, Messages.Resources2.GetString(33796))

            ' Url and Path check presence before reading. Footer2 and Separator instead read once
            ' and replace a Nothing result with "".
            Try
                If ResolveValue(m, Messages.Resources2.GetString(33836)) IsNot Nothing Then
                    Url = ResolveValue(m, Messages.Resources2.GetString(33876))
                Else
                    Url = ""
                End If
            Catch
                Url = ""
            End Try

            Try
                Footer2 = ResolveValue(m, Messages.Resources2.GetString(33916))
                If Footer2 Is Nothing Then Footer2 = ""
            Catch
                Footer2 = ""
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(33942)) IsNot Nothing Then
                    Path = ResolveValue(m, Messages.Resources2.GetString(33970))
                Else
                    Path = ""
                End If
            Catch
                Path = ""
            End Try

            ' Footer gets no normalization and may be Nothing afterwards. Its read is unguarded,
            ' so an exception here skips everything below.
            Footer = ResolveValue(m, Messages.Resources2.GetString(33998))

            Try
                Separator = ResolveValue(m, Messages.Resources2.GetString(34066))
                If Separator Is Nothing Then Separator = ""
            Catch
                Separator = ""
            End Try

            ' Flag22 has no presence check and no Try, so its entry must exist and parse for
            ' loading to continue.
            Flag22 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(34116)))

            ' Flag23 is assigned only when the entry exists and has non-zero length. Otherwise it
            ' keeps its previous value, because no default is written.
            If ResolveValue(m, Messages.Resources2.GetString(34176)) IsNot Nothing Then
                If GetLength(ResolveValue(m, Messages.Resources2.GetString(34216))) > 0 Then
                    Flag23 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(34256)))
                End If
            End If

            ' This resolved value is passed to SetName together with CipherHandle rather than
            ' stored in a field here.
            SetName(CipherHandle, ResolveValue(m, Messages.Resources2.GetString(34296)))

            Caption = ResolveValue(m, Messages.Resources2.GetString(34318))

            Dim tokens() As String
            ' CStr of Nothing yields Nothing, and the result goes to SplitByChars without a check.
            Dim s As String = CStr(ResolveValue(m, Messages.Resources2.GetString(34360)))

            ' The string is a flat list that alternates key and value, with '|' between them.
            tokens = CType(SplitByChars(s, New Char() {"|"c}), String())
            Dim i As Integer = 0

            ' Integer division makes the loop count whole pairs. For example, a|b|c|d|e gives five
            ' tokens and 5 \ 2 = 2 iterations, which add (a,b) and (c,d) and ignore the trailing
            ' e.
            Do While i < tokens.Length \ 2
                ' Key token i*2 and value token i*2+1 each pass through two ReplaceText
                ' substitutions, applied in that order, before the pair is added to Lookup. The
                ' key and the value each take their search and replacement strings from their own
                ' resource ids.
                AddEntry(Lookup, ReplaceText(ReplaceText(tokens(i * 2), Messages.Resources2.GetString(34418), Messages.Resources2.GetString(34434)), Messages.Resources2.GetString(34440), Messages.Resources2.GetString(34456)), ReplaceText(ReplaceText(tokens(i * 2 + 1), Messages.Resources2.GetString(34462), Messages.Resources2.GetString(34478)), Messages.Resources2.GetString(34484), Messages.Resources2.GetString(34500)))
                i = i + 1
            Loop

            ' Flag24 is read before m is reassigned, so it still comes from the first section.
            Flag24 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(34506)))

            ' From here on every key resolves against the second section. This section supplies
            ' the permission flags, the edition, the trial mode, the counts and the two dates.
            m = DirectCast(LookupValue(GetSections(e), Messages.Resources2.GetString(34570)), CacheEntry)

            Try
                If ResolveValue(m, Messages.Resources2.GetString(34600)) IsNot Nothing Then
                    IsDefault = ParseBool(ResolveValue(m, Messages.Resources2.GetString(34674)))
                Else
                    IsDefault = True
                End If
            Catch
                IsDefault = True
            End Try

            ' Name2 is set only when its entry is present. A missing entry leaves the earlier
            ' value, while an exception stores "".
            Try
                If ResolveValue(m, Messages.Resources2.GetString(34748)) IsNot Nothing Then
                    Name2 = ResolveValue(m, Messages.Resources2.GetString(34834))
                End If
            Catch
                Name2 = ""
            End Try

            ' Flag25 and IsSearchable are mandatory: neither has a presence check or a Try.
            Flag25 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(34920)))

            IsSearchable = ParseBool(ResolveValue(m, Messages.Resources2.GetString(34970)))

            ' IsSearchable must be read before this point because it is the default for the three
            ' fields below. Copying it here seeds them before their own entries are consulted.
            IsPrepared = IsSearchable
            IsAttached = IsSearchable
            HasValue = IsSearchable

            ' IsPrepared, IsAttached and HasValue each follow their own entry when present and
            ' fall back to IsSearchable otherwise. For example, with IsSearchable True and only
            ' the HasValue entry present and false, the result is IsPrepared True, IsAttached True
            ' and HasValue False.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(35032)) IsNot Nothing Then
                    IsPrepared = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35096)))
                Else
                    IsPrepared = IsSearchable
                End If
            Catch
                IsPrepared = IsSearchable
            End Try

            ' IsSorted does not follow IsSearchable; its fallback is a fixed True.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(35160)) IsNot Nothing Then
                    IsSorted = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35210)))
                Else
                    IsSorted = True
                End If
            Catch
                IsSorted = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(35260)) IsNot Nothing Then
                    IsAttached = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35326)))
                Else
                    IsAttached = IsSearchable
                End If
            Catch
                IsAttached = IsSearchable
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(35392)) IsNot Nothing Then
                    HasValue = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35460)))
                Else
                    HasValue = IsSearchable
                End If
            Catch
                HasValue = IsSearchable
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(35528)) IsNot Nothing Then
                    IsPinned = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35614)))
                Else
                    IsPinned = True
                End If
            Catch
                IsPinned = True
            End Try

            ' IsBusy defaults to True when absent, but without a Try a present, unparsable entry
            ' ends the method. IsOpen below also defaults to True and does tolerate failures.
            If ResolveValue(m, Messages.Resources2.GetString(35700)) IsNot Nothing Then
                IsBusy = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35752)))
            Else
                IsBusy = True
            End If

            Try
                If ResolveValue(m, Messages.Resources2.GetString(35804)) IsNot Nothing Then
                    IsOpen = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35856)))
                Else
                    IsOpen = True
                End If
            Catch
                IsOpen = True
            End Try

            ' Flag26 is written by this block and again by the next one. The next if/else assigns
            ' on both branches, so only its entry decides Flag26. The reads in this block still
            ' run, and an exception in them leaves the method.
            If ResolveValue(m, Messages.Resources2.GetString(35908)) IsNot Nothing Then
                Flag26 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(35950)))
            Else
                Flag26 = False
            End If

            If ResolveValue(m, Messages.Resources2.GetString(35992)) IsNot Nothing Then
                Flag26 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36050)))
            Else
                Flag26 = False
            End If

            ' Flag27 is always cleared and is never read from the table.
            Flag27 = False

            ' AllowBackup, IsActive and AllowRead default to False when absent. None of them has a
            ' Try, so a bad value propagates.
            If ResolveValue(m, Messages.Resources2.GetString(36108)) IsNot Nothing Then
                AllowBackup = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36158)))
            Else
                AllowBackup = False
            End If

            If ResolveValue(m, Messages.Resources2.GetString(36208)) IsNot Nothing Then
                IsActive = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36272)))
            Else
                IsActive = False
            End If

            If ResolveValue(m, Messages.Resources2.GetString(36336)) IsNot Nothing Then
                AllowRead = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36390)))
            Else
                AllowRead = False
            End If

            ' Edition is parsed by ParseEnum into the LicenseFields.LicenseKey enum from the
            ' entry's value. When the entry is absent or does not parse, Edition keeps its earlier
            ' value.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(36444)) IsNot Nothing Then
                    Edition = CType(ParseEnum(ToType(GetType(LicenseFields.LicenseKey).TypeHandle), ResolveValue(m, Messages.Resources2.GetString(36494))), LicenseFields.LicenseKey)
                End If
            Catch
            End Try

            ' Flag28 is mandatory: it has no presence check and no Try.
            Flag28 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36544)))

            Try
                If ResolveValue(m, Messages.Resources2.GetString(36592)) IsNot Nothing Then
                    AllowOffline = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36630)))
                Else
                    AllowOffline = False
                End If
            Catch
                AllowOffline = False
            End Try

            ' AllowExport, AllowPrint, AllowEdit and IsTransparent default to True when absent or
            ' unreadable. AllowOffline, Flag29, Flag30, AllowSync and AllowShare default to False.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(36668)) IsNot Nothing Then
                    AllowExport = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36706)))
                Else
                    AllowExport = True
                End If
            Catch
                AllowExport = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(36744)) IsNot Nothing Then
                    AllowPrint = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36786)))
                Else
                    AllowPrint = True
                End If
            Catch
                AllowPrint = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(36828)) IsNot Nothing Then
                    AllowEdit = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36866)))
                Else
                    AllowEdit = True
                End If
            Catch
                AllowEdit = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(36904)) IsNot Nothing Then
                    Flag29 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(36960)))
                Else
                    Flag29 = False
                End If
            Catch
                Flag29 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(37016)) IsNot Nothing Then
                    Flag30 = ParseBool(ResolveValue(m, Messages.Resources2.GetString(37090)))
                Else
                    Flag30 = False
                End If
            Catch
                Flag30 = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(37164)) IsNot Nothing Then
                    AllowSync = ParseBool(ResolveValue(m, Messages.Resources2.GetString(37226)))
                Else
                    AllowSync = False
                End If
            Catch
                AllowSync = False
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(37288)) IsNot Nothing Then
                    IsTransparent = ParseBool(ResolveValue(m, Messages.Resources2.GetString(37360)))
                Else
                    IsTransparent = True
                End If
            Catch
                IsTransparent = True
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(37432)) IsNot Nothing Then
                    AllowShare = ParseBool(ResolveValue(m, Messages.Resources2.GetString(37512)))
                Else
                    AllowShare = False
                End If
            Catch
                AllowShare = False
            End Try

            ' TrialMode is Trial_Days only when AreEqual reports a match against resource string
            ' 37636. Any other outcome selects Runtime_Minutes.
            If AreEqual(ResolveValue(m, Messages.Resources2.GetString(37592)), Messages.Resources2.GetString(37636)) Then
                TrialMode = LicenseFields.LicenseKey.Trial_Days
            Else
                TrialMode = LicenseFields.LicenseKey.Runtime_Minutes
            End If

            ' Columns has no fallback and no Try, so any exception from ParseInt escapes
            ' LoadLicense.
            Columns = ParseInt(ResolveValue(m, Messages.Resources2.GetString(37660)))

            ' Index, Rows, Width, Depth and Limit get no default. Absent or unparsable entries
            ' leave them at their prior values.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(37704)) IsNot Nothing Then
                    Index = ParseInt(ResolveValue(m, Messages.Resources2.GetString(37754)))
                End If
            Catch
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(37804)) IsNot Nothing Then
                    Rows = ParseInt(ResolveValue(m, Messages.Resources2.GetString(37846)))
                End If
            Catch
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(37888)) IsNot Nothing Then
                    Width = ParseInt(ResolveValue(m, Messages.Resources2.GetString(37940)))
                End If
            Catch
            End Try

            ' Height differs from its neighbours: -1 is written when the entry is absent or
            ' unparsable.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(37992)) IsNot Nothing Then
                    Height = ParseInt(ResolveValue(m, Messages.Resources2.GetString(38060)))
                Else
                    Height = -1
                End If
            Catch
                Height = -1
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(38128)) IsNot Nothing Then
                    Depth = ParseInt(ResolveValue(m, Messages.Resources2.GetString(38176)))
                End If
            Catch
            End Try

            Try
                If ResolveValue(m, Messages.Resources2.GetString(38224)) IsNot Nothing Then
                    Limit = ParseInt(ResolveValue(m, Messages.Resources2.GetString(38282)))
                End If
            Catch
            End Try

            ' The date is cut from fixed positions in the entry's value: characters 0–3 are the
            ' year, 4–5 the month and 6–7 the day, each passed through ParseInt. An impossible
            ' value such as month 13 makes the DateTime constructor throw
            ' ArgumentOutOfRangeException. Any exception is absorbed and leaves CreatedAt
            ' unchanged. A successful result has a midnight time of day.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(38340)) IsNot Nothing Then
                    Dim year As String = CStr(SubstringRange(ResolveValue(m, Messages.Resources2.GetString(38384)), 0, 4))
                    Dim month As String = CStr(SubstringRange(ResolveValue(m, Messages.Resources2.GetString(38428)), 4, 2))
                    Dim day As String = CStr(SubstringRange(ResolveValue(m, Messages.Resources2.GetString(38472)), 6, 2))

                    CreatedAt = New System.DateTime(ParseInt(year), ParseInt(month), ParseInt(day))
                End If
            Catch
            End Try

            ' ExpiryDate uses the same layout and the same silent handling. An invalid entry
            ' therefore keeps the previous ExpiryDate rather than clearing it.
            Try
                If ResolveValue(m, Messages.Resources2.GetString(38516)) IsNot Nothing Then
                    Dim year As String = CStr(SubstringRange(ResolveValue(m, Messages.Resources2.GetString(38566)), 0, 4))
                    Dim month As String = CStr(SubstringRange(ResolveValue(m, Messages.Resources2.GetString(38616)), 4, 2))
                    Dim day As String = CStr(SubstringRange(ResolveValue(m, Messages.Resources2.GetString(38666)), 6, 2))

                    ExpiryDate = New System.DateTime(ParseInt(year), ParseInt(month), ParseInt(day))
                End If
            Catch
            End Try

            ' The third section supplies the reference, the customer, the display text and the two
            ' colors.
            m = DirectCast(LookupValue(GetSections(e), Messages.Resources2.GetString(38716)), CacheEntry)

            ' Reference, Icon and Message2 are stored as returned and may be Nothing. Their reads
            ' are unguarded.
            Reference = ResolveValue(m, Messages.Resources2.GetString(38734))

            ' Customer falls back to resource text: id 38812 when the entry is absent, and id
            ' 38864 when reading it throws.
            Try
                Customer = ResolveValue(m, Messages.Resources2.GetString(38768))
                If Customer Is Nothing Then
                    Customer = Messages.Resources2.GetString(38812)
                End If
            Catch
                Customer = Messages.Resources2.GetString(38864)
            End Try

            Try
                ' Value2 follows the Footer2 rule: one read, with Nothing replaced by "".
                Value2 = ResolveValue(m, Messages.Resources2.GetString(38916))
                If Value2 Is Nothing Then Value2 = ""
            Catch
                Value2 = ""
            End Try

            Icon = ResolveValue(m, Messages.Resources2.GetString(38958))

            Message2 = ResolveValue(m, Messages.Resources2.GetString(39008))

            ' Calling ToString on a Nothing result throws NullReferenceException, which the empty
            ' Catch absorbs. A missing entry and an empty one therefore both leave Subtitle
            ' unchanged.
            Try
                If GetLength(ResolveValue(m, Messages.Resources2.GetString(39048)).ToString()) > 0 Then
                    Subtitle = ResolveValue(m, Messages.Resources2.GetString(39098))
                End If
            Catch
            End Try

            ' Category must be set before the Summary block, because that block's Catch copies it.
            Category = ResolveValue(m, Messages.Resources2.GetString(39148))

            ' Summary takes its entry when the entry is non-empty and stays as it was when the
            ' entry is empty. It becomes Category when the entry is missing (through the
            ' NullReferenceException from ToString) or when reading fails.
            Try
                If GetLength(ResolveValue(m, Messages.Resources2.GetString(39200)).ToString()) > 0 Then
                    Summary = ResolveValue(m, Messages.Resources2.GetString(39248))
                End If
            Catch
                Summary = Category
            End Try

            ' Email follows the Subtitle rule: only a non-empty entry replaces it.
            Try
                If GetLength(ResolveValue(m, Messages.Resources2.GetString(39296)).ToString()) > 0 Then
                    Email = ResolveValue(m, Messages.Resources2.GetString(39360))
                End If
            Catch
            End Try

            ' ToColor converts the raw entries. These two conversions run last and are unguarded,
            ' so a failure here happens after every other field has been loaded.
            ForeColor = ToColor(ResolveValue(m, Messages.Resources2.GetString(39424)))
            BackColor = ToColor(ResolveValue(m, Messages.Resources2.GetString(39484)))
        End Sub

    End Class

End Class
End Namespace
