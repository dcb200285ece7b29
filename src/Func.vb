''' <summary>
''' Shared helpers convert between integers, strings and big-endian byte arrays, and keep a
''' per-sector cache of KeyA and KeyB strings in hex. Current writes keys into the cache through
''' SetKeyA and SetKeyB and reads them back with GetKeyAString when it changes card keys. Any sector
''' that has never been set falls back to DefaultKey. Formatted keys of six characters become 12 hex
''' digits through GetKeyFromFormatted.
''' </summary>
Friend Class Func

    Public Shared ReadOnly DefaultKey As String = "ffffffffffff"
    Public Shared ReadOnly CustomizedKey As String = "XXXXXX"

    ''' <summary>
    ''' Maps a sector index to a hex key string padded to at least 12 characters. Both dictionaries
    ''' are shared by all callers and have no locking.
    ''' </summary>
    Private Shared KeyADic As New Dictionary(Of Integer, String)
    Private Shared KeyBDic As New Dictionary(Of Integer, String)

#Region "类型转换"

    ''' <summary>
    ''' Writes the value most significant byte first: 0x01020304 goes to
    ''' sendByte(startIndex..startIndex+3) as 01 02 03 04. The array must have four bytes free from
    ''' startIndex.
    ''' </summary>
    Public Shared Sub SetUInt32IntoBytes(ByRef sendByte As Byte(), ByVal startIndex As Integer, ByVal Value As UInteger)
        Dim secBytes As Byte() = BitConverter.GetBytes(Value)
        If BitConverter.IsLittleEndian Then Array.Reverse(secBytes)
        For i = 0 To 3
            sendByte(i + startIndex) = secBytes(i)
        Next
    End Sub

    ''' <summary>
    ''' Reads Length big-endian bytes, right-aligned in a four-byte buffer when Length is less than
    ''' 4. Example: bytes 12 34 with Length 2 give buffer 00 00 12 34, which is 0x1234, or 4660.
    ''' </summary>
    Public Shared Function GetUInt32FromBytes(ByVal srcB As Byte(), ByVal startIndex As Integer, ByVal Length As Integer) As UInteger
        Dim secBytes(Length - 1) As Byte

        If Length < 4 Then
            secBytes = New Byte(3) {}
        End If

        For i = secBytes.Length - Length To secBytes.Length - 1
            secBytes(i) = srcB(startIndex + i - (secBytes.Length - Length))
        Next

        If BitConverter.IsLittleEndian Then Array.Reverse(secBytes)

        Return BitConverter.ToUInt32(secBytes, 0)
    End Function

    Public Shared Function GetUInt16FromBytes(ByVal srcB As Byte(), ByVal startIndex As Integer) As UInt16
        Dim secBytes(1) As Byte
        For i = 0 To secBytes.Length - 1
            secBytes(i) = srcB(startIndex + i)
        Next
        If BitConverter.IsLittleEndian Then Array.Reverse(secBytes)
        Return BitConverter.ToUInt16(secBytes, 0)

    End Function

    Public Shared Sub SetShortIntoBytes(ByRef sendByte As Byte(), ByVal startIndex As Integer, ByVal intValue As UInt16)
        Dim secBytes As Byte() = BitConverter.GetBytes(intValue)
        If BitConverter.IsLittleEndian Then Array.Reverse(secBytes)
        For i = 0 To 1
            sendByte(i + startIndex) = secBytes(i)
        Next
    End Sub

    Public Shared Function GetBytesFromUInteger(ByVal srcInt As UInteger) As Byte()
        Dim secBytes As Byte() = BitConverter.GetBytes(srcInt)
        If BitConverter.IsLittleEndian Then Array.Reverse(secBytes)
        Return secBytes
    End Function

    Public Shared Function GetBytesFromString(ByVal strValue As String) As Byte()
        Dim secBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(strValue)
        Return secBytes
    End Function

    ''' <summary>
    ''' The UTF-8 bytes are cut or padded with zero bytes to exactly Length. The cut counts bytes,
    ''' not characters.
    ''' </summary>
    Public Shared Function GetBytesFromString(ByVal strValue As String, ByVal Length As Integer) As Byte()
        Dim secBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(strValue)

        If secBytes.Length <> Length Then
            ReDim Preserve secBytes(Length - 1)
        End If
        Return secBytes
    End Function

    Public Shared Function GetInt32FromBytes(ByVal srcB As Byte(), ByVal startIndex As Integer, ByVal Length As Integer) As Integer
        Dim secBytes(Length - 1) As Byte

        If Length < 4 Then
            secBytes = New Byte(3) {}
        End If

        For i = secBytes.Length - Length To secBytes.Length - 1
            secBytes(i) = srcB(startIndex + i - (secBytes.Length - Length))
        Next

        If BitConverter.IsLittleEndian Then Array.Reverse(secBytes)

        Return BitConverter.ToInt32(secBytes, 0)
    End Function

    ''' <summary>
    ''' Builds a hex string from the bytes and parses it as Int64, and the number comes back as
    ''' decimal text. Bytes 01 00 give "0100", which is 256, returned as "256". Length 0 returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetInt64ofHexFromBytes(ByVal srcB As Byte(), ByVal startIndex As Integer, ByVal Length As Integer) As String
        Dim secStr As String = ""

        For i = 0 To Length - 1
            secStr &= Hex(srcB(startIndex + i)).PadLeft(2, "0"c)
        Next
        If secStr = "" Then Return ""

        Return Convert.ToInt64(secStr, 16)
    End Function

    Public Shared Function GetStringFromBytes(ByVal srcB As Byte(), ByVal startIndex As Integer, ByVal Length As Integer) As String
        Dim secBytes(Length - 1) As Byte
        For i = 0 To Length - 1
            secBytes(i) = srcB(startIndex + i)
        Next

        ' Trailing and leading NUL characters, as left by zero padding, are removed.
        Return System.Text.Encoding.UTF8.GetString(secBytes).Trim(Chr(0))
    End Function

    ''' <summary>
    ''' Keys shorter than 12 characters are padded on the right with "0". Longer keys are stored
    ''' whole.
    ''' </summary>
    Friend Shared Sub SetKeyA(ByVal KeyA As String, ByVal SectorIndex As Integer)
        If Not KeyADic.ContainsKey(SectorIndex) Then
            KeyADic.Add(SectorIndex, KeyA.PadRight(12, "0"c))
        Else
            KeyADic(SectorIndex) = KeyA.PadRight(12, "0"c)
        End If
    End Sub
    Friend Shared Sub SetKeyB(ByVal KeyB As String, ByVal SectorIndex As Integer)
        If Not KeyBDic.ContainsKey(SectorIndex) Then
            KeyBDic.Add(SectorIndex, KeyB.PadRight(12, "0"c))
        Else
            KeyBDic(SectorIndex) = KeyB.PadRight(12, "0"c)
        End If
    End Sub
    ''' <summary>
    ''' Turns the first 12 hex characters of the sector's key into six bytes. A key with characters
    ''' that are not hex makes Convert.ToByte throw.
    ''' </summary>
    Friend Shared Function GetKeyABytes(ByVal [Sector] As Integer) As Byte()
        Dim KeySB(5) As Byte
        Dim keyAStr As String = GetKeyAString([Sector])

        For i = 0 To KeySB.Length - 1
            KeySB(i) = Convert.ToByte(keyAStr.Substring(i * 2, 2), 16)
        Next

        Return KeySB
    End Function
    Friend Shared Function GetKeyAString(ByVal [Sector] As Integer) As String
        If KeyADic.ContainsKey([Sector]) Then
            Return KeyADic([Sector])
        Else
            Return Func.DefaultKey
        End If
    End Function
    Friend Shared Function GetKeyBString(ByVal [Sector] As Integer) As String
        If KeyBDic.ContainsKey([Sector]) Then
            Return KeyBDic([Sector])
        Else
            Return Func.DefaultKey
        End If
    End Function
    ''' <summary>
    ''' Strings of five characters or fewer are padded on the right with "0" to six characters. Only
    ''' the first six characters are converted, each to its two-digit hex code: "12345" becomes
    ''' "123450" and then "313233343530".
    ''' </summary>
    Friend Shared Function GetKeyFromFormatted(ByVal value As String) As String
        If value.Length <= 5 Then
            value = value.PadRight(6, "0"c)
        End If
        Dim CorrectKeyA As String = String.Empty
        For index = 0 To 5
            CorrectKeyA &=
                Hex(Asc(value.Substring(index, 1))).PadLeft(2, "0"c)
        Next
        Return CorrectKeyA
    End Function

    ''' <summary>
    ''' Reads 2 × BLength hex characters from the start of ReadStr. A shorter string throws.
    ''' </summary>
    Public Shared Function GetBytesFromHexString(ByVal BLength As Integer, ByVal ReadStr As String) As Byte()
        Dim KeySB(BLength - 1) As Byte

        For i = 0 To KeySB.Length - 1
            KeySB(i) = Convert.ToByte(ReadStr.Substring(i * 2, 2), 16)
        Next

        Return KeySB
    End Function

#End Region

End Class
