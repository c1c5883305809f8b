' Reads single text values from WMI class instances, with class and property names fetched from
' Messages.Resources2 by numeric key. Most functions cache their result in a shared Object plus a
' Boolean loaded flag, so WMI is queried at most once per process unless that first call throws.
' Scanning readers keep the first instance whose property yields non-empty text, and they swallow
' per-instance and query errors. QueryWmiValueEight and QueryWmiValueTen are not cached, and
' QueryWmiValueFive and QueryWmiValueSix join results from other class members instead of querying
' WMI.
Imports System.Management

Namespace HardwareInfo
	Partial Friend NotInheritable Class HardwareInfoReader

		Private Shared _cachedValueOne As Object
		Private Shared _cacheLoadedOne As Boolean

		Private Shared Function QueryWmiValueOne() As String
			If _cacheLoadedOne Then
				Return CStr(_cachedValueOne)
			End If
			Try
				Dim text As String = String.Empty
				Dim text2 As String = String.Empty
				Dim managementClass As New ManagementClass(Messages.Resources2.GetString(15556))
				' An instance whose property is Nothing throws at ToString; the inner Catch skips
				' it, and the loop ends at the first non-empty value.
				For Each managementObject As ManagementObject In managementClass.GetInstances()
					If text = String.Empty Then
						Try
							text = managementObject(Messages.Resources2.GetString(15590)).ToString()
							If text.Length <> 0 Then
								Exit For
							End If
							text = String.Empty
						Catch
						End Try
					End If
				Next
				' If opening the class or enumerating it throws, this assignment is skipped and
				' _cachedValueOne stays Nothing, so the function returns Nothing rather than text.
				_cachedValueOne = text
			Catch
			End Try
			' The flag is set even after a failure, so later calls return the cached result
			' instead of querying again.
			_cacheLoadedOne = True

			If String.Equals(CStr(_cachedValueOne), String.Empty) Then
				_cachedValueOne = ""
			End If
			Return CStr(_cachedValueOne)
		End Function

		Private Shared _cachedValueTwo As Object
		Private Shared _cacheLoadedTwo As Boolean

		Private Shared Function QueryWmiValueTwo() As String
			If Not _cacheLoadedTwo Then
				' Declaring text outside the Try means even a failed query caches String.Empty,
				' unlike QueryWmiValueOne.
				Dim text As String = String.Empty
				Try
					If text = String.Empty Then
						Dim managementClass As New ManagementClass(Messages.Resources2.GetString(15616))
						For Each managementObject As ManagementObject In managementClass.GetInstances()
							If text = String.Empty Then
								Try
									Dim text2 As String
									text2 = managementObject(Messages.Resources2.GetString(15658)).ToString()
									text = text2
									If text.Length <> 0 Then
										Exit For
									End If
									text = String.Empty
								Catch
								End Try
							End If
						Next
					End If
				Catch
				End Try
				_cachedValueTwo = text
				_cacheLoadedTwo = True
			End If
			If Not String.Equals(CStr(_cachedValueTwo), String.Empty) Then
				Return CStr(_cachedValueTwo)
			End If
			_cachedValueTwo = ""
			Return CStr(_cachedValueTwo)
		End Function

		Private Shared _cachedValueThree As Object
		Private Shared _cacheLoadedThree As Boolean

		Private Shared Function QueryWmiValueThree() As String
			If Not _cacheLoadedThree Then
				Try
					Dim text As String = String.Empty
					Dim managementClass As New ManagementClass(Messages.Resources2.GetString(15686))
					' The check at the top of each pass ends the loop once an earlier instance has
					' produced text.
					For Each managementObject As ManagementObject In managementClass.GetInstances()
						If Not text = String.Empty Then
							Exit For
						End If
						Try
							' An instance counts only when one property is non-Nothing, another
							' converts to True with CBool, and a third is non-Nothing. If removing
							' the resource substring leaves empty text, scanning continues.
							If managementObject(Messages.Resources2.GetString(15756)) IsNot Nothing AndAlso CBool(managementObject(Messages.Resources2.GetString(15778))) AndAlso managementObject(Messages.Resources2.GetString(15800)) IsNot Nothing Then
								text = managementObject(Messages.Resources2.GetString(15824)).ToString()
								text = CStr(text.Replace(Messages.Resources2.GetString(15848), ""))
							End If
						Catch
						End Try
					Next
					' On an outer exception this is skipped, the cache stays Nothing, and Nothing
					' is returned after the flag is set.
					_cachedValueThree = text
				Catch
				End Try
				_cacheLoadedThree = True
			End If
			If Not String.Equals(CStr(_cachedValueThree), String.Empty) Then
				Return CStr(_cachedValueThree)
			End If
			_cachedValueThree = ""
			Return CStr(_cachedValueThree)
		End Function

		Private Shared _cachedValueFour As Object
		Private Shared _cacheLoadedFour As Boolean

		Private Shared Function QueryWmiValueFour() As String
			If Not _cacheLoadedFour Then
				Try
					' lq10mK6YtQ3ZkE0f8Kv is tried first, and WMI is scanned only when it yields
					' zero-length text. If it yields Nothing, Length throws, the outer Catch runs,
					' and Nothing is cached.
					Dim text As String = CStr(lq10mK6YtQ3ZkE0f8Kv())
					If text.Length = 0 Then
						text = String.Empty
						Dim managementClass As New ManagementClass(Messages.Resources2.GetString(15854))
						For Each managementObject As ManagementObject In managementClass.GetInstances()
							If Not text = String.Empty Then
								Exit For
							End If
							Try
								' This adds a fourth test beyond QueryWmiValueThree's: the chosen
								' property's text must also be non-empty. The value then passes
								' through Ft1YlI6Qx8h8CaUZH1p before the substring is removed.
								If managementObject(Messages.Resources2.GetString(15924)) IsNot Nothing AndAlso CBool(managementObject(Messages.Resources2.GetString(15946))) AndAlso managementObject(Messages.Resources2.GetString(15968)) IsNot Nothing AndAlso managementObject(Messages.Resources2.GetString(15992)).ToString().Length > 0 Then
									text = CStr(Ft1YlI6Qx8h8CaUZH1p(managementObject(Messages.Resources2.GetString(16016)).ToString()))
									text = CStr(text.Replace(Messages.Resources2.GetString(16040), ""))
								End If
							Catch
							End Try
						Next
					End If
					_cachedValueFour = text
				Catch
				End Try
				_cacheLoadedFour = True
			End If
			If Not String.Equals(CStr(_cachedValueFour), String.Empty) Then
				Return CStr(_cachedValueFour)
			End If
			_cachedValueFour = ""
			Return CStr(_cachedValueFour)
		End Function

		Private Shared _cachedValueFive As Object
		Private Shared _cacheLoadedFive As Boolean

		Private Shared Function QueryWmiValueFive() As String
			If Not _cacheLoadedFive Then
				Try
					' For parts "A" and "B" and separator s, the cached value is "A" & s & "B". If
					' either call throws, nothing is stored.
					_cachedValueFive = CStr(tklcmP6C0q9d4CVxfYT()) & Messages.Resources2.GetString(16046) & CStr(wbi9qa6U0hIUDgSeshR())
				Catch
				End Try
				_cacheLoadedFive = True
			End If
			If Not String.Equals(CStr(_cachedValueFive), String.Empty) Then
				Return CStr(_cachedValueFive)
			End If
			_cachedValueFive = ""
			Return CStr(_cachedValueFive)
		End Function

		Private Shared _cachedValueSix As Object
		Private Shared _cacheLoadedSix As Boolean

		Private Shared Function QueryWmiValueSix() As String
			If Not _cacheLoadedSix Then
				Try
					' Five slots alternate values and resource separators: part1, sep1, part2,
					' sep2, part3. String.Concat treats a Nothing slot as empty.
					Dim array As String() = New String(4) {}
					array(0) = CStr(tklcmP6C0q9d4CVxfYT())
					array(1) = Messages.Resources2.GetString(16052)
					array(2) = CStr(wbi9qa6U0hIUDgSeshR())
					array(3) = Messages.Resources2.GetString(16058)
					array(4) = CStr(lt0LHp6Es9xoOoHhrYf())
					_cachedValueSix = String.Concat(array)
				Catch
				End Try
				_cacheLoadedSix = True
			End If
			If Not String.Equals(CStr(_cachedValueSix), String.Empty) Then
				Return CStr(_cachedValueSix)
			End If
			_cachedValueSix = ""
			Return CStr(_cachedValueSix)
		End Function

		Private Shared _cachedValueSeven As Object
		Private Shared _cacheLoadedSeven As Boolean

		Private Shared Function QueryWmiValueSeven() As String
			If _cacheLoadedSeven Then
				Return CStr(_cachedValueSeven)
			End If
			' Exceptions from HBFDri6SKgkFHJqFa3W are not caught here. The flag is then left
			' False, so the next call tries again.
			_cachedValueSeven = HBFDri6SKgkFHJqFa3W()
			_cacheLoadedSeven = True
			Return CStr(_cachedValueSeven)
		End Function

		Private Shared Function QueryWmiValueEight() As String
			Try
				Dim text As String = String.Empty
				Dim text2 As String = String.Empty
				Dim managementClass As New ManagementClass(Messages.Resources2.GetString(16064))
				For Each managementObject As ManagementObject In managementClass.GetInstances()
					Try
						' Properties raises for a name the instance lacks. The inner Catch skips
						' such instances, and the Value check skips ones with no value.
						If managementObject.Properties(Messages.Resources2.GetString(16098)) IsNot Nothing Then
							If managementObject.Properties(Messages.Resources2.GetString(16116)).Value IsNot Nothing AndAlso text = String.Empty Then
								text = managementObject.Properties(Messages.Resources2.GetString(16134)).Value.ToString()
								If text.Length <> 0 Then
									Exit For
								End If
								text = String.Empty
							End If
						End If
					Catch
					End Try
				Next
				' Every path out of the loop leaves text either non-empty or String.Empty, so
				' callers get "" when no instance matched.
				If text = String.Empty Then
					text = ""
				End If
				Return text
			Catch
				Return ""
			End Try
		End Function

		Private Shared _cachedValueEight As Object
		Private Shared _cacheLoadedEight As Boolean

		''' <summary>
		''' This caches OlZoEF6aI6TRZWoiu1k in the fields declared just above. An exception
		''' propagates and leaves the flag unset.
		''' </summary>
		Private Shared Function QueryWmiValueNine() As String
			If Not _cacheLoadedEight Then
				_cachedValueEight = OlZoEF6aI6TRZWoiu1k()
				_cacheLoadedEight = True
			End If
			Return CStr(_cachedValueEight)
		End Function

		''' <summary>
		''' Same scan as QueryWmiValueEight with a different class and property, recomputed on every
		''' call.
		''' </summary>
		Private Shared Function QueryWmiValueTen() As String
			Try
				Dim text As String = String.Empty
				Dim text2 As String = String.Empty
				Dim managementClass As New ManagementClass(Messages.Resources2.GetString(16152))
				For Each managementObject As ManagementObject In managementClass.GetInstances()
					Try
						If text = String.Empty Then
							If managementObject.Properties(Messages.Resources2.GetString(16186)) IsNot Nothing AndAlso managementObject.Properties(Messages.Resources2.GetString(16214)).Value IsNot Nothing Then
								text = managementObject.Properties(Messages.Resources2.GetString(16242)).Value.ToString()
								If text.Length <> 0 Then
									Exit For
								End If
								text = String.Empty
							End If
						End If
					Catch
					End Try
				Next
				If text = String.Empty Then
					text = ""
				End If
				Return text
			Catch
				Return ""
			End Try
		End Function

		Private Shared _cachedValueNine As Object
		''' <summary>
		''' envevkGyiT serves as the loaded flag for _cachedValueNine, read and set only by
		''' QueryWmiValueEleven.
		''' </summary>
		Private Shared envevkGyiT As Boolean

		Private Shared Function QueryWmiValueEleven() As String
			If Not envevkGyiT Then
				' ndu1Xr6HgwbUCyXmuib's result is stored as is. A thrown exception reaches the
				' caller, and the call is repeated next time.
				_cachedValueNine = ndu1Xr6HgwbUCyXmuib()
				envevkGyiT = True
			End If
			Return CStr(_cachedValueNine)
		End Function

	End Class
End Namespace
