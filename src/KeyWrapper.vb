' Wraps byte arrays with AES in ECB mode over 64-bit blocks. The shared constructor runs
' self-tests before first use: it wraps known hex vectors, compares the results, unwraps them, and
' then round-trips a 4096-byte array. Wrap makes six passes that encrypt the register joined with
' each block and XOR a step counter into the register. Unwrap runs those steps in reverse and
' checks that the register returns to the initial value. KeyWrapBlock does the 8-byte splitting,
' joining and XOR.
Imports System.Security.Cryptography

'AES key wrap (RFC 3394) with the default initial value.
Friend NotInheritable Class KeyWrapper
    'Instance variables
    Private _initialValue As Byte() = {166, 166, 166, 166, 166, 166, 166, 166}
    ''' <summary>
    ''' Used as the AES key for every block encryption and decryption.
    ''' </summary>
    Private _key As Byte()

    'Constructors
    Public Sub New(ByVal key As Byte())
        ValidateKey(key)
        _key = key
    End Sub

    'Class initialization (self-tests)
    Shared Sub New()
        ' Each RunSelfTest wraps a hex key and plain value, compares the result to expected hex,
        ' and then checks that unwrapping gives the plain value back.
        RunSelfTest(StringResolver.Lookup(-2108066541), StringResolver.Lookup(-2108066310), StringResolver.Lookup(-2108066399))
        RunSelfTest(StringResolver.Lookup(-2108066408), StringResolver.Lookup(-2108066310), StringResolver.Lookup(-2108066729))
        RunSelfTest(StringResolver.Lookup(-2108066802), StringResolver.Lookup(-2108066310), StringResolver.Lookup(-2108066603))
        RunSelfTest(StringResolver.Lookup(-2108066408), StringResolver.Lookup(-2108066676), StringResolver.Lookup(-2108065925))
        RunSelfTest(StringResolver.Lookup(-2108066802), StringResolver.Lookup(-2108066676), StringResolver.Lookup(-2108066046))
        RunSelfTest(StringResolver.Lookup(-2108066802), StringResolver.Lookup(-2108065847), StringResolver.Lookup(-2108065904))

        Dim key As Byte() = Helpers.ParseHexString(StringResolver.Lookup(-2108066802))

        'General test: build array 0..4095, wrap, unwrap, compare.
        Dim testArray(0 To 4096 - 1) As Byte
        Dim i As Integer
        ' Fills 4096 bytes, which is 512 blocks, with the repeating values 0 to 255.
        For i = 0 To testArray.Length - 1
            testArray(i) = CByte(i And 255)
        Next i

        Dim wrapper As New KeyWrapper(key)

        Dim wrapped As Byte() = wrapper.Wrap(testArray)
        Dim unwrapped As Byte() = wrapper.Unwrap(wrapped)

        For i = 0 To testArray.Length - 1
            Trace.Assert(testArray(i) = unwrapped(i))
        Next i
    End Sub

    'Methods
    Public Function Wrap(ByVal plain As Byte()) As Byte()
        ' Input must be non-null, at least 16 bytes long and a multiple of 8, so there are always
        ' at least two blocks.
        ValidateInput(plain, StringResolver.Lookup(-2108066257))

        Dim position As Long
        Dim register As KeyWrapBlock = New KeyWrapBlock(_initialValue)
        Dim j As Long

        'Split into 64-bit blocks
        Dim blocks() As KeyWrapBlock = KeyWrapBlock.Split(plain)

        Dim count As Long = blocks.Length
        Dim round As Long

        'Six rounds over all blocks
        For round = 0 To 6 - 1
            For position = 0 To count - 1
                ' t counts steps from 1. With two blocks, pass 0 uses t = 1 and 2, and pass 5 uses
                ' t = 11 and 12.
                Dim t As Long = count * round + position + 1

                'Encrypt register and block with AES
                Dim halves As KeyWrapBlock() = EncryptBlock(register.JoinWith(blocks(position)))

                ' The high 8 bytes of the encrypted pair become the register, and the low 8 bytes
                ' replace the block.
                register = HighBlock(halves)
                blocks(position) = LowBlock(halves)

                ' t is XORed into the register read as a big-endian 64-bit integer.
                register = register Xor t
            Next
        Next round

        'Move values to result array
        Dim result(0 To count) As KeyWrapBlock

        ' The register goes first, so the output is one block longer: 16 bytes in gives 24 bytes
        ' out.
        result(0) = register
        For j = 1 To count
            result(j) = blocks(j - 1)
        Next j

        'Return result array
        Return KeyWrapBlock.Join(result)
    End Function

    Public Function Unwrap(ByVal wrapped As Byte()) As Byte()
        ' A 16-byte input passes validation here and leaves one data block.
        ValidateInput(wrapped, StringResolver.Lookup(-2108066241))

        Dim position As Long
        Dim register As KeyWrapBlock
        Dim blocks() As KeyWrapBlock
        Dim j As Integer

        'Split into 64-bit blocks
        Dim values() As KeyWrapBlock = KeyWrapBlock.Split(wrapped)

        register = values(0)
        ' The upper bound is values.Length - 2, which leaves room for every block except the
        ' register.
        blocks = New KeyWrapBlock(values.Length - 1 - 1) {}

        Dim round As Long
        Dim count As Long
        Dim halves As KeyWrapBlock()

        For j = 1 To values.Length - 1
            blocks(j - 1) = values(j)
        Next j

        count = blocks.Length

        ' t runs from 6 × count down to 1, and it is XORed in before each decryption. This undoes
        ' Wrap's steps in reverse order.
        For round = 6 - 1 To 0 Step -1
            For position = count - 1 To 0 Step -1
                Dim t As Long = count * round + position + 1
                register = register Xor t

                'Decrypt register and block with AES
                halves = DecryptBlock(register.JoinWith(blocks(position)))

                register = HighBlock(halves)
                blocks(position) = LowBlock(halves)
            Next position
        Next round

        'Compare result to expected value. Integrity check.
        If Not BytesEqual(_initialValue, register.GetBytes()) Then
            ' A register that differs from the initial value means the key or the data does not
            ' match, and no data is returned.
            Throw New CryptographicException(StringResolver.Lookup(-2108066296))
        End If

        Return KeyWrapBlock.Join(blocks)
    End Function

    'Static methods
    Public Shared Function Wrap(ByVal key As Byte(), ByVal plain As Byte()) As Byte()
        Dim wrapper As KeyWrapper = New KeyWrapper(key)
        Return wrapper.Wrap(plain)
    End Function

    Public Shared Function Unwrap(ByVal key As Byte(), ByVal wrapped As Byte()) As Byte()
        Dim wrapper As KeyWrapper = New KeyWrapper(key)
        Return wrapper.Unwrap(wrapped)
    End Function

    'Private implementation
    Private Shared Sub ValidateKey(ByVal key As Byte())
        'Checks key size
        If key Is Nothing Then Throw New ArgumentNullException(StringResolver.Lookup(-2108066074))

        ' Accepts only 16-, 24- or 32-byte keys.
        If key.Length <> 128 \ 8 AndAlso key.Length <> 192 \ 8 AndAlso key.Length <> 256 \ 8 Then
            Throw New ArgumentOutOfRangeException(StringResolver.Lookup(-2108066071))
        End If
    End Sub

    Private Shared Sub ValidateInput(ByVal buffer As Byte(), ByVal paramName As String)
        If buffer Is Nothing Then
            Throw New ArgumentNullException(paramName)
        End If

        If buffer.Length < 128 \ 8 Then
            Throw New ArgumentOutOfRangeException(paramName)
        End If

        ' Whole 8-byte blocks are required.
        If (buffer.Length Mod (64 \ 8)) <> 0 Then
            Throw New ArgumentException(StringResolver.Lookup(-2108066052))
        End If
    End Sub

    'Encrypts one 128-bit block and splits the result into two 64-bit blocks.
    Private Function EncryptBlock(ByVal value As Byte()) As KeyWrapBlock()
        ' A new RijndaelManaged is built for each block. Its default 128-bit block size, ECB mode
        ' and no padding turn 16 bytes in into exactly 16 bytes out.
        Dim aes As New RijndaelManaged
        aes.Padding = PaddingMode.None
        aes.Mode = CipherMode.ECB
        aes.Key = _key

        If value Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2108066097))
        End If
        ' BlockSize / 8 is a Double (16.0), and the length is compared against it.
        If value.Length <> aes.BlockSize / 8 Then
            Throw New ArgumentOutOfRangeException(StringResolver.Lookup(-2108066094))
        End If

        Dim returnValue(0 To aes.BlockSize / 8 - 1) As Byte

        Using ms As New System.IO.MemoryStream(value)
            Using crypto As ICryptoTransform = aes.CreateEncryptor()
                ' In Read mode the stream pulls the plaintext block through the encryptor.
                Using cs As CryptoStream = New CryptoStream(ms, crypto, CryptoStreamMode.Read)
                    cs.Read(returnValue, 0, aes.BlockSize / 8)
                End Using
            End Using
        End Using

        Return KeyWrapBlock.Split(returnValue)
    End Function

    'Decrypts one 128-bit block and splits the result into two 64-bit blocks.
    Private Function DecryptBlock(ByVal value As Byte()) As KeyWrapBlock()
        Dim aes As New RijndaelManaged
        aes.Padding = PaddingMode.None
        aes.Mode = CipherMode.ECB
        aes.Key = _key

        If value Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2108066139))
        End If
        If value.Length <> aes.BlockSize / 8 Then
            Throw New ArgumentOutOfRangeException(StringResolver.Lookup(-2108066136))
        End If

        Dim returnValue As Byte()
        Using ms As System.IO.MemoryStream = New System.IO.MemoryStream()
            Using crypto As ICryptoTransform = aes.CreateDecryptor()
                ' The decrypted bytes are collected in ms and read back with ToArray.
                Using cs As CryptoStream = New CryptoStream(ms, crypto, CryptoStreamMode.Write)
                    cs.Write(value, 0, aes.BlockSize / 8)
                    returnValue = ms.ToArray()
                End Using
            End Using
        End Using

        Return KeyWrapBlock.Split(returnValue)
    End Function

    ''' <summary>
    ''' The first block of a split pair holds bytes 0–7, and the second holds bytes 8–15.
    ''' </summary>
    Private Shared Function HighBlock(ByVal array As KeyWrapBlock()) As KeyWrapBlock
        Return array(0)
    End Function

    Private Shared Function LowBlock(ByVal array As KeyWrapBlock()) As KeyWrapBlock
        Return array(1)
    End Function

    'Byte-wise comparison
    Private Shared Function BytesEqual(ByVal a1 As Byte(), ByVal a2 As Byte()) As Boolean
        ' Arrays of different lengths are unequal, and the check returns at the first differing
        ' byte.
        If a1.Length <> a2.Length Then Return False

        For i = 0 To a1.Length - 1
            If a1(i) <> a2(i) Then Return False
        Next

        Return True
    End Function

    Private Shared Sub RunSelfTest(ByVal key As String, ByVal plainValue As String, ByVal expected As String)
        Dim i As Integer
        Dim plain As Byte(), wrapped As Byte()
        Dim keyBytes As Byte() = Helpers.ParseHexString(key)

        plain = Helpers.ParseHexString(plainValue)
        Dim wrapper As New KeyWrapper(keyBytes)
        wrapped = wrapper.Wrap(plain)

        ' The wrapped bytes are turned into hex text, every occurrence of the looked-up string is
        ' removed, and the result is compared to expected without regard to case.
        Trace.Assert(BitConverter.ToString(wrapped).Replace(StringResolver.Lookup(-2108088672), String.Empty).ToUpperInvariant() = expected.ToUpperInvariant())

        Dim unwrapped As Byte() = wrapper.Unwrap(wrapped)

        ' Only the first plain.Length bytes are compared.
        For i = 0 To plain.Length - 1
            Trace.Assert(plain(i) = unwrapped(i))
        Next i
    End Sub

    'Helper class: one 64-bit block
    Friend NotInheritable Class KeyWrapBlock
        'Fields
        Private _bytes As Byte()

        'Constructors
        Friend Sub New(ByVal value As Byte(), ByVal offset As Integer)
            ' KeyWrapBlock holds exactly 8 bytes, copied from value starting at offset; Array.Copy
            ' throws if fewer than 8 remain.
            ReDim _bytes(0 To 7)
            Array.Copy(value, offset, _bytes, 0, 64 \ 8)
        End Sub

        Friend Sub New(ByVal value As Byte())
            ReDim _bytes(0 To 7)
            Array.Copy(value, 0, _bytes, 0, 64 \ 8)
        End Sub

        ''' <summary>
        ''' Returns the internal array itself, so changes made through it change the block. Xor
        ''' relies on this to reverse bytes in place.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Return _bytes
        End Function

        Public Overrides Function ToString() As String
            Return BitConverter.ToString(_bytes)
        End Function

        'Concatenate two 64-bit blocks into one 128-bit byte array
        Public Function JoinWith(ByVal value As KeyWrapBlock) As Byte()
            ' This block fills bytes 0–7 and the given block fills bytes 8–15.
            Dim returnValue As Byte() = New Byte(0 To 16 - 1) {}
            _bytes.CopyTo(returnValue, 0)
            value.GetBytes().CopyTo(returnValue, 8)
            Return returnValue
        End Function

        'Split into array of 64-bit values
        Public Shared Function Split(ByVal value As Byte()) As KeyWrapBlock()
            ' The length must be a multiple of 8; 24 bytes give three blocks.
            Trace.Assert((value.Length And &H7) = 0)

            Dim result(0 To value.Length \ 8 - 1) As KeyWrapBlock

            For i = 0 To value.Length - 1 Step 64 \ 8
                result(i \ 8) = New KeyWrapBlock(value, i)
            Next

            Return result
        End Function

        Public Shared Function Join(ByVal value As KeyWrapBlock()) As Byte()
            ' The inverse of Split: block i goes to bytes i × 8 through i × 8 + 7.
            Dim result(0 To value.Length * 8 - 1) As Byte

            For i = 0 To value.Length - 1
                value(i).GetBytes().CopyTo(result, i * 8)
            Next

            Return result
        End Function

        Public Shared Operator Xor(ByVal value1 As KeyWrapBlock, ByVal value2 As Long) As KeyWrapBlock
            Return [Xor](value1, value2)
        End Operator

        ''' <summary>
        ''' Works on a copy, so value1 is unchanged. The copy is reversed, read as a little-endian
        ''' Int64, XORed, written back and reversed again. XOR with 1 therefore flips the lowest bit
        ''' of byte 7.
        ''' </summary>
        Public Shared Function [Xor](ByVal value1 As KeyWrapBlock, ByVal value2 As Long) As KeyWrapBlock
            'The block holds a big-endian value; BitConverter reads little-endian.
            Dim temp As KeyWrapBlock = New KeyWrapBlock(value1.GetBytes(), 0)

            'Reverse array
            ReverseBytes(temp.GetBytes())

            'Convert to 64bit Integer
            Dim number As Long = BitConverter.ToInt64(temp.GetBytes(), 0)

            'Convert to Byte array, store in result
            Dim result As KeyWrapBlock = New KeyWrapBlock(BitConverter.GetBytes(number Xor value2))

            'Reverse array
            ReverseBytes(result.GetBytes())

            Return result
        End Function

        ''' <summary>
        ''' Reverses in place; the middle byte of an odd-length array stays where it is.
        ''' </summary>
        Friend Shared Sub ReverseBytes(ByVal a1 As Byte())
            For i = 0 To a1.Length \ 2 - 1
                Dim temp As Byte = a1(i)
                a1(i) = a1(a1.Length - 1 - i)
                a1(a1.Length - 1 - i) = temp
            Next
        End Sub
    End Class
End Class
