Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Public Class Crypt

    ''' <summary>
    ''' DES 加密 (无CRC32校验)
    '''</summary>
    Public Function HCDES(ByVal Key As Byte(), ByVal Data As Byte()) As Byte()
        ' Single DES in CBC with an all-zero IV and no padding, so Data must be a whole number of
        ' 8-byte blocks and Key eight bytes; for one block, this equals plain DES of that block.
        Dim DesP As New DESCryptoServiceProvider

        DesP.Mode = CipherMode.CBC
        DesP.Padding = PaddingMode.None

        Dim Encrypt As ICryptoTransform = DesP.CreateEncryptor(Key, New Byte(7) {})

        Dim MS As New MemoryStream
        Dim CS As New CryptoStream(MS, Encrypt, CryptoStreamMode.Write)
        CS.Write(Data, 0, Data.Length)

        ' FlushFinalBlock completes the last block before MS is read; without it the output can
        ' come out short.
        CS.FlushFinalBlock()

        CS.Close()

        Dim DESTn As Byte()
        DESTn = MS.ToArray()
        MS.Close()

        Return DESTn
    End Function

    ''' <summary>
    ''' CBC-MAC with a zero start value: each 8-byte chunk is XORed into the running block and
    ''' encrypted with HCDES, and the last encrypted block is returned.
    ''' </summary>
    Public Function MAC_CBC(ByVal Key As Byte(), ByVal MacData As Byte()) As Byte()
        Dim count As Integer = 0 ''存贮终端给CPU卡MAC数据包的个数 
        Dim bufout As Byte() = New Byte(7) {}  '输出缓冲区 

        Dim doublebuf As Byte()     '双方缓冲区，用于 DES和异或相互传递参数 
        Dim Tempbuf As Byte()            '临时缓冲区 

        doublebuf = New Byte(7) {}
        Tempbuf = New Byte(7) {}

        Array.Copy(bufout, doublebuf, 8)          '把初始向量拷贝到双方缓冲区
        If MacData.Length Mod 8 = 0 Then        ' MacData 初始化
            count = MacData.Length \ 8       '需要处理的数据包个数 
        Else
            ' A partial tail counts as one more chunk and is zero-filled by the fresh Tempbuf, so
            ' 10 bytes become two chunks, the second holding 2 data bytes and 6 zeros. Empty input
            ' runs no chunk and returns eight zero bytes.
            count = MacData.Length \ 8 + 1
        End If

        Dim i As Integer = 0
        Dim j As Integer = 0
        For i = 0 To count - 1
            Tempbuf = New Byte(7) {}
            Array.Copy(MacData, 8 * i, Tempbuf, 0, Math.Min(8, MacData.Length - 8 * i)) '将要处理的8字节数据包拷贝到临时缓冲区 

            For j = 0 To 7        ' 异或8字节
                doublebuf(j) = doublebuf(j) Xor Tempbuf(j)
            Next

            Tempbuf = HCDES(Key, doublebuf)  'DES加密 

            Array.Copy(Tempbuf, doublebuf, 8)                    '处理后的8字节结果拷贝到双方缓冲区

        Next

        Return Tempbuf   '返回处理后的MAC数据包 
    End Function

    Private Function HexStringToByteArray(ByVal s As String) As Byte()

        Return Nothing
    End Function

    Public Shared Function TripleDes(ByVal HKey As String, ByVal HContent As String) As String
        ' Keys shorter than 32 hex digits are zero-padded to 16 bytes, which gives two-key triple
        ' DES; longer keys are used at their own length.
        If HKey.Length < 32 Then
            HKey = HKey.PadRight(32, "0")
        End If

        Dim BKey(CInt(HKey.Length / 2 - 1)) As Byte
        Dim Bvi(7) As Byte

        For I As Integer = 0 To BKey.Length - 1
            BKey(I) = Convert.ToByte(HKey.Substring(I * 2, 2), 16)
        Next

        ' Padding a short key with zeros makes its second half a DES weak key, which Mono's
        ' TripleDES refuses; Bouncy Castle's engine takes it, as the .NET Framework does.
        Dim Des As New Org.BouncyCastle.Crypto.Paddings.PaddedBufferedBlockCipher(New Org.BouncyCastle.Crypto.Modes.CbcBlockCipher(New Org.BouncyCastle.Crypto.Engines.DesEdeEngine()))
        ' CBC with an all-zero IV; PaddedBufferedBlockCipher pads with PKCS#7 by default, so an
        ' 8-byte input yields 16 output bytes.
        Des.Init(True, New Org.BouncyCastle.Crypto.Parameters.ParametersWithIV(New Org.BouncyCastle.Crypto.Parameters.KeyParameter(BKey), Bvi))

        Dim CArray As Byte() = New Byte(CInt(HContent.Length / 2 - 1)) {}
        For J As Integer = 0 To CArray.Length - 1
            CArray(J) = Convert.ToByte(HContent.Substring(J * 2, 2), 16)
        Next

        Dim TBArray As Byte() = Des.DoFinal(CArray)

        Dim Sb As New StringBuilder()
        For I As Integer = 0 To TBArray.Length - 1
            ' Only the first 8 bytes are returned; with a zero IV that block depends only on the
            ' first 8 input bytes, so for an 8-byte input it is triple DES of that block alone.
            If I = 8 Then Exit For
            Sb.Append(Hex(TBArray(I)).PadLeft(2, "0"))
        Next

        Return Sb.ToString()
    End Function

End Class
