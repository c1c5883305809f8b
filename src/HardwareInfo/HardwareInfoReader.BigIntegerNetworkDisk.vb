Imports System.Runtime.InteropServices

Namespace HardwareInfo

Partial Friend NotInheritable Class HardwareInfoReader

	Partial Private NotInheritable Class BigIntegerMath

		''' <summary>
		''' Despite its name, this runs the Euclidean division chain of m by e. It returns early for
		''' single-digit moduli, otherwise returns a value combined modulo m, or throws if the last
		''' remainder is not 1.
		''' </summary>
		Public Shared Function ModPow(e As Object, m As Object) As BigNumber
			Dim previous() As BigNumber
			Dim quotients() As BigNumber
			Dim remainders() As BigNumber
			Dim steps As Integer
			Dim dividend As BigNumber
			Dim divisor As BigNumber
			Dim context As MontgomeryContext
			Dim nextValue As BigNumber
			Dim division() As BigNumber

			' A one-digit modulus is handled by ReduceUInt on its only digit and boxed back, so no
			' Montgomery context is built.
			If DirectCast(m, BigNumber)._digitCount = 1UI Then
				Return DirectCast(BoxUInt(ReduceUInt(e, DirectCast(DirectCast(m, BigNumber)._digits, UInteger())(0))), BigNumber)
			End If

			' previous holds the last two combined values (starting 0 and 1), and quotients and
			' remainders hold the last two division results each, shifted left every step.
			previous = New BigNumber(1) {}
			previous(0) = DirectCast(BoxInt(0), BigNumber)
			previous(1) = DirectCast(BoxInt(1), BigNumber)
			quotients = New BigNumber(1) {}
			remainders = New BigNumber(1) {}
			remainders(0) = DirectCast(BoxInt(0), BigNumber)
			remainders(1) = DirectCast(BoxInt(0), BigNumber)
			steps = 0
			dividend = DirectCast(m, BigNumber)
			divisor = DirectCast(e, BigNumber)
			' The context depends only on m and serves every MultiplyModulo call below.
			context = New MontgomeryContext(DirectCast(m, BigNumber))

			' For e = 3 and m = 26 the divisions are 26/3 = 8 r 2, then 3/2 = 1 r 1, then 2/1 = 2
			' r 0, so the loop runs three times and ends with remainders(0) = 1 and quotients(0) =
			' 1.
			While IsNotEqualTo(divisor, 0UI)
				' Combining starts only from the third pass, because it needs the quotient from
				' two steps back, which quotients(0) holds only after two divisions.
				If steps > 1 Then
					nextValue = DirectCast(MultiplyModulo(context, previous(0), Multiply(previous(1), quotients(0))), BigNumber)
					previous(0) = previous(1)
					previous(1) = nextValue
				End If
				' The pair returned here is used as quotient (index 0) and remainder (index 1).
				' The remainder becomes the next divisor, so the loop stops once a division leaves
				' no remainder.
				division = DirectCast(CombineArrays(dividend, divisor), BigNumber())
				quotients(0) = quotients(1)
				quotients(1) = division(0)
				remainders(0) = remainders(1)
				remainders(1) = division(1)
				dividend = divisor
				divisor = division(1)
				steps += 1
			End While

			' When e divides m the loop runs once and e is the gcd: e = 1 is its own inverse.
			If steps = 1 AndAlso Not IsNotEqualTo(dividend, 1UI) Then Return dividend
			' After two or more steps remainders(0) is the last nonzero remainder, which is the
			' gcd. Anything but 1 means e has no inverse modulo m.
			If IsNotEqualTo(remainders(0), 1UI) Then
				Throw New ArithmeticException(Messages.Resources2.GetString(18966))
			End If
			' One more combination with the latest quotients gives the result.
			Return DirectCast(MultiplyModulo(context, previous(0), Multiply(previous(1), quotients(0))), BigNumber)
		End Function

		Public Sub New()
			InitializeRuntime()
			BVLBriLdipIO8YQSVfo(Me)
		End Sub

		''' <summary>
		''' Calls the BigNumber's own e61NEIuEeZ method on the passed value.
		''' </summary>
		Friend Shared Sub ReleaseNumber(e As Object)
			DirectCast(e, BigNumber).e61NEIuEeZ()
		End Sub

		Friend Shared Function AlwaysTrue() As Boolean
			Return True
		End Function

		Friend Shared Function AlwaysFalse() As Boolean
			Return False
		End Function

		Friend Shared Function BoxUInt(e As UInteger) As Object
			Return CType(e, BigNumber)
		End Function

		Friend Shared Function ComputeModPow(e As Object, m As Object) As ModularResult
			Return ejsNg9SZyT(e, m)
		End Function

		Friend Shared Function BoxInt(e As Integer) As Object
			Return CType(e, BigNumber)
		End Function

		Friend Shared Function ApplyUIntOperation(e As Object, m As UInteger) As Object
			Return eG1Nz51Eep(e, m)
		End Function

		Friend Shared Function ShiftLeft(e As Object, m As Integer) As Object
			' Operands arrive as Object and are cast to BigNumber, so any other type throws
			' InvalidCastException.
			Return DirectCast(e, BigNumber) << m
		End Function

		Friend Shared Function ShiftRight(e As Object, m As Integer) As Object
			Return DirectCast(e, BigNumber) >> m
		End Function

		Friend Shared Function Modulus(e As Object, m As Object) As Object
			Return DirectCast(e, BigNumber) Mod DirectCast(m, BigNumber)
		End Function

		Friend Shared Function IsEqualTo(e As Object, m As UInteger) As Boolean
			Return DirectCast(e, BigNumber) = m
		End Function

		Friend Shared Function ModulusUInt(e As Object, m As UInteger) As UInteger
			Return DirectCast(e, BigNumber) Mod m
		End Function

		Friend Shared Function ReduceUInt(e As Object, m As UInteger) As UInteger
			Return e5ApT4xV7t(e, m)
		End Function

		Friend Shared Function Multiply(e As Object, m As Object) As Object
			Return DirectCast(e, BigNumber) * DirectCast(m, BigNumber)
		End Function

		Friend Shared Function MultiplyModulo(e As Object, m As Object, o As Object) As Object
			' The product is formed by the MontgomeryContext passed first, not by the BigNumber
			' operators.
			Return DirectCast(e, MontgomeryContext).e61NvaVWlo(DirectCast(m, BigNumber), DirectCast(o, BigNumber))
		End Function

		Friend Shared Function CombineArrays(e As Object, m As Object) As Object
			Return enIpyjwmup(e, m)
		End Function

		Friend Shared Function IsNotEqualTo(e As Object, m As UInteger) As Boolean
			Return DirectCast(e, BigNumber) <> m
		End Function

		''' <summary>
		''' Runs Bootstrap.Startup.Cl3AHS7zKueeo, which the constructor calls before anything else.
		''' </summary>
		Friend Shared Sub InitializeRuntime()
			Bootstrap.Startup.Cl3AHS7zKueeo()
		End Sub

	End Class

	Partial Friend Class NetworkInfo

		<DllImport("iphlpapi.dll", EntryPoint:="GetAdaptersInfo", CharSet:=CharSet.Ansi)>
		Public Shared Function GetAdaptersInfo(adapterInfo As IntPtr, ByRef size As Long) As Integer
		End Function

		''' <summary>
		''' Returns an empty string when the native call fails or anything throws, since the Catch
		''' swallows every exception.
		''' </summary>
		Friend Shared Function GetMacAddress() As String
			Dim result As String
			Dim buffer As IntPtr
			Dim status As Integer
			Dim info As AdapterInfoBuffer
			Dim index As Integer

			result = String.Empty
			Try
				' The first buffer holds exactly one AdapterInfoBuffer. GetAdaptersInfo writes the
				' size it needs back into size through the ByRef parameter.
				Dim size As Long = GetNativeSize(ResolveType(GetType(AdapterInfoBuffer).TypeHandle))
				buffer = AllocateUnmanaged(New IntPtr(size))
				status = GetAdaptersInfo(buffer, size)
				' Status 111 is treated as a request to retry: the buffer is grown to the size
				' written back and the call repeated once. Any other nonzero status skips parsing.
				If status = 111 Then
					buffer = ReallocateUnmanaged(buffer, New IntPtr(size))
					status = GetAdaptersInfo(buffer, size)
				End If
				If status = 0 Then
					' Only the first structure in the buffer is read, so at most one adapter's
					' bytes are formatted.
					info = DirectCast(ReadStructure(buffer, ResolveType(GetType(AdapterInfoBuffer).TypeHandle)), AdapterInfoBuffer)
					index = 0
					' info.e4HpinTsDU sets how many Data bytes are used. Each byte is formatted
					' with the same resource format string and appended in order, with no
					' separator added here.
					While index < CLng(info.e4HpinTsDU)
						result = DirectCast(AppendString(result, info.Data(index).ToString(Messages.Resources2.GetString(18992))), String)
						index += 1
					End While
					FreeUnmanaged(buffer)
				Else
					FreeUnmanaged(buffer)
				End If
			Catch
			End Try
			If IsSameString(result, String.Empty) Then
				result = ""
			End If
			Return result
		End Function

		Public Sub New()
			InitializeNetworking()
			XLtXe1LOsl9nP1QuPMi(Me)
		End Sub

		Friend Shared Function ResolveType(e As RuntimeTypeHandle) As Type
			Return Type.GetTypeFromHandle(e)
		End Function

		Friend Shared Function GetNativeSize(e As Type) As Integer
			Return Marshal.SizeOf(e)
		End Function

		Friend Shared Function AllocateUnmanaged(e As IntPtr) As IntPtr
			Return Marshal.AllocHGlobal(e)
		End Function

		Friend Shared Function ReallocateUnmanaged(e As IntPtr, m As IntPtr) As IntPtr
			Return Marshal.ReAllocHGlobal(e, m)
		End Function

		Friend Shared Function ReadStructure(e As IntPtr, m As Type) As Object
			Return Marshal.PtrToStructure(e, m)
		End Function

		Friend Shared Function AppendString(e As Object, m As Object) As Object
			Return String.Concat(DirectCast(e, String), DirectCast(m, String))
		End Function

		Friend Shared Sub FreeUnmanaged(e As IntPtr)
			Marshal.FreeHGlobal(e)
		End Sub

		Friend Shared Function IsSameString(e As Object, m As Object) As Boolean
			Return DirectCast(e, String) = DirectCast(m, String)
		End Function

		Friend Shared Function AlwaysTrueFlag() As Boolean
			Return True
		End Function

		Friend Shared Function AlwaysFalseFlag() As Boolean
			Return False
		End Function

		''' <summary>
		''' Runs the same bootstrap call as the other classes before the constructor's own setup.
		''' </summary>
		Friend Shared Sub InitializeNetworking()
			Bootstrap.Startup.Cl3AHS7zKueeo()
		End Sub

	End Class

	Partial Friend Class DiskSerialReader

		''' <summary>
		''' The storage query below passes this same value as a literal UInteger.
		''' </summary>
		Private Const IoctlStorageQueryProperty As Integer = 2954240
		Private Const IoctlDiskQuery As Integer = 2952208
		Private Const GenericRead As UInteger = 2147483648UI
		Private Const GenericWrite As UInteger = 1073741824UI
		Private Const FileShareRead As Integer = 1
		Private Const FileShareWrite As Integer = 2
		Private Const OpenExisting As Integer = 3
		Private Const InvalidHandleValue As Integer = -1
		Private Const CreateNew As Integer = 1

		<DllImport("kernel32.dll", EntryPoint:="CreateFile")>
		Private Shared Function CreateFile(fileName As String, desiredAccess As UInteger, shareMode As Integer, securityAttributes As IntPtr, creationDisposition As Integer, flagsAndAttributes As Integer, templateFile As IntPtr) As IntPtr
		End Function

		<DllImport("kernel32.dll", EntryPoint:="CloseHandle")>
		Private Shared Function CloseHandle(handle As IntPtr) As Boolean
		End Function

		<DllImport("kernel32.dll", EntryPoint:="DeviceIoControl", SetLastError:=True)>
		Friend Shared Function DeviceIoControl(device As IntPtr, ioControlCode As UInteger, inBuffer As IntPtr, inBufferSize As UInteger, <Out()> outBuffer As IntPtr, outBufferSize As UInteger, ByRef bytesReturned As UInteger, overlapped As IntPtr) As Boolean
		End Function

		''' <summary>
		''' Returns the first non-empty serial found across device indexes 0 to 15, or the resource
		''' string 19066 if none is found or an exception occurs.
		''' </summary>
		Friend Shared Function ReadDiskSerial() As String
			Dim path As String
			Dim handle As IntPtr
			Dim query As RangePair
			Dim querySize As UInteger
			Dim queryBuffer As IntPtr
			Dim outputBuffer As IntPtr
			Dim bytesReturned As UInteger
			Dim descriptor As GlyphMetrics
			Dim address As Long
			Dim serial As String
			Try
				Dim index As Integer = 0
				Dim count As Integer = 16
				index = 0
				While index < count
					' The device path is a resource prefix followed by the decimal index, for
					' example prefix plus "3" on the fourth pass.
					path = DirectCast(ConcatStrings(Messages.Resources2.GetString(19000), index.ToString()), String)
					' Off Win32NT the path built above is not used. A fixed resource path is
					' opened with creation disposition 1 on every pass instead.
					If GetPlatform(GetOSVersion()) <> PlatformID.Win32NT Then
						handle = CreateFile(Messages.Resources2.GetString(19038), 0UI, 0, IntPtr.Zero, 1, 0, IntPtr.Zero)
					Else
						' Share mode 3 combines FileShareRead and FileShareWrite, disposition 3 is
						' OpenExisting, and desired access is 0.
						handle = CreateFile(path, 0UI, 3, IntPtr.Zero, 3, 0, IntPtr.Zero)
					End If
					' A handle value of -1 matches InvalidHandleValue and skips the query for this
					' index.
					If ToInt32(handle) <> -1 Then
						query = New RangePair()
						query.Start = StoragePropertyId.StorageDeviceProperty
						query.End = ContextInfo.PropertyStandardQuery
						' The query struct is sized by its marshalled layout, and that size is
						' passed as the input length to DeviceIoControl.
						querySize = CUInt(GetStructSize(ResolveTypeHandle(GetType(RangePair).TypeHandle)))
						queryBuffer = uXgYgS1n9LT8Q0rmrBl(CInt(querySize))
						uom9gm1QOanjB2LR662(query, queryBuffer, True)
						' The output buffer is a fixed 1024 bytes, and that length is passed to
						' DeviceIoControl as its limit.
						outputBuffer = uXgYgS1n9LT8Q0rmrBl(1024)
						bytesReturned = 0UI
						If DeviceIoControl(handle, 2954240UI, queryBuffer, querySize, outputBuffer, 1024UI, bytesReturned, IntPtr.Zero) Then
							' The start of the output is read as a GlyphMetrics. Its Stride field
							' is used as a byte offset from the buffer start to the serial text.
							descriptor = DirectCast(fTskGm1uUB9cGeixHUp(outputBuffer, ResolveTypeHandle(GetType(GlyphMetrics).TypeHandle)), GlyphMetrics)
							address = outputBuffer.ToInt64()
							serial = String.Empty
							' A zero offset leaves serial empty, so this device is skipped and the
							' loop moves on.
							If descriptor.Stride <> 0UI Then
								serial = DirectCast(askUSU1XaqineIUNhl4(K1rpBy1IAyjwBZThHVp(address + descriptor.Stride)), String)
							End If
							' Both buffers and the handle are released before the early return,
							' matching the cleanup done when the loop continues.
							If serial IsNot Nothing AndAlso iKZAyn164myxSK55Wtk(serial) > 0 Then
								SbW0aB1wVLfRpY5eawM(outputBuffer)
								SbW0aB1wVLfRpY5eawM(queryBuffer)
								CloseHandle(handle)
								Return serial
							End If
						End If
						SbW0aB1wVLfRpY5eawM(outputBuffer)
						SbW0aB1wVLfRpY5eawM(queryBuffer)
					End If
					' The handle is closed on every pass, including passes where the query failed.
					CloseHandle(handle)
					index += 1
				End While
			Catch
			End Try
			Return Messages.Resources2.GetString(19066)
		End Function

		Public Sub New()
			PGybjG1L7gVPdqeGTEX()
			QJUKZB117jrSPiCcCRA(Me)
		End Sub

		Friend Shared Function ConcatStrings(e As Object, m As Object) As Object
			Return String.Concat(DirectCast(e, String), DirectCast(m, String))
		End Function

		Friend Shared Function GetOSVersion() As Object
			Return Environment.OSVersion
		End Function

		Friend Shared Function GetPlatform(e As Object) As PlatformID
			' Expects the object returned by GetOSVersion, an OperatingSystem, and reads its
			' Platform.
			Return DirectCast(e, OperatingSystem).Platform
		End Function

		Friend Shared Function ToInt32(e As IntPtr) As Integer
			Return e.ToInt32()
		End Function

		Friend Shared Function ResolveTypeHandle(e As RuntimeTypeHandle) As Type
			Return Type.GetTypeFromHandle(e)
		End Function

		Friend Shared Function GetStructSize(e As Type) As Integer
			' Returns the marshalled size in bytes, which can differ from the managed size of the
			' same type.
			Return Marshal.SizeOf(e)
		End Function

	End Class

End Class

End Namespace
