' Provides a seekable stream over a Win32 file handle that turns all-zero writes into zeroed
' ranges of a sparse file instead of writing the bytes. Initialize must run before any stream is
' created, because OpenFile indexes the access table it fills. The stream tracks its own position,
' the logical file size and the end of the last real write. Close uses the last two to extend the
' file over a trailing zeroed range, then restores file times and closes the handle. StringHasher2
' computes a 32-bit FNV-1a hash of a string.
Imports sysio = System.IO

Friend Module FileIo
	Private accessRights() As UInteger = Nothing
	Friend Initialized As Boolean = False

	''' <summary>
	''' The desired access for each FileAccess value: Read, Write, ReadWrite.
	''' </summary>
	Friend Sub Initialize()
		' Indexed by the FileAccess value, which starts at 1 for Read, so slot 0 only fills the
		' gap. Read selects the second entry, and ReadWrite, value 3, selects the combined one.
		accessRights = New UInteger() {0UI, &H80000000UI, &H40000000UI, &HC0000000UI}
		Initialized = True
	End Sub

	Friend NotInheritable Class NativeFileStream
		Inherits sysio.Stream

		Private fileHandle As IntPtr
		Private currentPosition As Long
		Private creationTime As Long = 0
		Private lastWriteTime As Long = 0
		Private lastAccessTime As Long = 0
		Private openMode As sysio.FileMode
		Private closed As Boolean = False
		Private zeroData As NativeMethods3.Overlapped = Nothing
		''' <summary>
		''' The zeroData fields are copied into this pinned block before each zero-range call, so
		''' the native side reads from a fixed address. The handle is freed in Close, or in the
		''' constructor when opening fails.
		''' </summary>
		Private pinnedHandle As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(zeroData, Runtime.InteropServices.GCHandleType.Pinned)
		Private pinnedAddress As IntPtr = pinnedHandle.AddrOfPinnedObject()
		''' <summary>
		''' fileSize is the furthest byte any Write has reached, zeroed ranges included, while
		''' writeHighwater counts only bytes written with WriteFile.
		''' </summary>
		Private fileSize As Long = 0
		Private writeHighwater As Long = 0
		Private isSparse As Boolean = False

		Public Sub New(path As String, mode As sysio.FileMode, access As sysio.FileAccess)

			MyBase.New

			Try
				OpenFile(path, mode, access)
			Catch
				' Close never runs for a stream whose constructor threw, so the pinned block is
				' released here.
				pinnedHandle.Free()
				Throw
			End Try
		End Sub

		Public Sub New(path As String, mode As sysio.FileMode, access As sysio.FileAccess, creation As DateTime, lastWrite As DateTime)

			MyBase.New

			Try
				creationTime = creation.ToFileTime()
			Catch ex As Exception
				' ToFileTime throws for a date it cannot express as a file time, so such a date
				' falls back to the current time.
				creationTime = DateTime.Now.ToFileTime()
			End Try

			Try
				lastWriteTime = lastWrite.ToFileTime()
			Catch ex As Exception
				lastWriteTime = DateTime.Now.ToFileTime()
			End Try

			Try
				OpenFile(path, mode, access)
			Catch
				pinnedHandle.Free()
				Throw
			End Try
		End Sub

		Public Overrides Sub Close()
			Trace.Assert(Not closed, StringResolver.Lookup(-2108078408))

			closed = True

			' Zeroed ranges move the position without writing, so when the last real write ended
			' before fileSize the file is extended to fileSize. For example, 100 written bytes
			' followed by 50 zero bytes leave writeHighwater at 100 and fileSize at 150, so the
			' end of file is set at 150.
			If isSparse = True Then
				If writeHighwater < fileSize Then
					Me.Seek(fileSize, sysio.SeekOrigin.Begin)
					NativeMethods3.SetEndOfFile(fileHandle)
				End If
			End If
			' File times are applied only to files opened with FileMode.Create, and lastAccessTime
			' stays 0 in this class.
			If openMode = sysio.FileMode.Create Then
				NativeMethods3.SetFileTime(fileHandle, creationTime, lastAccessTime, lastWriteTime)
			End If
			NativeMethods3.CloseHandle(fileHandle)
			pinnedHandle.Free()
		End Sub

		Public Overrides ReadOnly Property CanRead() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property CanSeek() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property CanWrite() As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' The True argument makes any use of Length a compile-time error.
		''' </summary>
		<Obsolete("Before using Length, rework it to use FileSize and WriteHighwater instead of calling Seek()", True)>
		Public Overrides ReadOnly Property Length() As Long
			Get
				Dim savedPosition = currentPosition
				Dim endPosition As Long = Me.Seek(0, sysio.SeekOrigin.End)
				Me.Seek(savedPosition, sysio.SeekOrigin.Begin)
				Return endPosition
			End Get
		End Property

		Public Overrides Property Position() As Long
			Get
				Return currentPosition
			End Get
			Set(ByVal Value As Long)
				Me.Seek(Value, sysio.SeekOrigin.Begin)
			End Set
		End Property

		''' <summary>
		''' Writes go straight to the handle, so there is nothing buffered to flush.
		''' </summary>
		Public Overrides Sub Flush()
		End Sub

		Public Overrides Sub SetLength(value As Long)
			Throw New NotSupportedException()
		End Sub

		Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)

			' fileSize grows before the write is tried, and also when the bytes end up as a zeroed
			' range.
			fileSize = Math.Max(fileSize, Me.currentPosition + count)

			Dim h As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(buffer, Runtime.InteropServices.GCHandleType.Pinned)

			Dim source As IntPtr = IntPtr.Add(h.AddrOfPinnedObject(), offset)
			Dim written As UInteger = 0

			Try
				Dim start As Long = offset
				Dim size As Long = count
				Dim allZero As Boolean = False

				Trace.Assert(start + size <= buffer.Length)
				' Tests whether the whole range is zero. An empty range counts as zero, and a
				' nonzero first byte ends the test at once. Otherwise the range is compared with
				' itself shifted by one byte. If Compare reports no difference, each byte equals
				' the next, and with the first byte zero all bytes are zero; for 0,0,0,0 the spans
				' 0..2 and 1..3 match.
				If size = 0 Then
					allZero = True
				ElseIf buffer(CInt(start)) <> 0 Then
					allZero = False
				ElseIf size = 1 Then
					allZero = True
				Else
					Dim compareHandle As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(buffer, Runtime.InteropServices.GCHandleType.Pinned)
					Dim baseAddress As IntPtr = compareHandle.AddrOfPinnedObject()
					Dim first As IntPtr = New IntPtr(baseAddress.ToInt64() + start)
					Dim following As IntPtr = New IntPtr(first.ToInt64() + 1L)
					Dim span As IntPtr = New IntPtr(size - 1L)
					Dim difference As Integer = NativeCrypto.Compare(first, following, span)
					compareHandle.Free()
					allZero = difference = 0
				End If

				If allZero Then

					' The first control call is made on the first all-zero write of a stream,
					' after which isSparse stays True.
					If Me.isSparse = False Then
						Dim bytesReturned = 0
						NativeMethods3.DeviceIoControl(Me.fileHandle,
													   590020,
													   IntPtr.Zero,
													   0,
													   IntPtr.Zero,
													   0,
													   bytesReturned,
													   Nothing)

						Me.isSparse = True
					End If

					' The zeroed range runs from the current position to that position plus count,
					' so 4096 zero bytes written at position 4096 give 4096 and 8192.
					Me.zeroData.FileOffset = Me.currentPosition
					Me.zeroData.BeyondFinalZero = Me.currentPosition + count
					Runtime.InteropServices.Marshal.StructureToPtr(Me.zeroData, Me.pinnedAddress, False)
					Dim zeroedBytes = 0

					' On success the file pointer is moved past the range and the position
					' advances without writing, leaving writeHighwater unchanged for Close to
					' handle. On failure control falls through to a normal WriteFile.
					If NativeMethods3.DeviceIoControl(Me.fileHandle,
						622792,
						Me.pinnedAddress,
						CUInt(Runtime.InteropServices.Marshal.SizeOf(GetType(NativeMethods3.Overlapped))),
						IntPtr.Zero,
						0,
						zeroedBytes,
						Nothing) Then
						Dim newPosition As ULong = 0
						NativeMethods3.SetFilePointerEx(Me.fileHandle,
							Me.currentPosition + count,
							newPosition,
							0UI)
						Me.currentPosition += count
						Return
					End If
				End If

				' A short write counts as a failure, and the exception message ends with the Win32
				' error code.
				If NativeMethods3.WriteFile(Me.fileHandle,
										   source,
										   CUInt(count),
										   written,
										   IntPtr.Zero) = False OrElse written <> count Then
					Throw New Helpers.DataException(StringResolver.Lookup(-2108049055) & Runtime.InteropServices.Marshal.GetLastWin32Error())

				Else
					Me.writeHighwater = Math.Max(Me.currentPosition + count, Me.writeHighwater)
					Me.currentPosition += count
				End If

			Finally
				h.Free()
			End Try
		End Sub

		Public Overrides Function Seek(offset As Long, origin As sysio.SeekOrigin) As Long

			' A seek that would not move the pointer returns the cached position without a native
			' call.
			If offset = Me.currentPosition AndAlso origin = sysio.SeekOrigin.Begin Then
				Return Me.currentPosition
			End If

			If offset = 0 AndAlso origin = sysio.SeekOrigin.Current Then
				Return Me.currentPosition
			End If

			Dim newPosition As Long = 0
			Dim method As UInteger = 0
			' Begin, Current and End map to move methods 0, 1 and 2. The new absolute position
			' comes back in newPosition and becomes currentPosition.
			Select Case origin
				Case sysio.SeekOrigin.Begin
					method = &H0
				Case sysio.SeekOrigin.Current
					method = &H1
				Case sysio.SeekOrigin.End
					method = &H2
				Case Else
					Throw New ArgumentException()
			End Select

			Trace.Assert(newPosition >= 0, StringResolver.Lookup(-2108049081))

			NativeMethods3.SetFilePointerEx(fileHandle, offset, newPosition, method)

			Me.currentPosition = newPosition
			Return newPosition
		End Function

		Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer

			Dim u As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(buffer, Runtime.InteropServices.GCHandleType.Pinned)

			Dim target As IntPtr = IntPtr.Add(u.AddrOfPinnedObject(), offset)

			Try
				Dim d As UInteger = 0
				' Getting fewer bytes than count, as at the end of the file, raises an exception
				' instead of returning a short read, so callers must not read past the end.
				If NativeMethods3.ReadFile(fileHandle,
										   target,
										   count,
										   d,
										   IntPtr.Zero) = False _
					OrElse d <> count Then
					Throw New Helpers.DataException(StringResolver.Lookup(-2108049111) & Runtime.InteropServices.Marshal.GetLastWin32Error())
				End If
				currentPosition += d
				Return d
			Finally
				u.Free()
			End Try
		End Function

		Private Sub OpenFile(path As String, mode As sysio.FileMode, access As sysio.FileAccess)

			openMode = mode

			Dim disposition As NativeMethods3.CreationDisposition
			Select Case mode
				Case sysio.FileMode.Create
					disposition = NativeMethods3.CreationDisposition.CreateAlways
				Case sysio.FileMode.OpenOrCreate
					disposition = NativeMethods3.CreationDisposition.OpenAlways
				Case sysio.FileMode.Open
					disposition = NativeMethods3.CreationDisposition.OpenExisting
				Case Else
					Throw New NotImplementedException()
			End Select

			' Only Create, OpenOrCreate and Open are mapped. The access rights come from the table
			' filled by Initialize, and a fixed prefix is put in front of the path.
			fileHandle = NativeMethods3.CreateFile(StringResolver.Lookup(-2108049143) & path,
										   accessRights(CInt(access)),
										   3UI,
										   IntPtr.Zero,
										   CUInt(disposition),
										   0UI,
										   IntPtr.Zero)

			' A failed open is logged with the path and the Win32 error before the exception is
			' thrown.
			If fileHandle = NativeMethods3.InvalidHandleValue Then
				Dim lastError As Integer = Runtime.InteropServices.Marshal.GetLastWin32Error()

				TraceLog.WriteToFile(StringResolver.Lookup(-2108049124),
									 path,
									 lastError,
									 Nothing,
									 Nothing,
									 Nothing,
									 Nothing,
									 Nothing,
									 Nothing,
									 Nothing,
									 Nothing)
				Throw New Helpers.DataException(StringResolver.Lookup(-2108048948) & lastError)
			End If

			' A created file starts empty, while an opened one reports its current size.
			' writeHighwater starts equal to that size, so existing content counts as written.
			If mode = sysio.FileMode.Create Then
				fileSize = 0
			ElseIf mode = sysio.FileMode.Open Then
				NativeMethods3.GetFileSizeEx(fileHandle, fileSize)

			ElseIf mode = sysio.FileMode.OpenOrCreate Then
				NativeMethods3.GetFileSizeEx(fileHandle, fileSize)

			Else
				Throw New Helpers.EngineException()
			End If

			writeHighwater = fileSize
		End Sub
	End Class
End Module

Friend NotInheritable Class StringHasher2

	''' <summary>
	''' Returns 0 for Nothing. Each UTF-16 code unit is XORed into the hash and multiplied by the
	''' FNV prime, and the product is masked to 32 bits inside a ULong so no overflow occurs. An
	''' empty string returns the offset basis 2166136261.
	''' </summary>
	Friend Shared Function Hash(text As String) As UInteger
		If text IsNot Nothing Then

			Hash = 2166136261UI

			Dim c As Integer = 0
			Do While c < text.Length
				Hash = CUInt((CULng(CUInt(AscW(text(c))) Xor Hash) * 16777619UL) And &HFFFFFFFFUL)
				c += 1
			Loop
		End If
	End Function
End Class
