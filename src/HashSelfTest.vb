' Runs a one-time SHA-256 self-test when the module is initialized, and defines the hasher types
' that test uses. HasherBase owns a 1024-byte state buffer and a result array. ManagedHasher fills
' them through NativeCrypto calls. Calls must go Update, then FinishHash, then GetHash, because
' GetHash asserts that a result exists.
Imports System.Security.Cryptography
Imports System.Text

Partial Friend Module HashSelfTest
  ''' <summary>
  ''' A Sub New in a Module is its shared constructor, so both assertions run once, before the
  ''' module is first used.
  ''' </summary>
  Sub New()
    Dim source As Byte() = Encoding.ASCII.GetBytes(StringResolver.Lookup(-2108071076))
    Dim expectedHash As String = StringResolver.Lookup(-2108058163)

    ' Compares the 64-bit value that Sha256HiBe returns for the whole source with a fixed
    ' constant.
    System.Diagnostics.Trace.Assert(
        NativeCrypto.Sha256HiBe(source, 0UI, CUInt(source.Length)) = 4612709188335558104UL,
        StringResolver.Lookup(-2108058510))

    Dim hasher As New ManagedHasher()

    hasher.Update(source, 0, source.Length)
    hasher.FinishHash()

    ' A looked-up separator is stripped from both hex strings, but only the computed one is
    ' lowercased, so the expected text must already be lowercase.
    System.Diagnostics.Trace.Assert(
        BitConverter.ToString(hasher.GetHash()).
        Replace(StringResolver.Lookup(-2108088672), String.Empty).
        ToLower() =
        expectedHash.Replace(StringResolver.Lookup(-2108088672), String.Empty),
        StringResolver.Lookup(-2108058120))
  End Sub

  Public MustInherit Class HasherBase
    Friend ReadOnly Buffer As Byte()

    Protected Algorithm As HashAlgorithm = Nothing
    Public Hash As Byte() = New Byte(-1) {}

    Friend Sub New()
      ' Buffer is assigned before ResetState because that overridable call runs the derived
      ' override, which initializes state inside Buffer, before any derived constructor body.
      Buffer = New Byte(1023) {}
      ResetState()
    End Sub

    Friend Sub Update(source As Byte(), index As Integer, length As Integer)
      ProcessBlock(source, index, length)
    End Sub

    Public Function GetHash() As Byte()
      System.Diagnostics.Trace.Assert(Hash.Length > 0)
      Return Hash
    End Function

#Region "State Methods"
    Protected MustOverride Sub ResetState()
    Protected MustOverride Sub ProcessBlock(source As Byte(),
      index As Integer,
      length As Integer)

    Friend MustOverride Sub FinishHash()
#End Region

#Region "Type Resolution Members"
    Friend MustOverride Function GetAlgorithmName() As String
    Friend MustOverride Function GetAlgorithmKind() As HashKind
#End Region
  End Class

  Public NotInheritable Class ManagedHasher
    Inherits HasherBase

    Friend Overrides Function GetAlgorithmKind() As HashKind
      Return HashKind.Sha256
    End Function

    Friend Overrides Function GetAlgorithmName() As String
      Return StringResolver.Lookup(-2108058120)
    End Function

#Region "State Methods"
    Protected Overrides Sub ResetState()
      NativeCrypto.Sha256Init(Buffer)
    End Sub

    Protected Overrides Sub ProcessBlock(source As Byte(),
      index As Integer,
      length As Integer)

      NativeCrypto.Sha256Update(Buffer, source, CUInt(index), CUInt(length))
    End Sub

    Friend Overrides Sub FinishHash()
      ' The 32-byte result array is allocated only once. Sha256Final then writes into the array
      ' that GetHash returns, which is this same Hash array.
      If Hash.Length <> 32 Then Hash = New Byte(31) {}
      NativeCrypto.Sha256Final(Buffer, GetHash())
    End Sub
#End Region
  End Class
End Module
