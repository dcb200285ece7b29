''' <summary>
''' Expected values from the published DES vector ("Now is t" under 0123456789ABCDEF) and openssl.
''' </summary>
Public Class CryptTests

    ''' <summary>
    ''' The 8-byte key of the DES vector.
    ''' </summary>
    Private Shared ReadOnly Key As Byte() = {&H1, &H23, &H45, &H67, &H89, &HAB, &HCD, &HEF}

    <Fact>
    Public Sub HCDES_EncryptsOneBlock()
        ' Encrypts one 8-byte block.
        Assert.Equal("3FA40E8A984D4815", Hex(New Crypt().HCDES(Key, Text.Encoding.ASCII.GetBytes("Now is t"))))
    End Sub

    <Theory>
    <InlineData("Now is the time ", "0B2E73F88DC5856A")>
    <InlineData("Now is the ", "E62EA606181E42AF")>
    Public Sub MAC_CBC_ChainsBlocksAndFillsTheLastWithZeros(ByVal Data As String, ByVal Mac As String)
        ' "Now is the " is 11 bytes and is padded with zeros to 16, giving two chained blocks.
        Assert.Equal(Mac, Hex(New Crypt().MAC_CBC(Key, Text.Encoding.ASCII.GetBytes(Data))))
    End Sub

    <Theory>
    <InlineData("0123456789ABCDEFFEDCBA9876543210", "3109C71501822511")>
    <InlineData("0123456789ABCDEF", "99B27D94D84695A4")>
    Public Sub TripleDes_EncryptsWithTheKeyPaddedTo16Bytes(ByVal HexKey As String, ByVal Expected As String)
        ' The 8-byte key of the second case is padded to 16 bytes before the same input is
        ' encrypted.
        Assert.Equal(Expected, Crypt.TripleDes(HexKey, "0011223344556677"))
    End Sub

End Class
