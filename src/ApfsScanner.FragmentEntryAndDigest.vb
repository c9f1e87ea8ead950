Partial Friend NotInheritable Class ApfsScanner
   Inherits AnalysisBase
   Implements IScanner

   Friend NotInheritable Class FragmentIndexEntry
      Inherits CacheEntryBase

      Friend device As ULong
      Friend inode As ULong
      Friend kind As FileKind
      Friend size As Int64
      Friend mode As TimeConversion.UnixFileMode
      Friend accessTime As Int64
      Friend modifyTime As Int64
      Friend changeTime As Int64
      Friend cachedHash As CacheKey

      ''' <summary>
      ''' The hash is computed once and then kept, so later changes to the fields do not alter it.
      ''' CacheKey.Empty means "not yet computed".
      ''' </summary>
      Public Function ComputeHash() As CacheKey
         If cachedHash <> CacheKey.Empty Then
            ComputeHash = cachedHash
         Else
            Dim ms As ByteBuffer = ByteBuffer.Cached.Value
            ' The pooled buffer is shared, so it must be emptied first, or bytes left from an
            ' earlier use would enter the hash.
            ms.Clear()
            With ms
               ' This field order defines the key, and reordering it changes every hash.
               .AppendUInt64(device)
               .AppendUInt64(inode)
               .AppendUInt64(CULng(kind))
               .AppendInt64(size)
               ' mode must fit in 16 bits for CUShort, and only those bits are hashed.
               .AppendInt64(CUShort(mode))
               .AppendInt64(accessTime)
               .AppendInt64(modifyTime)
               .AppendInt64(changeTime)
            End With
            cachedHash = ms.ToCacheKey()
            ComputeHash = cachedHash
         End If
      End Function

      Friend ReadOnly Property IsRegularFile As Boolean
         Get
            Return (mode And CType(&HF000, TimeConversion.UnixFileMode)) = TimeConversion.UnixFileMode.S_IFREG
         End Get
      End Property

      Friend ReadOnly Property IsDirectory As Boolean
         Get
            Return (mode And CType(&HF000, TimeConversion.UnixFileMode)) = TimeConversion.UnixFileMode.S_IFDIR
         End Get
      End Property

      Public Overrides Function ToString() As String
         Dim nme As String = "Node"
         ' If both type tests succeed, or neither does, the label stays "Node".
         If IsRegularFile Xor IsDirectory Then
            If IsRegularFile Then
               nme = "File"
            Else
               nme = "Directory"
            End If
         End If

         ToString = String.Format("MK index {0}, {1}, name '""{2}""', activeChainNode {3:X}", device, inode, nme, kind, size)
      End Function

      ''' <summary>
      ''' Writes a fixed 64-byte record of eight little-endian 8-byte values, in the order
      ''' Deserialize reads them. The cached hash is not written.
      ''' </summary>
      Friend Sub Serialize()
         ' Scratch is reused for every field, so each value must be written out before the next
         ' one is packed.
         PutUInt64(BinaryIo.Buffer, 0, device)
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
         PutUInt64(BinaryIo.Buffer, 0, inode)
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
         PutUInt64(BinaryIo.Buffer, 0, CULng(kind))
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
         PutInt64(BinaryIo.Buffer, 0, size)
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
         PutUInt64(BinaryIo.Buffer, 0, CUShort(mode))
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
         PutInt64(BinaryIo.Buffer, 0, accessTime)
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
         PutInt64(BinaryIo.Buffer, 0, modifyTime)
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
         PutInt64(BinaryIo.Buffer, 0, changeTime)
         BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
      End Sub

      Friend Shared Function Deserialize() As FragmentIndexEntry
         Dim token As New FragmentIndexEntry
         With token
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            .device = GetUInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            .inode = GetUInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            .kind = CType(GetUInt64(BinaryIo.Buffer, 0), FileKind)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            ' BitConverter uses host byte order, so this matches PutInt64 only on a little-endian
            ' host.
            .size = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            .mode = CType(CUShort(GetUInt64(BinaryIo.Buffer, 0)), TimeConversion.UnixFileMode)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            .accessTime = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            .modifyTime = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            .changeTime = BitConverter.ToInt64(BinaryIo.Buffer, 0)
         End With
         Return token
      End Function

      ' Little-endian packing of 64-bit values.
      Private Shared Sub PutUInt64(ByVal buffer() As Byte, ByVal offset As Integer, ByVal value As ULong)
         For i As Integer = 0 To 7
            buffer(offset + i) = CByte((value >> (8 * i)) And 255UL)
         Next
      End Sub

      Private Shared Sub PutInt64(ByVal buffer() As Byte, ByVal offset As Integer, ByVal value As Long)
         For i As Integer = 0 To 7
            ' The shift keeps the sign, and the mask keeps one byte, so -1 packs as eight 0xFF
            ' bytes.
            buffer(offset + i) = CByte((value >> (8 * i)) And 255L)
         Next
      End Sub

      Private Shared Function GetUInt64(ByVal buffer() As Byte, ByVal offset As Integer) As ULong
         Dim value As ULong = 0
         For i As Integer = 0 To 7
            ' Byte i supplies bits 8*i to 8*i+7, so bytes 01 02 00 00 00 00 00 00 give 0x0201.
            value = value Or (CULng(buffer(offset + i)) << (8 * i))
         Next
         Return value
      End Function

   End Class

   Friend NotInheritable Class FileDigest
      Inherits CacheEntryBase

      Friend code As ULong
      Friend key(15) As Byte
      Friend revision As ULong
      ''' <summary>
      ''' Starts empty so payload.Length is valid before assignment, while extra may stay Nothing.
      ''' </summary>
      Friend payload() As Byte = New Byte() {}
      Friend extra() As Byte
      Friend header(NativeCrypto.AesContextSize() - 1) As Byte
      Friend footer(NativeCrypto.AesContextSize() - 1) As Byte
      Friend counter As Long = 0L
      Friend nonce(15) As Byte
      Friend checksum As UInt32
      Friend flags As Int16

      Public Overrides Function ToString() As String
         Dim strMdMk As String = BitConverter.ToString(nonce)
         Dim strMdPar As String = BitConverter.ToString(payload)
         Dim strMdCont As String = "<Not Available>"
         If extra IsNot Nothing Then strMdCont = BitConverter.ToString(extra)
         Return String.Format("mdsk/mk v.{0}, chunk at offset {1}, {2} bytes, MD5 for this is: {3}, MD5 for parent {4}, MD5 for content '{5}'", code, revision, payload.Length, strMdMk, strMdPar, strMdCont)
      End Function

      ''' <summary>
      ''' Orders by key bytes alone, and the first differing byte decides. A result of 0 does not
      ''' mean IsSameAs is true. other must not be Nothing and must hold at least 16 key bytes.
      ''' </summary>
      Public Function CompareTo(ByVal other As FileDigest) As Integer

         For i As Integer = 0 To key.Length - 1
            Dim ir As Integer = key(i).CompareTo(other.key(i))
            If ir = 0 Then Continue For

            Return ir
         Next

         Return 0
      End Function

      Friend Function IsSameAs(ByVal other As FileDigest) As Boolean
         ' When both have extra, only extra decides equality and the other fields are ignored.
         If (extra Is Nothing) <> (other.extra Is Nothing) Then Return False
         If extra IsNot Nothing Then
            If extra.Length <> other.extra.Length Then
               Return False
            End If

            For i As Integer = 0 To extra.Length - 1
               If extra(i) <> other.extra(i) Then
                  Return False
               End If
            Next
            Return True
         Else
            ' header and footer take no part in this comparison.
            If code <> other.code Then Return False
            For i As Integer = 0 To key.Length - 1
               If key(i) <> other.key(i) Then Return False
            Next

            If revision <> other.revision Then Return False
            If payload.Length <> other.payload.Length Then Return False
            For i As Integer = 0 To payload.Length - 1
               If payload(i) <> other.payload(i) Then Return False
            Next

            If counter <> other.counter Then Return False
            For i As Integer = 0 To nonce.Length - 1
               If nonce(i) <> other.nonce(i) Then Return False
            Next

            If checksum <> other.checksum Then Return False
            If flags <> other.flags Then Return False
            Return True
         End If
      End Function
   End Class

End Class
