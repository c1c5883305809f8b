' Builds a license record filled with fixed defaults, resource strings looked up by numeric ID,
' new key and table objects and the current time, then runs Initialize. ReleaseCipher later closes
' the cipher source reached through the key object.
Namespace HardwareInfo
	Partial Friend NotInheritable Class HardwareInfoReader
		Partial Friend NotInheritable Class LicenseData
			''' <summary>
			''' With no As clause this field is typed Object; the constructor fills it from the
			''' string table.
			''' </summary>
			Public Title

			Public Sub New()
				IsReady = True
				IsLoaded = True
				Prefix = ""
				Description = ""
				Author = ""
				Notes = ""
				IsVisible = True
				Label = ""
				IsEnabled = True
				IsActive2 = True
				IsHidden = True
				IsSelected = True
				IsExpanded = True
				IsFocused = True
				Priority = 9
				IsLocked = True
				Footer = ""
				Separator = Resources2.StringTable.GetString(20252)
				IsDirty = True
				IsCached = True
				IsValid = True
				CipherHandle = New HardwareInfoReader.KeyMaterial()
				Caption = ""
				Header = ""
				Footer2 = ""
				Token = ""
				Url = ""
				Path = ""
				IsBusy = True
				IsOpen = True
				IsSorted = True
				IsSearchable = True
				IsPinned = True
				' CreatedAt and ExpiryDate each read Now separately, so they can differ slightly.
				CreatedAt = Now
				Name2 = ""
				AllowExport = True
				AllowPrint = True
				AllowEdit = True
				Width = 5
				Height = -1
				Columns = 14
				Rows = 10
				Depth = 10
				Limit = 5
				IsDefault = True
				Title = Resources2.StringTable.GetString(20374)
				Value2 = ""
				HasValue = True
				IsPrepared = True
				IsAttached = True
				Icon = Resources2.StringTable.GetString(20400)
				Message2 = Resources2.StringTable.GetString(20584)
				Subtitle = Resources2.StringTable.GetString(21228)
				Category = Resources2.StringTable.GetString(21498)
				Summary = Resources2.StringTable.GetString(21842)
				Email = Resources2.StringTable.GetString(22236)
				ForeColor = Color.Black
				BackColor = Color.FromArgb(157, 211, 252)
				IsTransparent = True
				' Empty arrays rather than Nothing, so readers see length zero instead of a null
				' reference.
				Data = New Byte() {}
				CipherStream = New HardwareInfoReader.InfoTable()
				Customer = Resources2.StringTable.GetString(22410)
				ExpiryDate = Now
				Index = 1
				Lookup = New Hashtable()
				Buffer = New Byte() {}
				' Runs last, so Initialize sees every field already assigned.
				Initialize()
			End Sub

			Friend Sub ReleaseCipher()
				If CipherHandle Is Nothing Then
					Return
				End If
				' Returns early when there is no source, so CloseCipherSource is never given
				' Nothing.
				If GetCipherSource(CipherHandle) Is Nothing Then
					Return
				End If
				CloseCipherSource(GetCipherSource(CipherHandle))
			End Sub
		End Class
	End Class
End Namespace
