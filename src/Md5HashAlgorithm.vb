' Computes MD5 digests through native routines. A 256-byte managed buffer holds the running
' context, and MD5Init, MD5Update and MD5Final change it in place. OnBegin, OnWrite and OnFinish
' forward to those routines, and OnFinish stores the 128-bit digest as two 64-bit halves in the
' inherited _valueLow and _valueHigh. MD5Calc hashes one byte range in a single call. The shared
' constructor checks both paths against fixed expected digests.
Imports System.Runtime.InteropServices

Friend NotInheritable Class Md5HashAlgorithm
    Inherits StreamingHashBase

    ''' <summary>
    ''' Opaque to managed code; only the native routines read and write its contents.
    ''' </summary>
    Private state As Byte()

    <DllImport("Native.dll", EntryPoint:="MD5Init", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub MD5Init(state As Byte())
    End Sub

    <DllImport("Native.dll", EntryPoint:="MD5Update", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub MD5Update(state As Byte(), data As Byte(), offset As Long, size As Long)
    End Sub

    <DllImport("Native.dll", EntryPoint:="MD5Final", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub MD5Final(state As Byte(), ByRef result1 As ULong, ByRef result2 As ULong)
    End Sub

    <DllImport("Native.dll", EntryPoint:="MD5Calc", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub MD5Calc(data As Byte(), offset As Long, size As Long, ByRef result1 As ULong, ByRef result2 As ULong)
    End Sub

    Public Sub New()
        state = New Byte(255) {}
    End Sub

    ''' <summary>
    ''' Self-test run once before first use. Empty input, two fixed strings, split writes and offset
    ''' writes must give the same digests through the streaming path and through MD5Calc, or
    ''' Trace.Assert reports the mismatch.
    ''' </summary>
    Shared Sub New()
        Dim md5 As Md5HashAlgorithm
        Dim data1 As Byte()
        Dim data2 As Byte()
        Dim data3 As Byte()
        Dim data4 As Byte()
        Dim cloned As Byte()
        Dim r_1_1 As ULong
        Dim r_1_2 As ULong
        data1 = New Byte() {}
        md5 = New Md5HashAlgorithm()
        md5.Begin()
        md5.Write(data1)
        md5.Finish()
        md5.GetHashParts(r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 338333539836370388UL)
        Diagnostics.Trace.Assert(r_1_2 = 9098107892288553193UL)
        data2 = System.Text.Encoding.ASCII.GetBytes(StringResolver.Lookup(-2108066450))
        ' The length checks confirm that the looked-up strings encode to the expected number of
        ' ASCII bytes before their digests are compared.
        Diagnostics.Trace.Assert(data2.Length = 43)
        md5.Begin()
        md5.Write(data2)
        md5.Finish()
        md5.GetHashParts(r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 9418763188557385886UL)
        Diagnostics.Trace.Assert(r_1_2 = 15427542602800289899UL)
        data3 = System.Text.Encoding.ASCII.GetBytes(StringResolver.Lookup(-2108066472))
        Diagnostics.Trace.Assert(data3.Length = 44)
        md5.Begin()
        md5.Write(data3)
        md5.Finish()
        md5.GetHashParts(r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 2088492172365650404UL)
        Diagnostics.Trace.Assert(r_1_2 = 15045157324253522080UL)
        MD5Calc(New Byte() {}, 0, 0, r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 338333539836370388UL)
        Diagnostics.Trace.Assert(r_1_2 = 9098107892288553193UL)
        MD5Calc(data2, 0, data2.Length, r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 9418763188557385886UL)
        Diagnostics.Trace.Assert(r_1_2 = 15427542602800289899UL)
        MD5Calc(data3, 0, data3.Length, r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 2088492172365650404UL)
        Diagnostics.Trace.Assert(r_1_2 = 15045157324253522080UL)
        md5.Begin()
        ' Writing 10 bytes and then the remaining 34 must match the single write above, so the
        ' native state has to carry partial blocks between calls.
        md5.Write(data3, 0, 10)
        md5.Write(data3, 10, data3.Length - 10)
        md5.Finish()
        md5.GetHashParts(r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 2088492172365650404UL)
        Diagnostics.Trace.Assert(r_1_2 = 15045157324253522080UL)
        ' Ten copies of a looked-up string, asserted to total 100 bytes, cross the 64-byte MD5
        ' block size, so a multi-block input is tested.
        data4 = System.Text.Encoding.ASCII.GetBytes(String.Join(String.Empty, Enumerable.Repeat(StringResolver.Lookup(-2108089731), 10)))
        Diagnostics.Trace.Assert(data4.Length = 10 * 10)
        md5.Begin()
        md5.Write(data4)
        md5.Finish()
        md5.GetHashParts(r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 222757226802055290UL)
        Diagnostics.Trace.Assert(r_1_2 = 8115866591096795877UL)
        MD5Calc(data4, 0, data4.Length, r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 222757226802055290UL)
        Diagnostics.Trace.Assert(r_1_2 = 8115866591096795877UL)
        cloned = System.Text.Encoding.ASCII.GetBytes(StringResolver.Lookup(-2108066549) & String.Join(String.Empty, Enumerable.Repeat(StringResolver.Lookup(-2108089731), 10)))
        Diagnostics.Trace.Assert(cloned.Length = 1 + 10 * 10)
        md5.Begin()
        ' Starting at offset 1 skips the one-byte prefix, so the digest must equal that of the 100
        ' bytes above; this checks that offsets are honoured.
        md5.Write(cloned, 1, 10 * 10)
        md5.Finish()
        md5.GetHashParts(r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 222757226802055290UL)
        Diagnostics.Trace.Assert(r_1_2 = 8115866591096795877UL)
        MD5Calc(cloned, 1, 10 * 10, r_1_1, r_1_2)
        Diagnostics.Trace.Assert(r_1_1 = 222757226802055290UL)
        Diagnostics.Trace.Assert(r_1_2 = 8115866591096795877UL)
    End Sub

    Protected Overrides Sub OnCopyFrom(prototype As StreamingHashBase)
        ' Copies the full native context, so a clone can continue hashing from the prototype's
        ' current position.
        Array.Copy(DirectCast(prototype, Md5HashAlgorithm).state, state, 256)
    End Sub

    Protected Overrides Sub OnBegin()
        MD5Init(state)
    End Sub

    Protected Overrides Sub OnWrite(data As Byte(), offset As Long, size As Long)
        MD5Update(state, data, offset, size)
    End Sub

    Protected Overrides Sub OnFinish()
        ' Writes the two digest halves directly into the base class's value fields through ByRef.
        MD5Final(state, _valueLow, _valueHigh)
    End Sub

End Class
