' Binds managed callers to C runtime memory routines and to a native library named "Native", which
' supplies hashing, AES modes, HKDF, xxh64 and several buffer routines. Stateful hashes and
' ciphers follow one pattern. The caller allocates a byte array of the size reported by the
' matching ContextSize function, passes it to Init, calls Update any number of times, then calls
' Final. The same array carries all state between calls, so one context must not be shared across
' concurrent streams. The shared constructor hashes a fixed string and asserts the result before
' any member is used. A missing or mismatched native library is therefore reported up front.
' Several public wrappers assert length alignment before forwarding to private imports.
Imports System.Runtime.InteropServices
Imports System.Text

Friend NotInheritable Class NativeCrypto

    ''' <summary>
    ''' Counts are passed as IntPtr so they match size_t width in both 32-bit and 64-bit processes.
    ''' memmove allows the two regions to overlap, whereas memcpy does not.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memmove", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemMove(destination As IntPtr, source As IntPtr, count As IntPtr) As Integer
    End Function

    <DllImport("msvcrt.dll", EntryPoint:="memcpy", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemCopy(destination As IntPtr, source As IntPtr, count As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Private; callers reach it through Compare. memcmp returns a negative, zero or positive value
    ''' by comparing the first count bytes.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function MemCmp(first As IntPtr, second As IntPtr, count As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Byte-array overload of memcmp. The arrays are marshaled instead of raw pointers, so managed
    ''' buffers can be compared without manual pinning.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function MemCmp(<[In], Out> first As Byte(), <[In], Out> second As Byte(), count As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' memset writes count bytes, not count elements, each set to the low byte of value. For
    ''' Integer, Long and Boolean arrays, count must therefore be a byte count. For example, value 1
    ''' over an Integer element gives 16843009, not 1.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSet(buffer As Boolean(), value As Integer, count As Integer) As IntPtr
    End Function

    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSet(buffer As Integer(), value As Integer, count As Integer) As IntPtr
    End Function

    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSet(buffer As Long(), value As Integer, count As Integer) As IntPtr
    End Function

    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSet(buffer As Byte(), value As Integer, count As Integer) As IntPtr
    End Function

    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSet(buffer As IntPtr, value As Integer, count As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Binds the same memset entry as the IntPtr overload, under a separate name.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memset", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function MemSet2(buffer As IntPtr, value As Integer, count As Integer) As IntPtr
    End Function

    <DllImport("Native", EntryPoint:="fl4", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Fl4(data As Byte(), length As Integer) As ULong
    End Function

    ''' <summary>
    ''' Six 64-bit results are returned through ByRef arguments. Fl4Fp is the same shape with an
    ''' explicit starting offset.
    ''' </summary>
    <DllImport("Native", EntryPoint:="fl4f", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Fl4F(data As Byte(), length As Integer, ByRef value0 As ULong, ByRef value1 As ULong, ByRef value2 As ULong, ByRef value3 As ULong, ByRef value4 As ULong, ByRef value5 As ULong)
    End Sub

    <DllImport("Native", EntryPoint:="fl4fp", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Fl4Fp(data As Byte(), offset As Integer, length As Integer, ByRef value0 As ULong, ByRef value1 As ULong, ByRef value2 As ULong, ByRef value3 As ULong, ByRef value4 As ULong, ByRef value5 As ULong)
    End Sub

    ''' <summary>
    ''' Unlike the Cdecl imports, the SHA-256 single-value entries set no CallingConvention, so the
    ''' platform default applies. Each returns one 64-bit value for the bytes from offset over
    ''' length.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA256HiBe")>
    Friend Shared Function Sha256HiBe(data As Byte(), offset As UInteger, length As UInteger) As ULong
    End Function

    <DllImport("Native", EntryPoint:="SHA256HiLe")>
    Friend Shared Function Sha256HiLe(data As Byte(), offset As UInteger, length As UInteger) As ULong
    End Function

    <DllImport("Native", EntryPoint:="SHA256LoBe")>
    Friend Shared Function Sha256LoBe(data As Byte(), offset As UInteger, length As UInteger) As ULong
    End Function

    ''' <summary>
    ''' Delivers two 64-bit words through ByRef arguments rather than one return value.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA256s")>
    Friend Shared Sub Sha256S(data As Byte(), offset As UInteger, length As UInteger, ByRef hash0 As ULong, ByRef hash1 As ULong)
    End Sub

    ''' <summary>
    ''' Private; HashPinned supplies results as the address of a pinned CacheKey array.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA256m")>
    Private Shared Sub Sha256Multi(data As Byte(), offset As UInteger, length As UInteger, count As UInteger, results As IntPtr)
    End Sub

    <DllImport("Native", EntryPoint:="SHA512All")>
    Private Shared Function Sha512All(data As Byte(), offset As UInteger, length As UInteger) As ULong
    End Function

    ''' <summary>
    ''' The size in bytes that the caller must allocate for the context passed to Sha256Init, Update
    ''' and Final.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA256ContextSize", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Sha256ContextSize() As Integer
    End Function

    <DllImport("Native", EntryPoint:="SHA256Init", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Sha256Init(context As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SHA256Update", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Sha256Update(context As Byte(), data As Byte(), offset As UInteger, length As UInteger)
    End Sub

    <DllImport("Native", EntryPoint:="SHA256Final", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Sha256Final(context As Byte(), hash As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SHA512ContextSize", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Sha512ContextSize() As Integer
    End Function

    <DllImport("Native", EntryPoint:="SHA512Init", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Sha512Init(context As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SHA512Update", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Sha512Update(context As Byte(), data As Byte(), offset As UInteger, length As UInteger)
    End Sub

    ''' <summary>
    ''' Returns a single 64-bit word of the final state, chosen by index.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA512Final_ZFS", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Sha512FinalZfs(context As Byte(), index As Integer) As ULong
    End Function

    <DllImport("Native", EntryPoint:="AesContextSize")>
    Friend Shared Function AesContextSize() As Integer
    End Function

    ''' <summary>
    ''' The decrypt flag picks the key schedule direction. Boolean is marshaled with the default
    ''' P/Invoke rules.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesInit")>
    Friend Shared Sub AesInit(context As Byte(), decrypt As Boolean, key As Byte(), keyLength As Integer)
    End Sub

    <DllImport("Native", EntryPoint:="AesGcmContextSize")>
    Friend Shared Function AesGcmContextSize() As Integer
    End Function

    ''' <summary>
    ''' Prepares a GCM context from key, nonce, associated data and tag buffers. AesGcmProcessBytes
    ''' and AesGcmDoFinal then take the same context and key.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesGcmInit")>
    Friend Shared Sub AesGcmInit(context As Byte(), key As Byte(), nonce As Byte(), nonceLength As Integer, associatedData As Byte(), tag As Byte(), tagLength As Integer)
    End Sub

    <DllImport("Native", EntryPoint:="AesGcmProcessBytes")>
    Friend Shared Function AesGcmProcessBytes(context As Byte(), key As Byte(), input As Byte(), inputOffset As Integer, length As Integer, output As Byte(), outputOffset As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="AesGcmDoFinal")>
    Friend Shared Function AesGcmDoFinal(context As Byte(), key As Byte(), output As Byte(), outputOffset As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="AesCcmDecrypt")>
    Friend Shared Function AesCcmDecrypt(key As Byte(), nonce As Byte(), nonceLength As Integer, associatedData As Byte(), input As Byte(), inputLength As Integer, tag As Byte(), tagLength As Integer, output As Byte()) As Integer
    End Function

    ''' <summary>
    ''' Decrypts one sector. The sector number is the XTS tweak, so the same ciphertext decrypts
    ''' differently at different sector numbers.
    ''' </summary>
    <DllImport("Native", EntryPoint:="AesXtsDecryptSector")>
    Friend Shared Sub AesXtsDecryptSector(keyBits As Integer, data As Byte(), offset As Integer, output As Byte(), outputOffset As Integer, key1 As Byte(), key2 As Byte(), sector As ULong)
    End Sub

    ''' <summary>
    ''' HKDF with SHA-512, writing outputLength bytes into output starting at outputOffset.
    ''' </summary>
    <DllImport("Native", EntryPoint:="HkdfSha512GenerateBytes")>
    Friend Shared Function HkdfSha512GenerateBytes(keyMaterial As Byte(), keyMaterialLength As Integer, salt As Byte(), saltLength As Integer, output As Byte(), outputOffset As Integer, outputLength As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="Edonr2_ContextSize")>
    Friend Shared Function Edonr2ContextSize() As Integer
    End Function

    <DllImport("Native", EntryPoint:="Edonr2_Init")>
    Friend Shared Sub Edonr2Init(context As Byte(), salt As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="Edonr2_Update")>
    Friend Shared Sub Edonr2Update(context As Byte(), data As Byte(), offset As Integer, length As Integer)
    End Sub

    ''' <summary>
    ''' Private; reached through Edonr2FinalChecked, which enforces length alignment first.
    ''' </summary>
    <DllImport("Native", EntryPoint:="Edonr2_Final")>
    Private Shared Sub Edonr2Final(context As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
    End Sub

    <DllImport("Native", EntryPoint:="Edonr2")>
    Private Shared Sub Edonr2(salt As Byte(), data As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
    End Sub

    <DllImport("Native", EntryPoint:="SkeinContextSize")>
    Friend Shared Function SkeinContextSize() As Integer
    End Function

    <DllImport("Native", EntryPoint:="SkeinInit")>
    Friend Shared Sub SkeinInit(context As Byte(), salt As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="SkeinUpdate")>
    Friend Shared Sub SkeinUpdate(context As Byte(), data As Byte(), offset As Integer, length As Integer)
    End Sub

    <DllImport("Native", EntryPoint:="SkeinFinal2")>
    Friend Shared Sub SkeinFinal2(context As Byte(), ByRef hash As ULong)
    End Sub

    <DllImport("Native", EntryPoint:="_Skein2")>
    Friend Shared Sub Skein2(salt As Byte(), data As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
    End Sub

    ''' <summary>
    ''' These entries share the caller-owned context pattern: a size query, an init with a salt,
    ''' updates, then a final call returning 64 bits. Unlike the other groups, they take offsets and
    ''' lengths as 64-bit values.
    ''' </summary>
    <DllImport("Native", EntryPoint:="b3_cs")>
    Friend Shared Function B3Cs() As Integer
    End Function

    <DllImport("Native", EntryPoint:="b3_i")>
    Friend Shared Sub B3I(context As Byte(), salt As Byte())
    End Sub

    <DllImport("Native", EntryPoint:="b3_u")>
    Friend Shared Sub B3U(context As Byte(), data As Byte(), offset As ULong, length As ULong)
    End Sub

    <DllImport("Native", EntryPoint:="b3_f")>
    Friend Shared Function B3F(context As Byte()) As ULong
    End Function

    <DllImport("Native", EntryPoint:="b3_all")>
    Friend Shared Function B3All(salt As Byte(), data As Byte(), offset As Long, length As Long) As ULong
    End Function

    <DllImport("Native", EntryPoint:="b3_q")>
    Friend Shared Function B3Q(salt As Byte(), data As Byte(), offset As Long, length As Long, hash As Byte()) As UInteger
    End Function

    ''' <summary>
    ''' Two overloads bind the same entry. One takes the source as a managed array, the other as a
    ''' raw pointer. Both lengths are ByRef, so the native side can report back how much it consumed
    ''' or produced.
    ''' </summary>
    <DllImport("Native", EntryPoint:="dd4", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Dd4(source As Byte(), destination As Byte(), ByRef sourceLength As Integer, ByRef destinationLength As Integer, arg4 As Integer, arg5 As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="dd4", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Dd4(source As IntPtr, destination As Byte(), ByRef sourceLength As Integer, ByRef destinationLength As Integer, arg4 As Integer, arg5 As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="dd32", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Dd32(source As Byte(), sourceOffset As Integer, destination As Byte(), destinationOffset As Integer, length As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="dd3", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Dd3(source As IntPtr, destination As IntPtr, sourceLength As Integer, destinationLength As Integer) As Integer
    End Function

    <DllImport("Native", EntryPoint:="irec", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Irec(source As Byte(), destination As Byte(), offset As Integer, length As Integer, count As Integer)
    End Sub

    <DllImport("Native", EntryPoint:="zerofill", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub Zerofill(buffer As Byte(), offset As Integer, length As Integer)
    End Sub

    ''' <summary>
    ''' Pointer-based, with both lengths ByRef for the same in-and-out reporting.
    ''' </summary>
    <DllImport("Native", EntryPoint:="lods", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Lods(source As IntPtr, ByRef sourceLength As Integer, destination As IntPtr, ByRef destinationLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' The seed is mixed into the hash, so equal data with different seeds gives different results.
    ''' </summary>
    <DllImport("Native", EntryPoint:="xxh64", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Xxh64(data As Byte(), offset As Integer, length As Integer, seed As ULong) As ULong
    End Function

    <DllImport("Native", EntryPoint:="r_x", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub RX(source As Byte(), destination As Byte(), offset As Integer, length As Integer, count As Integer)
    End Sub

    ''' <summary>
    ''' The caller supplies the counts and results arrays for the native routine to fill.
    ''' </summary>
    <DllImport("Native", EntryPoint:="r_e", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub RE(data As Byte(), offset As Integer, length As Integer, counts As Integer(), results As Double())
    End Sub

    ''' <summary>
    ''' Runs once, before the first use of any NativeCrypto member. If the "Native" library cannot
    ''' load here, the type initializer fails and every later use of the class fails with it.
    ''' </summary>
    Shared Sub New()
        Dim data As Byte() = Encoding.ASCII.GetBytes(StringResolver.Lookup(-2108071076))
        ' Hashes the ASCII bytes of the resolved string from offset 0 over its full length.
        Dim actual As ULong = Sha256HiBe(data, 0UI, CUInt(data.Length))
        Dim expected As ULong = 4612709188335558104UL
        ' On mismatch, Trace.Assert reports the expected and actual values through the trace
        ' listeners instead of throwing.
        Trace.Assert(actual = expected, String.Format(StringResolver.Lookup(-2108070929), expected, actual))
    End Sub

    ''' <summary>
    ''' Public entry points over the private memcmp imports. They return its sign-carrying result
    ''' unchanged.
    ''' </summary>
    Friend Shared Function Compare(first As IntPtr, second As IntPtr, count As IntPtr) As Integer
        Return MemCmp(first, second, count)
    End Function

    Friend Shared Function Compare(first As Byte(), second As Byte(), count As IntPtr) As Integer
        Return MemCmp(first, second, count)
    End Function

    ''' <summary>
    ''' Each Fill helper returns memset's result and keeps the same byte-count rule.
    ''' </summary>
    Friend Shared Function FillBools(buffer As Boolean(), value As Integer, count As Integer) As IntPtr
        Return MemSet(buffer, value, count)
    End Function

    Friend Shared Function FillInts(buffer As Integer(), value As Integer, count As Integer) As IntPtr
        Return MemSet(buffer, value, count)
    End Function

    Friend Shared Function FillLongs(buffer As Long(), value As Integer, count As Integer) As IntPtr
        Return MemSet(buffer, value, count)
    End Function

    Friend Shared Function FillBytes(buffer As Byte(), value As Integer, count As Integer) As IntPtr
        Return MemSet(buffer, value, count)
    End Function

    ''' <summary>
    ''' Pinning keeps the garbage collector from moving results while native code writes through the
    ''' raw address. The handle is freed once the native call returns.
    ''' </summary>
    Friend Shared Sub HashPinned(data As Byte(), offset As UInteger, length As UInteger, count As UInteger, results As CacheKey())
        Dim handle As GCHandle = GCHandle.Alloc(results, GCHandleType.Pinned)
        Sha256Multi(data, offset, length, count, handle.AddrOfPinnedObject())
        handle.Free()
    End Sub

    Friend Shared Function Sha512AllChecked(data As Byte(), offset As UInteger, length As UInteger) As ULong
        ' A length And 127 of 0 means a multiple of 128. For example, 256 passes, while 200 fails
        ' because 200 And 127 is 72.
        Trace.Assert((length And 127UL) = 0UL)
        Return Sha512All(data, offset, length)
    End Function

    Friend Shared Sub Sha512UpdateChecked(context As Byte(), data As Byte(), offset As UInteger, length As UInteger)
        ' Same 128-byte rule for streamed updates, with a resolved message on failure.
        Trace.Assert((length And 127UL) = 0UL, StringResolver.Lookup(-2108070947))
        Sha512Update(context, data, offset, length)
    End Sub

    ''' <summary>
    ''' Thin pass-through wrappers that expose the GCM imports under these names.
    ''' </summary>
    Friend Shared Sub AesGcmInitialize(context As Byte(), key As Byte(), nonce As Byte(), nonceLength As Integer, associatedData As Byte(), tag As Byte(), tagLength As Integer)
        AesGcmInit(context, key, nonce, nonceLength, associatedData, tag, tagLength)
    End Sub

    Friend Shared Function AesGcmProcess(context As Byte(), key As Byte(), input As Byte(), inputOffset As Integer, length As Integer, output As Byte(), outputOffset As Integer) As Integer
        Return AesGcmProcessBytes(context, key, input, inputOffset, length, output, outputOffset)
    End Function

    Friend Shared Sub Edonr2FinalChecked(context As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
        ' Edon-R finalization and one-shot hashing both require a length that is a multiple of 128
        ' bytes.
        Trace.Assert((length And 127) = 0)
        Edonr2Final(context, length, hash0, hash1)
    End Sub

    Friend Shared Sub Edonr2Checked(salt As Byte(), data As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
        Trace.Assert((length And 127) = 0)
        Edonr2(salt, data, length, hash0, hash1)
    End Sub

    Friend Shared Sub SkeinUpdateChecked(context As Byte(), data As Byte(), offset As Integer, length As Integer)
        ' And 511 tests for a multiple of 512. For example, 1024 passes, while 1000 fails because
        ' 1000 And 511 is 488.
        Trace.Assert((length And 511) = 0, StringResolver.Lookup(-2108071025))
        SkeinUpdate(context, data, offset, length)
    End Sub

    Friend Shared Sub Skein2Checked(salt As Byte(), data As Byte(), length As Integer, ByRef hash0 As ULong, ByRef hash1 As ULong)
        ' The one-shot Skein call enforces the same 512-byte alignment as SkeinUpdateChecked.
        Trace.Assert((length And 511) = 0, StringResolver.Lookup(-2108071304))
        Skein2(salt, data, length, hash0, hash1)
    End Sub

End Class
