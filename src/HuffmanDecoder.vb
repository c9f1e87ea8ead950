''' <summary>
''' Builds a canonical Huffman decoder from sixteen per-length code counts followed by symbol bytes,
''' and decodes one symbol at a time from a BitReader2. Codes are stored as a binary trie in a flat
''' UShort array, and a shortcut table lets DecodeSymbol resolve short codes without walking the
''' trie. BuildDecoder fills the trie through AddCode, then fills the shortcut table by running
''' DecodeSymbol over every short bit pattern.
''' </summary>
Friend NotInheritable Class HuffmanDecoder

    ''' <summary>
    ''' Slot 0 holds the next free node number; node n occupies indexes n*4+1 to n*4+4, holding the
    ''' child for bit 0, the child for bit 1, the symbol and a leaf flag. The root is node 0 at
    ''' index 1, and BuildDecoder sets slot 0 to 1 so that new nodes start at index 5.
    ''' </summary>
    Friend _codeTable As UShort()
    Friend _fastTable As DecodeEntry(,)
    Private Shared ReadOnly TableSize As Integer = 32768

    Public Sub New()
        _codeTable = New UShort(TableSize - 1) {}
        _fastTable = New DecodeEntry(8, 255) {}
    End Sub

    ''' <summary>
    ''' Walks the low length bits of code from the most significant end, creating missing nodes, and
    ''' marks the final node as a leaf for symbol. Code 2 of length 2 gives bits 1 then 0, so the
    ''' path goes to the root's bit-1 child and then to that node's bit-0 child. bits is scratch
    ''' space cleared on entry.
    ''' </summary>
    Private Shared Sub AddCode(table As UShort(), code As Integer, length As Integer, symbol As Byte, bits As List(Of Integer))
        bits.Clear()
        Dim node As Integer
        Dim i As Integer
        Dim j As Integer
        Dim bit As Integer
        Dim child As Integer
        Dim nextFree As Integer
        Dim newNode As Integer
        For j = 0 To length - 1
            Dim lowBit As Integer = code And 1
            bits.Add(lowBit)
            code >>= 1
        Next
        bits.Reverse()
        node = 1
        For i = 0 To bits.Count - 1
            bit = bits(i)
            child = table(node + bit)
            If child = 0 Then
                nextFree = table(0)
                newNode = nextFree * 4 + 1
                table(0) = CUShort(nextFree + 1)
                table(node + bit) = CUShort(newNode)
                node = newNode
            Else
                node = child
            End If
        Next
        table(node + 2) = symbol
        table(node + 3) = 1
    End Sub

    ''' <summary>
    ''' Signals every failure by setting failed and returning 0: no decoder, a failed bit read, a
    ''' missing trie child, no leaf within 16 bits, or an index out of range.
    ''' </summary>
    Friend Shared Function DecodeSymbol(decoder As HuffmanDecoder, reader As BitReader2, ByRef failed As Boolean) As Byte
        Dim symbol As Byte
        Try
            If decoder Is Nothing Then
                failed = True
                Return 0
            End If
            Dim entry As DecodeEntry
            If decoder._fastTable IsNot Nothing Then
                entry = decoder._fastTable(reader.BitCount, CInt(reader.BitBuffer))
                If entry.IsValid Then
                    reader.SkipBits(entry.Length, failed)
                    Return CByte(entry.Value)
                End If
            End If
            Dim node As Integer = 1
            Dim depth As Integer = 1
            Do
                Dim bit As Integer = CInt(reader.ReadBit(failed))
                If failed Then
                    failed = True
                    Return 0
                End If
                Dim child As Integer = decoder._codeTable(node + bit)
                If child = 0 Then
                    failed = True
                    Return 0
                End If
                node = child
                If decoder._codeTable(node + 3) <> 0 Then
                    Return CByte(decoder._codeTable(node + 2))
                End If
                depth += 1
            Loop While depth <= 16
            failed = True
            symbol = 0
        Catch ex As IndexOutOfRangeException
            failed = True
            symbol = 0
        End Try
        Return symbol
    End Function

    Friend Shared Function BuildDecoder(data As Byte(), ByRef position As Integer) As HuffmanDecoder
        Dim decoder As New HuffmanDecoder()
        decoder._codeTable(0) = 1
        Dim shift As Integer
        Dim reader As ByteBitReader
        Dim i As Integer
        Dim length As Integer
        Dim code As Integer
        Dim total As Integer
        Dim codeLength As Integer
        Dim symbolIndex As Integer
        Dim counts As Byte() = New Byte(16) {}
        For i = 0 To 15
            counts(i + 1) = data(position + i)
        Next
        position += 16
        total = 0
        For length = 1 To 16
            total += counts(length)
        Next
        Dim index As Integer
        Dim k As Integer
        Dim lengths As Integer() = New Integer(total - 1) {}
        index = 0
        Dim probe As Byte()
        Dim table As DecodeEntry(,)
        Dim failed As Boolean
        For length = 1 To 16
            For k = 0 To counts(length) - 1
                lengths(index) = length
                index += 1
            Next
        Next
        ' Canonical assignment: each code is the previous one plus one, shifted left once per step
        ' up in length, so three length-2 symbols and one length-3 symbol get 00, 01, 10 and 110.
        code = 0
        codeLength = 1
        Dim bits As New List(Of Integer)(16)
        For symbolIndex = 0 To total - 1
            While lengths(symbolIndex) > codeLength
                code <<= 1
                codeLength += 1
            End While
            AddCode(decoder._codeTable, code, codeLength, data(position), bits)
            position += 1
            code += 1
        Next
        probe = New Byte(3) {}
        reader = ByteBitReader.Pool.Rent()
        Try
            ' The table is detached so that DecodeSymbol, which accepts a Nothing table, walks
            ' only the trie while entries are being computed; it is reattached once all of them
            ' are filled.
            table = decoder._fastTable
            decoder._fastTable = Nothing
            For shift = 0 To 7
                failed = False
                Dim width As Integer = 8 - shift
                For value As Integer = 0 To (1 << width) - 1
                    probe(0) = CByte(value)
                    reader.Load(probe)
                    reader.SkipBits(shift, failed)
                    failed = False
                    Dim symbol As Integer = DecodeSymbol(decoder, reader, failed)
                    ' Only codes that finish within the probe byte are stored; for example, shift
                    ' 3 with the reader at bit 5 stores a length of 2 in row 5.
                    If Not failed AndAlso reader.GetBitPosition() <= 8L Then
                        Dim consumed As Integer = CInt(reader.GetBitPosition() - shift)
                        table(8 - shift, value).IsValid = True
                        table(8 - shift, value).Value = symbol
                        table(8 - shift, value).Length = consumed
                    End If
                Next
            Next
            decoder._fastTable = table
        Finally
            ByteBitReader.Pool.[Return](reader)
        End Try
        Return decoder
    End Function

    Friend Structure DecodeEntry
        Friend Length As Integer
        Friend Value As Integer
        Friend IsValid As Boolean
    End Structure
End Class
