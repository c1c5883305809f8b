' Loads license data from a file or byte array and can verify a signed copy of it. Each path
' decodes the raw bytes with DecodeStream, copies the result into a rewound MemoryStream and
' builds an InfoTable from it; the table's values then reach the fields through LoadLicense or
' ReadLicense. Verify reads a content and signature pair out of a signed envelope, checks them
' with IsMatch against the key held by source, and on success calls itself again on the content.
' Any failure replaces CipherHandle with a fresh KeyMaterial. LoadFile and ApplyFile also pass six
' string fields through eAWTERXmPG.
Imports System.IO
Imports System.Security.Cryptography

Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader
	Partial Friend NotInheritable Class LicenseData

		''' <summary>
		''' Reads the whole file, decodes it and loads the fields, then rewrites each field that is
		''' not empty by passing it, along with fileName, to eAWTERXmPG.
		''' </summary>
		Public Sub LoadFile(ByVal fileName As String)
			Dim fileStream As FileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
			SetPosition(fileStream, 0L)
			' The upper bound is length minus one, so a 120-byte file gives New Byte(119), which
			' holds 120 elements. An empty file gives an empty array. CInt throws
			' OverflowException for lengths above Int32.MaxValue.
			Dim fileBytes As Byte() = New Byte(CInt(GetStreamLength(fileStream)) - 1) {}
			ReadBytes(fileStream, fileBytes, 0, fileBytes.Length)
			CloseStream(fileStream)
			Dim data As Byte() = fileBytes
			Dim input As MemoryStream = New MemoryStream()
			WriteBytes(input, data, 0, data.Length)
			Dim reader As HardwareInfoReader = New HardwareInfoReader()
			Dim decoded As Byte() = DirectCast(DecodeStream(reader, input, True), Byte())
			Dim output As MemoryStream = New MemoryStream(decoded.Length)
			' The copy is rewound so that InfoTable reads the decoded bytes from their first byte.
			SetPosition(output, 0L)
			WriteBytes(output, decoded, 0, decoded.Length)
			SetPosition(output, 0L)
			Dim table As HardwareInfoReader.InfoTable = New HardwareInfoReader.InfoTable(CType(output, Stream))
			' The stream is closed right after the constructor, so this relies on InfoTable
			' reading everything it needs while it is being built.
			CloseStream(output)
			LoadLicense(table)
			' Fields of zero length are left as LoadLicense set them.
			If GetLength(Token) > 0 Then
				Token = eAWTERXmPG(fileName, DirectCast(Token, String))
			End If

			If GetLength(Prefix) > 0 Then
				Prefix = eAWTERXmPG(fileName, DirectCast(Prefix, String))
			End If

			If GetLength(Description) > 0 Then
				Description = eAWTERXmPG(fileName, DirectCast(Description, String))
			End If

			If GetLength(Author) > 0 Then
				Author = eAWTERXmPG(fileName, DirectCast(Author, String))
			End If

			If GetLength(Footer) > 0 Then
				Footer = eAWTERXmPG(fileName, DirectCast(Footer, String))
			End If

			If GetLength(Separator) > 0 Then
				Separator = eAWTERXmPG(fileName, DirectCast(Separator, String))
			End If

		End Sub

		''' <summary>
		''' Same decode path as LoadFile, but the fields stay exactly as LoadLicense set them, with
		''' no eAWTERXmPG step.
		''' </summary>
		Public Sub LoadBytes(ByVal bytes As Byte())
			Dim data As Byte() = bytes
			Dim source As Byte() = data
			Dim input As MemoryStream = New MemoryStream()
			WriteBytes(input, source, 0, source.Length)
			Dim reader As HardwareInfoReader = New HardwareInfoReader()
			Dim decoded As Byte() = DirectCast(DecodeStream(reader, input, True), Byte())
			Dim output As MemoryStream = New MemoryStream(decoded.Length)
			SetPosition(output, 0L)
			WriteBytes(output, decoded, 0, decoded.Length)
			SetPosition(output, 0L)
			Dim table As HardwareInfoReader.InfoTable = New HardwareInfoReader.InfoTable(CType(output, Stream))
			CloseStream(output)
			LoadLicense(table)
		End Sub

		''' <summary>
		''' A signed call decodes the envelope, checks its signature and then recurses with the
		''' content and False. The inner call decodes the content, fills the fields through
		''' ReadLicense and sets IsLoaded to False. Back in the outer call, IsLoaded is then set to
		''' True.
		''' </summary>
		Public Sub Verify(ByVal bytes As Byte(), ByVal checkSignature As Boolean, ByVal source As LicenseData)
			If checkSignature = True Then
				Dim input As MemoryStream = New MemoryStream()
				WriteBytes(input, bytes, 0, bytes.Length)
				Dim reader As HardwareInfoReader = New HardwareInfoReader()
				Dim decoded As Byte() = DirectCast(DecodeStream(reader, input, True), Byte())
				Dim output As MemoryStream = New MemoryStream(decoded.Length)
				SetPosition(output, 0L)
				WriteBytes(output, decoded, 0, decoded.Length)
				SetPosition(output, 0L)
				Dim table As HardwareInfoReader.InfoTable = New HardwareInfoReader.InfoTable(CType(output, Stream))
				CloseStream(output)
				Dim entry As HardwareInfoReader.CacheEntry = DirectCast(LookupValue(table.ebYUGmZ1w4(), Messages.Resources2.GetString(41642)), HardwareInfoReader.CacheEntry)
				Dim content As Byte() = DirectCast(FromBase64(ResolveValue(entry, Messages.Resources2.GetString(41690))), Byte())
				Dim signature As Byte() = DirectCast(FromBase64(ResolveValue(entry, Messages.Resources2.GetString(41720))), Byte())
				' The key used for the check comes from source.CipherHandle, not from this
				' instance, while a failure clears this instance's own key.
				If IsMatch(DirectCast(source.CipherHandle, KeyMaterial).eujU9n1ygb(), content, signature) Then
					Verify(content, False, source)
				Else
					If CipherHandle IsNot Nothing AndAlso DirectCast(CipherHandle, KeyMaterial).eujU9n1ygb() IsNot Nothing Then
						' AsymmetricAlgorithm.Clear releases the key object's resources before the
						' handle is replaced.
						DirectCast(DirectCast(CipherHandle, KeyMaterial).eujU9n1ygb(), AsymmetricAlgorithm).Clear()
					End If

					CipherHandle = New KeyMaterial()
					IsLoaded = False
					' Returning here skips the final assignment, so a failed signature leaves
					' IsLoaded False.
					Return
				End If
			Else
				Dim input As MemoryStream = New MemoryStream()
				WriteBytes(input, bytes, 0, bytes.Length)
				Dim reader As HardwareInfoReader = New HardwareInfoReader()
				Dim decoded As Byte() = DirectCast(DecodeStream(reader, input, True), Byte())
				Dim output As MemoryStream = New MemoryStream(decoded.Length)
				SetPosition(output, 0L)
				WriteBytes(output, decoded, 0, decoded.Length)
				SetPosition(output, 0L)
				Dim table As HardwareInfoReader.InfoTable = New HardwareInfoReader.InfoTable(CType(output, Stream))
				CloseStream(output)
				ReadLicense(table)
			End If

			' IsLoaded ends True only when the signed pass reaches this line. A direct call with
			' False reads the fields but leaves IsLoaded False.
			IsLoaded = checkSignature
		End Sub

		''' <summary>
		''' Unlike LoadBytes, this does not close the output stream after building the table.
		''' </summary>
		Public Function Decode(ByVal bytes As Byte()) As HardwareInfoReader.InfoTable
			Dim input As MemoryStream = New MemoryStream()
			WriteBytes(input, bytes, 0, bytes.Length)
			Dim reader As HardwareInfoReader = New HardwareInfoReader()
			Dim decoded As Byte() = DirectCast(DecodeStream(reader, input, True), Byte())
			Dim output As MemoryStream = New MemoryStream(decoded.Length)
			SetPosition(output, 0L)
			WriteBytes(output, decoded, 0, decoded.Length)
			SetPosition(output, 0L)
			Dim table As HardwareInfoReader.InfoTable = New HardwareInfoReader.InfoTable(CType(output, Stream))
			Return table
		End Function

		''' <summary>
		''' Any exception from opening or reading the file, or from Verify, is caught. Only the key
		''' material is reset, so IsLoaded keeps whatever value it last had.
		''' </summary>
		Public Sub VerifyFile(ByVal fileName As String, ByVal checkSignature As Boolean, ByVal source As LicenseData)
			Dim fileBytes As Byte()
			Try
				Dim fileStream As FileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
				SetPosition(fileStream, 0L)
				fileBytes = New Byte(CInt(GetStreamLength(fileStream)) - 1) {}
				ReadBytes(fileStream, fileBytes, 0, fileBytes.Length)
				CloseStream(fileStream)
				Verify(fileBytes, checkSignature, source)
			Catch
				If CipherHandle IsNot Nothing AndAlso DirectCast(CipherHandle, KeyMaterial).eujU9n1ygb() IsNot Nothing Then
					DirectCast(DirectCast(CipherHandle, KeyMaterial).eujU9n1ygb(), AsymmetricAlgorithm).Clear()
				End If

				CipherHandle = New KeyMaterial()
			End Try
		End Sub

		''' <summary>
		''' Same recovery as VerifyFile, for data that is already in memory.
		''' </summary>
		Public Sub VerifyBytes(ByVal bytes As Byte(), ByVal checkSignature As Boolean, ByVal source As LicenseData)
			Try
				Verify(bytes, checkSignature, source)
			Catch
				If CipherHandle IsNot Nothing AndAlso DirectCast(CipherHandle, KeyMaterial).eujU9n1ygb() IsNot Nothing Then
					DirectCast(DirectCast(CipherHandle, KeyMaterial).eujU9n1ygb(), AsymmetricAlgorithm).Clear()
				End If

				CipherHandle = New KeyMaterial()
			End Try
		End Sub

		''' <summary>
		''' Has no Catch, so file and decoding errors reach the caller.
		''' </summary>
		Public Function DecodeFile(ByVal fileName As String) As HardwareInfoReader.InfoTable
			Dim fileStream As FileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
			SetPosition(fileStream, 0L)
			Dim fileBytes As Byte() = New Byte(CInt(GetStreamLength(fileStream)) - 1) {}
			ReadBytes(fileStream, fileBytes, 0, fileBytes.Length)
			CloseStream(fileStream)
			Return Decode(fileBytes)
		End Function

		Public Sub ApplyFile(ByVal fileName As String)
			' Builds the table straight from fileName instead of decoding the file's bytes first,
			' then applies the same six-field eAWTERXmPG step as LoadFile.
			LoadLicense(New HardwareInfoReader.InfoTable(fileName))
			If GetLength(Token) > 0 Then
				Token = eAWTERXmPG(fileName, DirectCast(Token, String))
			End If

			If GetLength(Prefix) > 0 Then
				Prefix = eAWTERXmPG(fileName, DirectCast(Prefix, String))
			End If

			If GetLength(Description) > 0 Then
				Description = eAWTERXmPG(fileName, DirectCast(Description, String))
			End If

			If GetLength(Author) > 0 Then
				Author = eAWTERXmPG(fileName, DirectCast(Author, String))
			End If

			If GetLength(Footer) > 0 Then
				Footer = eAWTERXmPG(fileName, DirectCast(Footer, String))
			End If

			If GetLength(Separator) > 0 Then
				Separator = eAWTERXmPG(fileName, DirectCast(Separator, String))
			End If

		End Sub

	End Class

End Class
End Namespace
