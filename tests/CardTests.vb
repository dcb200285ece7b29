''' <summary>
''' Current's and CardCPU's jobs through MR303U on a card file of the dcrf32 stand-in.
''' </summary>
Public Class CardTests

    ''' <summary>
    ''' These fields are shared scratch space for the ByRef results of each call.
    ''' </summary>
    Private Message As String = String.Empty
    Private Data As String = String.Empty
    Private CardNo As String = String.Empty

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with its own card file and
    ''' default keys.
    ''' </summary>
    Public Sub New()
        NewCard()
    End Sub

    <Fact>
    Public Sub ReadCardNo_GivesTheSerialNumberAndNeedsACard()
        Assert.True(Current.ReadCardNo(Message, CardNo), Message)
        Dim Serial As String = Blocks()(0)
        ' The expected number is built from the first 4 bytes of block 0 with their order
        ' reversed, read as a hex UInt32 and written in decimal.
        Assert.Equal(Convert.ToUInt32(Serial.Substring(6, 2) & Serial.Substring(4, 2) & Serial.Substring(2, 2) & Serial.Substring(0, 2), 16).ToString(), CardNo)

        ' Clearing the variable takes the card out of the field.
        Environment.SetEnvironmentVariable("DCRF32_CARD", Nothing)
        Assert.False(Current.ReadCardNo(Message, CardNo))
        Assert.Contains("no card", Message)
    End Sub

    <Fact>
    Public Sub WriteBlocks_StepsOverTrailersAndRefusesShortData()
        Dim Written As String = New String("1"c, 32) & New String("2"c, 32) & New String("3"c, 32)
        Assert.True(Current.Ini(Message, CardNo), Message)
        ' Writes blocks 5, 6 and 8 and steps over trailer 7.
        Assert.True(Current.WriteBlocks(5, 3, Written, Message, False), Message)
        Assert.Equal(New String("3"c, 32), Read(8))
        Assert.True(Current.ReadSector(1, Data, False), Data)
        ' Sector 1 is blocks 4, 5 and 6. Block 4 is still zeros and holds the first 64 of the
        ' written chars.
        Assert.Equal(New String("0"c, 32) & Written.Substring(0, 64), Data)
        Assert.Equal("FFFFFFFFFFFFFF078069FFFFFFFFFFFF", Blocks()(7))

        ' 63 chars are one short of the 64 that 2 blocks need, so the call is refused before block
        ' 9 is touched.
        Assert.False(Current.WriteBlocks(9, 2, New String("4"c, 63), Message, False))
        Assert.Equal(New String("0"c, 32), Blocks()(9))
        Current.Quit()
    End Sub

    <Fact>
    Public Sub ChangeKeyA_AndFreeKeyA_MoveTheSectorToTheNewKey()
        Assert.True(Current.Ini(Message, CardNo), Message)
        Assert.True(Current.ChangeKeyA(2, DefaultKey, Current.KeyType.Original, "123456", Current.KeyType.Formatted, Message, False), Message)
        ' The card now has the new key, but the table still holds the default key, so the read
        ' fails until SetKeyA.
        Assert.False(Current.ReadBlock(8, Data, False))
        Current.SetKeyA("123456", 2, Current.KeyType.Formatted)
        Assert.True(Current.ReadBlock(8, Data, False), Data)

        Assert.True(Current.ChangeKeyA(2, "ABCDEF", Message, False), Message)
        ' The formatted key "ABCDEF" is stored as the hex of its ASCII bytes.
        Assert.Equal("414243444546", Blocks()(11).Substring(0, 12))
        Current.SetKeyA("ABCDEF", 2, Current.KeyType.Formatted)

        ' FreeKeyA opens the sector with the table key, which is why SetKeyA has to be called
        ' first.
        Assert.True(Current.FreeKeyA(2, Message, False), Message)
        Assert.False(Current.ReadBlock(8, Data, False))
        Current.SetKeyA("000000000000", 2)
        Assert.True(Current.ReadBlock(8, Data, False), Data)
        Current.Quit()
    End Sub

    <Fact>
    Public Sub ChangeB3_AndWriteBlocks_KeyB6Byte_KeepDataInKeyB()
        Assert.True(Current.Ini(Message, CardNo), Message)
        Assert.True(Current.ChangeB3(2, {1, 2, 3, 4, 5, 6}, Message, False), Message)
        ' Key A and the access bytes are unchanged, and only the last 12 chars take the new key B.
        Assert.Equal("FFFFFFFFFFFFFF078069010203040506", Blocks()(11))

        ' Blocks 4, 5, 6, the trailer 7 and block 8 take 32 + 32 + 32 + 12 + 32 hex chars.
        Dim Written As String = New String("A"c, 96) & "BBBBBBBBBBBB" & "CCCC"
        Assert.True(Current.WriteBlocks_KeyB6Byte(4, 5, Written, Message, False), Message)
        Assert.Equal(New String("A"c, 32), Blocks()(6))
        Assert.Equal("FFFFFFFFFFFFFF078069BBBBBBBBBBBB", Blocks()(7))
        Assert.Equal("CCCC" & New String("0"c, 28), Blocks()(8))
        ' Read through the library, the trailer shows key A as zeros, while the card file holds
        ' the real key.
        Assert.Equal("000000000000FF078069BBBBBBBBBBBB", Read(7))
        Current.Quit()
    End Sub

    <Fact>
    Public Sub InitializeAccessionAndConsumption_AndTheirUndo()
        ' Each sector gets a different key A, so each trailer shows which key it received.
        For Sector As Integer = 0 To 13
            Current.SetKeyA("A0A1A2A3A4" & Sector.ToString("X2"), Sector)
        Next
        Assert.True(Current.Ini(Message, CardNo), Message)
        Assert.True(Current.InitializeAccession(Message, True), Message)
        Assert.True(Current.InitializeConsumption(Message, False), Message)
        For Sector As Integer = 0 To 13
            Assert.Equal("A0A1A2A3A4" & Sector.ToString("X2"), Blocks()(Sector * 4 + 3).Substring(0, 12))
        Next
        ' Block 59 is sector 14's trailer. It stays at the default key, outside the initialised
        ' range.
        Assert.Equal(DefaultKey, Blocks()(59).Substring(0, 12))
        ' Running the initialisation again on the same card is expected to be refused.
        Assert.False(Current.InitializeConsumption(Message, False))

        Assert.True(Current.AntiInitializeAccession(Message, False), Message)
        Assert.True(Current.AntiInitializeConsumption(Message, False), Message)
        For Sector As Integer = 0 To 13
            Assert.Equal(DefaultKey, Blocks()(Sector * 4 + 3).Substring(0, 12))
        Next
        Current.Quit()
    End Sub

    <Fact>
    Public Sub CardCPU_TalksToTheSamAndTheContactlessCard()
        Assert.True(CardCPU.Connect(Message), Message)
        CardCPU.Beep()
        ' Without a SAM slot chosen, the reset is expected to fail.
        Assert.False(CardCPU.CPUReset(Data, Message))
        Assert.True(CardCPU.SetCPU(CardCPU.SAMID.SAM1, Message), Message)
        Assert.True(CardCPU.CPUReset(Data, Message), Message)
        Assert.StartsWith("3B", Data)
        Assert.True(CardCPU.CPUAPDU("0084000008", Data, Message), Message)
        ' The answer is 8 bytes, 16 hex chars, followed by the status 9000.
        Assert.Matches("^[0-9A-F]{16}9000$", Data)
        Assert.True(CardCPU.CPUAPDU("00A4040000", Data, Message), Message)
        Assert.Equal("6D00", Data)

        Assert.True(CardCPU.ConfigTypeAB("A", Message), Message)
        Assert.True(CardCPU.DCReset(10, Message), Message)
        Assert.True(CardCPU.DCProResetHex(Data, Message), Message)
        Assert.True(CardCPU.ProCommand("0084000004", Data, Message), Message)
        Assert.Matches("^[0-9A-F]{8}9000$", Data)
        CardCPU.Quit()
        ' After Quit the command is expected to fail with a reason.
        Assert.False(CardCPU.ProCommand("0084000004", Data, Message))
        Assert.NotEmpty(Message)
    End Sub

    <Fact>
    Public Sub EncryptDES_IsTripleDesWithTheGivenOrTheDefaultKey()
        Assert.True(CardCPU.EncryptDES("0123456789ABCDEF", "0011223344556677", Data, Message), Message)
        ' The same value as the 16-char key vector in CryptTests.
        Assert.Equal("99990B137231DC23", Data)
        Assert.True(CardCPU.EncryptDES("0011223344556677", Data, Message), Message)
        Assert.Equal("4527EE5DDC691FFD", Data)
    End Sub

End Class
