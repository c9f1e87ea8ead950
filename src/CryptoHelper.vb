' Provides a SymmetricAlgorithm that splits one combined key among several block ciphers and
' encrypts a buffer in segments, plus a byte container held inside a SecureString. CascadeCipher
' sorts its ciphers from largest to smallest block size, puts each into raw ECB with no padding,
' and passes them with the key and IV to a CascadeTransform. The transform builds one ECB
' transform per cipher from consecutive key slices on first use, then does CBC-style chaining
' itself: the largest cipher covers the longest prefix that fills its blocks, and each smaller
' cipher continues on the rest with the chaining value carried over. SecureByteBuffer stores each
' byte as a shifted character and unpacks one character per read.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Friend NotInheritable Class CascadeCipher
    Inherits SymmetricAlgorithm
    Private ReadOnly _algorithms() As SymmetricAlgorithm
    Private ReadOnly _firstBlockSize As Integer

    Public Sub New(ParamArray algorithms() As SymmetricAlgorithm)
        ' Only the array is copied, so sorting does not reorder the caller's array; the algorithm
        ' objects are shared, and the Mode and Padding changes below affect them for the caller
        ' too.
        algorithms = CType(algorithms.Clone(), SymmetricAlgorithm())
        ' Sorts in descending block size, so index 0 holds the largest block and the last index
        ' holds the smallest; the key layout and segment order both depend on this.
        Array.Sort(algorithms, Function(x, y) y.BlockSize.CompareTo(x.BlockSize))
        _algorithms = algorithms

        Dim totalKeySize As Integer = 0, index As Integer = 0
        Do While (index < algorithms.Length)
            Dim algorithm As SymmetricAlgorithm = algorithms(index)

            ' The combined key is every cipher's key laid end to end in sorted order, so its size
            ' in bits is the sum of their key sizes.
            totalKeySize += algorithm.KeySize
            algorithm.Mode = CipherMode.ECB
            algorithm.Padding = PaddingMode.None
            index += 1
        Loop

        ' The reported block size is the smallest one, because the last segment is processed in
        ' blocks of that size.
        BlockSizeValue = algorithms(algorithms.Length - 1).BlockSize
        LegalBlockSizesValue = {New KeySizes(BlockSizeValue, BlockSizeValue, 0)}
        KeySizeValue = totalKeySize
        LegalKeySizesValue = {New KeySizes(totalKeySize, totalKeySize, 0)}

        ' The IV must match the largest block, since chaining starts with the first and largest
        ' cipher.
        _firstBlockSize = algorithms(0).BlockSize

        Me.Mode = CipherMode.ECB
        Me.Padding = PaddingMode.None
    End Sub

    Public Function GetFirstBlockSize() As Integer
        Return _firstBlockSize
    End Function

    Public Overrides Property IV As Byte()
        Get
            Return MyBase.IV
        End Get
        Set(value As Byte())
            ' Stores a copy, so later changes to the caller's array do not alter the IV held here.
            Me.IVValue = CType(value.Clone(), Byte())
        End Set
    End Property

    Public Overrides Function CreateDecryptor(rgbKey() As Byte, rgbIV() As Byte) As ICryptoTransform
        Return CreateTransform(rgbKey, rgbIV, False)
    End Function

    Public Overrides Function CreateEncryptor(rgbKey() As Byte, rgbIV() As Byte) As ICryptoTransform
        Return CreateTransform(rgbKey, rgbIV, True)
    End Function

    Private Function CreateTransform(rgbKey() As Byte, rgbIV() As Byte, encrypting As Boolean) As ICryptoTransform

        ' Rejects any key whose bit length differs from the summed key size, so the slicing in
        ' EnsureTransforms never runs past the end of the key.
        If (rgbKey.Length * 8 <> Me.KeySize) Then
            Throw New ArgumentException(StringResolver.Lookup(-2108080494), StringResolver.Lookup(-2108083862))
        End If

        If (rgbIV.Length * 8 <> GetFirstBlockSize()) Then
            Throw New ArgumentException(StringResolver.Lookup(-2108083843), StringResolver.Lookup(-2108083884))
        End If

        Return New CascadeTransform(_algorithms, rgbKey, rgbIV, encrypting)
    End Function

    Public Overrides Sub GenerateIV()
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub GenerateKey()
        Throw New NotSupportedException()
    End Sub

    Private NotInheritable Class CascadeTransform
        Implements ICryptoTransform, IDisposable
        Private ReadOnly _key() As Byte
        Private ReadOnly _iv() As Byte
        Private ReadOnly _algorithms() As SymmetricAlgorithm
        Private _transforms() As ICryptoTransform
        Private ReadOnly _encrypting As Boolean
        Private ReadOnly _blockSize As Integer

        Public Sub New(algorithms() As SymmetricAlgorithm, key() As Byte, iv As Byte(), encrypting As Boolean)
            ' Key and IV arrays are kept by reference and read when the transforms are first
            ' built.
            _key = key
            _iv = iv
            _algorithms = algorithms
            _encrypting = encrypting
            ' Block sizes are in bits, so dividing by 8 gives bytes for the smallest cipher.
            _blockSize = algorithms(algorithms.Length - 1).BlockSize \ 8
        End Sub

        Public ReadOnly Property InputBlockSize As Integer Implements ICryptoTransform.InputBlockSize
            Get
                Return _blockSize
            End Get
        End Property

        Public ReadOnly Property OutputBlockSize As Integer Implements ICryptoTransform.OutputBlockSize
            Get
                Return _blockSize
            End Get
        End Property

        Public ReadOnly Property CanTransformMultipleBlocks As Boolean Implements ICryptoTransform.CanTransformMultipleBlocks
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Each TransformBlock call restarts chaining from the stored IV, so no state carries
        ''' between calls and the instance can be reused.
        ''' </summary>
        Public ReadOnly Property CanReuseTransform As Boolean Implements ICryptoTransform.CanReuseTransform
            Get
                Return True
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim ar As ICryptoTransform() = _transforms
            If (ar IsNot Nothing) Then

                For Each cryptoTransform As ICryptoTransform In ar
                    If (cryptoTransform IsNot Nothing) Then
                        cryptoTransform.Dispose()
                    End If
                Next

                ' Clearing the array makes the next TransformBlock call build fresh transforms
                ' through EnsureTransforms.
                _transforms = Nothing
            End If
        End Sub

        Private Sub EnsureTransforms()
            Dim i As Integer

            Dim currIV As Integer
            Dim algo As SymmetricAlgorithm
            Dim keySize As Integer
            Dim key() As Byte
            Dim ar As SymmetricAlgorithm() = _algorithms
            Dim ana As Integer = ar.Length

            ' Builds the per-cipher transforms only once and keeps them until Dispose.
            If (_transforms Is Nothing) Then
                Dim ct = New ICryptoTransform(ana - 1) {}
                currIV = 0

                For i = 0 To ana - 1
                    algo = ar(i)
                    keySize = algo.KeySize \ 8
                    key = New Byte(keySize - 1) {}
                    ' Takes each cipher's key from the running offset in the combined key; for
                    ' example, key sizes of 256 and 128 bits use bytes 0 to 31, then 32 to 47.
                    Buffer.BlockCopy(_key, currIV, key, 0, keySize)
                    currIV += keySize
                    ' A zero-filled IV of the cipher's block length is passed only to satisfy the
                    ' API; in ECB mode it is ignored, and chaining is done by hand in
                    ' EncryptBlocks and DecryptBlocks.
                    Dim [IV] = New Byte(algo.BlockSize \ 8 - 1) {}

                    Dim transform = If(_encrypting, algo.CreateEncryptor(key, [IV]), algo.CreateDecryptor(key, [IV]))
                    ct(i) = transform
                Next

                _transforms = ct
            End If
        End Sub

        Public Function TransformFinalBlock(inputBuffer() As Byte, inputOffset As Integer, inputCount As Integer) As Byte() Implements ICryptoTransform.TransformFinalBlock
            ' The output is the same length as the input, because no padding is added or removed.
            Dim by = New Byte(inputCount - 1) {}
            TransformBlock(inputBuffer, inputOffset, inputCount, by, 0)
            Return by
        End Function

        Public Function TransformBlock(inputBuffer() As Byte, inputOffset As Integer, inputCount As Integer, outputBuffer() As Byte, outputOffset As Integer) As Integer Implements ICryptoTransform.TransformBlock
            ' Copies the input to the output first and then transforms it in place there, so the
            ' input buffer is left unchanged.
            Buffer.BlockCopy(inputBuffer, inputOffset, outputBuffer, outputOffset, inputCount)
            EnsureTransforms()

            If (_encrypting) Then
                EncryptBlocks(outputBuffer, outputOffset, inputCount)
            Else
                DecryptBlocks(outputBuffer, outputOffset, inputCount)
            End If

            Return inputCount
        End Function

        Private Sub EncryptBlocks(buffer() As Byte, offset As Integer, count As Integer)

            ' Load initial IV into current IV
            Dim currIV = New Byte(Me._iv.Length - 1) {}
            System.Buffer.BlockCopy(Me._iv, 0, currIV, 0, currIV.Length)

            Dim currLen As Integer = 0, len As Integer
            For Each transform In _transforms
                len = transform.InputBlockSize
                ' Masking with Not (len - 1) rounds the remaining length down to a whole number of
                ' blocks when len is a power of two; with count 40 and 16-byte blocks, the first
                ' cipher covers 32 bytes and an 8-byte cipher then covers the last 8.
                Dim alen As Integer = count - currLen And Not (len - 1), lim As Integer = currLen + alen
                Dim i As Integer = currLen

                Do While (i < lim)
                    Dim x As Integer = i + offset
                    ' CBC step: the plaintext block is XORed with the previous ciphertext, or with
                    ' the IV for the first block, before the ECB encryption.
                    XorBytes(buffer, x, currIV, 0, len)
                    transform.TransformBlock(buffer, x, len, buffer, x)
                    ' Only the first len bytes of currIV are replaced, so a smaller cipher in the
                    ' next segment chains from the last ciphertext block of the previous segment.
                    System.Buffer.BlockCopy(buffer, x, currIV, 0, len)
                    i += len
                Loop

                currLen = lim
                ' Stops once every byte is covered; any tail shorter than the last cipher's block
                ' is left as copied, without encryption.
                If (lim = count) Then
                    Exit For
                End If
            Next

        End Sub

        Private Sub DecryptBlocks(buffer() As Byte, offset As Integer, count As Integer)

            ' Load initial IV into current IV
            Dim currIV = New Byte(Me._iv.Length - 1) {}
            System.Buffer.BlockCopy(Me._iv, 0, currIV, 0, currIV.Length)

            Dim currLen As Integer, len As Integer, endOffset As Integer, i As Integer
            Dim nextIV = New Byte(currIV.Length - 1) {}
            currLen = 0

            For Each transform In _transforms

                len = transform.InputBlockSize
                Dim alen As Integer = count - currLen And Not (len - 1)
                endOffset = currLen + alen
                i = currLen
                Do While (i < endOffset)
                    Dim x As Integer = i + offset

                    ' The ciphertext block is saved before in-place decryption overwrites it,
                    ' because it becomes the chaining value for the next block.
                    System.Buffer.BlockCopy(buffer, x, nextIV, 0, len)
                    transform.TransformBlock(buffer, x, len, buffer, x)
                    ' Undoes the XOR applied during encryption by using the previous ciphertext
                    ' block, or the IV for the first block.
                    XorBytes(buffer, x, currIV, 0, len)
                    System.Buffer.BlockCopy(nextIV, 0, currIV, 0, len)
                    i += len

                Loop

                currLen = endOffset
                ' The segment boundaries must match those in EncryptBlocks, so both use the same
                ' rounding and the same stopping rule.
                If (endOffset = count) Then Exit For

            Next

        End Sub

        Private Shared Sub XorBytes(target() As Byte, targetOffset As Integer, source As Byte(), sourceOffset As Integer, length As Integer)
            Dim i As Integer = 0
            Do While (i < length)
                target(targetOffset + i) = target(targetOffset + i) Xor source(sourceOffset + i)
                i += 1
            Loop
        End Sub
    End Class

End Class

Friend MustInherit Class ByteProvider
    ''' <summary>
    ''' Abstract source that hands out one byte per call.
    ''' </summary>
    Public MustOverride Function NextByte() As Byte
End Class

Friend NotInheritable Class SecureByteBuffer
    Inherits ByteListBase
    Implements IDisposable

    ''' <summary>
    ''' Holds one character per stored byte, so its Length is the byte count.
    ''' </summary>
    Private _secureString As New Security.SecureString

    Public Function GetCount() As Integer
        Return _secureString.Length
    End Function

    Public Function CreateEmpty() As ByteListBase
        Return New SecureByteBuffer
    End Function

    Public Sub GetAt(index As Integer, ByRef value As Byte)
        If index < 0 OrElse index >= GetCount() Then
            Throw New ArgumentOutOfRangeException()
        End If
        Dim ptr = IntPtr.Zero
        Dim spChar As Char = ChrW(0)
        Try
            ' Copies the whole string into unmanaged memory so one UTF-16 unit can be read at
            ' offset index * 2; the copy is zeroed and freed in the Finally block.
            ptr = Marshal.SecureStringToGlobalAllocUnicode(_secureString)
            spChar = ChrW(Marshal.ReadInt16(ptr, index * 2))
            value = Decode(spChar, index)
        Finally
            SecureMemory.dko(spChar)
            If (ptr <> IntPtr.Zero) Then
                Marshal.ZeroFreeGlobalAllocUnicode(ptr)
            End If
        End Try
    End Sub

    Public Sub SetAt(index As Integer, ByRef value As Byte)
        Dim len = _secureString.Length
        While True
            ' Pads with encoded zero bytes until the index is reached; for example, with length 2,
            ' SetAt(4, 7) appends zeros at positions 2 and 3, then appends the character for 7 at
            ' position 4.
            If len > index Then
                _secureString.SetAt(index, Encode(value, index))
                Return
            End If
            If len = index Then
                _secureString.AppendChar(Encode(value, len))
                Return
            End If
            _secureString.AppendChar(Encode(0, len))
            len += 1
        End While
    End Sub

    Private Shared Function Encode(value As Byte, position As Integer) As Char
        ' Shifts by one, so byte values 0 to 255 become characters 1 to 256.
        Return ChrW(value + 1)
    End Function

    Private Shared Function Decode(value As Char, position As Integer) As Byte
        ' Reverses the shift, and the mask keeps the result within a byte.
        Return CByte((AscW(value) - 1) And &HFF)
    End Function

    Public Sub Clear()
        _secureString.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _secureString.Dispose()
        ' After disposal the field is Nothing, so other members can no longer use the buffer.
        _secureString = Nothing
    End Sub
End Class
