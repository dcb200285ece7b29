Imports Mifare.Entity
Imports Mifare.OffLine

''' <summary>
''' The card centres' jobs on a card file of the dcrf32 stand-in, read back through Current.
''' </summary>
Public Class CentreTests

    Private Message As String = String.Empty
    Private Data As String = String.Empty

    Public Sub New()
        NewCard()
    End Sub

    ''' <summary>
    ''' Data blocks from a block on, each trailer giving only its key B, as fingerprints are kept.
    ''' </summary>
    Private Shared Function ReadKeyB6Bytes(ByVal Start As Integer, ByVal Length As Integer) As String
        ' Builds the data the way fingerprints are stored: every data block as it reads, but only
        ' key B from each trailer.
        Dim Result As String = String.Empty
        For Block As Integer = Start To Start + Length - 1
            ' Read returns 32 chars for a trailer, and Substring(20) keeps its last 12, which are
            ' key B.
            Result &= If(Block Mod 4 = 3, Read(Block).Substring(20), Read(Block))
        Next
        Return Result
    End Function

    Private Shared Function Template(ByVal Length As Integer, ByVal Seed As Integer) As Byte()
        ' Bytes Seed, Seed+1 and onward wrap at 256, so different seeds give templates that can be
        ' told apart.
        Return Enumerable.Range(Seed, Length).Select(Function(I) CByte(I Mod 256)).ToArray()
    End Function

    Private Shared Function NewPerson() As Person
        Return New Person With {.UserID = &H12345678, .BypassTimeZoneLevel = Person.BypassTimeZoneLevelType.Level2,
            .PersonalPassword = "8888", .UserType = Person.UserTypes.SuperUser, .CheckExpire = True,
            .ExpireFrom = New Date(2026, 1, 2, 3, 4, 0), .ExpireTo = New Date(2027, 5, 6, 7, 8, 0),
            .CardNo = "3158567093", .Group01 = 1, .Group02 = 2, .Group03 = 3, .Group04 = 4, .TerminalGroup = 5,
            .EmployeeID = "E42", .Name = "Zhang San"}
    End Function

    <Fact>
    Public Sub AccessionCenter_IssuesACardAndWritesAPerson()
        ' This test selects MR303U explicitly, and the other tests run with whatever device that
        ' leaves set.
        Current.CurrentDevice = Current.DeviceType.MR303U
        Assert.True(AccessionCenter.InitializeAccession(Message, True), Message)
        For Sector As Integer = 0 To 12
            Assert.Equal("585858585858", Blocks()(Sector * 4 + 3).Substring(0, 12))
        Next

        Dim En As Person = NewPerson()
        En.FPList(0) = Template(256, 0)
        En.FPList(4) = Template(100, 7)
        Assert.True(AccessionCenter.Write_Person(En, Message, False), Message)

        Assert.Equal("12345678010238383838000000000000", Read(1))
        Assert.Equal("010000000001" & "1A0102" & "1B0506" & "03040708", Read(2))
        Assert.Equal("00000000BC43E8B5" & "0102030402000500", Read(4))
        Assert.Equal("45343200000000000000000000000000", Read(6))
        Assert.Equal(Hex(Text.Encoding.UTF8.GetBytes("Zhang San")).PadRight(64, "0"c), Read(8) & Read(9))
        ' Blocks 12 to 49 contain 29 data blocks and 9 trailers, which gives 29 × 32 + 9 × 12 =
        ' 1036 chars. That covers the 1024 chars of two 256-byte templates.
        Dim Fingerprints As String = ReadKeyB6Bytes(12, 38)
        Assert.Equal(Hex(Template(256, 0)), Fingerprints.Substring(0, 512))
        ' The 100-byte template fills 200 chars and the rest of its 512-char slot stays zero.
        Assert.Equal(Hex(Template(100, 7)).PadRight(512, "0"c), Fingerprints.Substring(512, 512))
        Current.Quit()

        ' After Quit, a second issue on the same card is expected to fail with a reason.
        Assert.False(AccessionCenter.InitializeAccession(Message, False))
        Assert.NotEmpty(Message)
    End Sub

    <Fact>
    Public Sub AccessionCenter_WritesTwoOfThreeFingerprints()
        Dim En As Person = NewPerson()
        En.FPList(0) = Template(256, 1)
        En.FPList(1) = Template(256, 2)
        En.FPList(2) = Template(256, 3)
        Assert.True(AccessionCenter.Write_Person(En, Message, False), Message)
        ' Three templates are given, but block 4 records a count of 2, and only the first two are
        ' stored.
        Assert.Equal("02", Read(4).Substring(24, 2))
        Assert.Equal(Hex(Template(256, 1)) & Hex(Template(256, 2)), ReadKeyB6Bytes(12, 38).Substring(0, 1024))
        Current.Quit()
    End Sub

    <Theory>
    <InlineData(ConsumeCenter.AccountType.Money, "000004D2")>
    <InlineData(ConsumeCenter.AccountType.Times, "0000000C")>
    Public Sub ConsumeCenter_WritesTheBalance(ByVal Type As ConsumeCenter.AccountType, ByVal Balance As String)
        ConsumeCenter.SetKeyA("C0C1C2C3C4C5")
        Assert.True(Current.Ini(Message, Data), Message)
        Assert.True(Current.InitializeConsumption(Message, False), Message)
        Current.Quit()
        ' Block 55 is sector 13's trailer, which takes the consumption key A.
        Assert.Equal("C0C1C2C3C4C5", Blocks()(55).Substring(0, 12))

        ConsumeCenter.ConsumptionType = Type
        Dim En As New Consumption With {.Value = 12.34, .IsEnabled = True, .IsCheckExpiration = True, .UserID = 258,
            .DateOfExpiration = New Date(2030, 6, 15, 10, 20, 0)}
        ' Money is checked with 12.34, which is written as 1234 = &H4D2. Times is checked with 12
        ' = &HC.
        If Type = ConsumeCenter.AccountType.Times Then En.Value = 12
        Assert.True(ConsumeCenter.UpdateCard(En, Message), Message)

        ' Blocks 52 and 53 are turned into the 32 bytes they hold, 16 per block.
        Dim Card As Byte() = Enumerable.Range(0, 32).Select(Function(I) Convert.ToByte((Read(52) & Read(53)).Substring(I * 2, 2), 16)).ToArray()
        Current.Quit()
        Assert.Equal("01031E060F0A14" & Balance & "00000102", Hex(Card).Substring(0, 30))
        Assert.Equal("00000000", Hex(Card).Substring(32, 8))
        Assert.Equal(Balance & "00", Hex(Card).Substring(52, 10))
        For Each Start As Integer In {0, 16}
            Dim Sum As UInteger = 0
            For I As Integer = Start To Start + 14 : Sum += Card(I) : Next
            ' Bytes 0 to 9 of each half are added a second time on top of bytes 0 to 14.
            For I As Integer = Start To Start + 9 : Sum += Card(I) : Next
            ' The checksum byte is the sum's complement plus 2013, taken mod 256.
            Assert.Equal(CByte((CLng(Not Sum) + 2013) Mod 256), Card(Start + 15))
        Next
    End Sub

    ''' <summary>
    ''' 18 data blocks from the offline sectors' first block.
    ''' </summary>
    Private Shared Function ReadOffline(ByVal Sector As Integer, ByVal Sectors As Integer) As String
        Dim Result As String = String.Empty
        ' Result is passed for both ByRef arguments, so the card number overwrites it and only the
        ' read results matter afterwards.
        Assert.True(Current.Ini(Result, Result), Result)
        Dim All As String = String.Empty
        For S As Integer = Sector To Sector + Sectors - 1
            Assert.True(Current.ReadSector(S, Result, False), Result)
            All &= Result
        Next
        Current.Quit()
        Return All
    End Function

    <Fact>
    Public Sub OffLineCardCenter_PreparesWritesAndUndoesAUserCard()
        OffLineCardCenter.UpdateKeyA("ABC123")
        OffLineCardCenter.SetSectorNo(2)
        Assert.True(OffLineCardCenter.InitializeUserCard(Message), Message)
        ' With sector number 2, the key lands as far as sector 7, six sectors in all, the same
        ' range the undo checks below.
        Assert.Equal("414243313233", Blocks()(7 * 4 + 3).Substring(0, 12))

        Dim En As New OfflineUser With {.UserID = 1001, .VerifyMode = OfflineUser.VerifyType.CardAndPassword,
            .PersonalPassword = "1234", .CheckDoorTimes = True, .DoorTimes = 5, .CheckExpire = True,
            .ExpireDate = New Date(2030, 6, 15, 10, 20, 0)}
        En.AllowedDoorList.AddRange(Enumerable.Range(1, 20))
        En.NotAllowedDoorList.AddRange({7, 8})
        Assert.True(OffLineCardCenter.UpdateUserCard(En, Message), Message)

        ' Six sectors from sector 2 give 18 data blocks and 576 hex chars, of which the first 128
        ' are checked.
        Dim Card As String = ReadOffline(2, 6)
        Assert.Equal("02000003E9" & "63" & "313233340000" & "0005" & "0000", Card.Substring(0, 32))
        Assert.Equal("0102030405060708090A0B0C0D0E0F10", Card.Substring(32, 32))
        Assert.Equal("0708000000000000" & "1E060F0A14" & "0000" & "CC", Card.Substring(64, 32))
        Assert.Equal("11121314" & New String("0"c, 24), Card.Substring(96, 32))

        Assert.True(OffLineCardCenter.AntiInitializeUserCard(Message), Message)
        For Sector As Integer = 2 To 7
            Assert.Equal(DefaultKey, Blocks()(Sector * 4 + 3).Substring(0, 12))
        Next
    End Sub

    <Fact>
    Public Sub OffLineCardCenter_PreparesWritesAndUndoesAnAdminCard()
        OffLineCardCenter.UpdateKeyA("ABC123")
        OffLineCardCenter.SetSectorNo(1)
        Assert.True(OffLineCardCenter.InitializeAdminCard(Message), Message)
        ' The admin card leaves sector 3's key A at the default.
        Assert.Equal(DefaultKey, Blocks()(3 * 4 + 3).Substring(0, 12))

        Dim En As New OffLineAdmin With {.KeyA = "ABC123", .SectorNo = 1, .DoorNo = 9, .DoorOpenTime = 300,
            .DoorManagement = OffLineAdmin.DoorStatus.KeepOpen, .CommonPassword = "654321", .UpdateDatetime = True,
            .DateTime = New Date(2026, 12, 15, 9, 30, 45)}
        En.BlackUserIDList.AddRange({258UI, 1001UI})
        Assert.True(OffLineCardCenter.UpdateAdminCard(En, Message), Message)

        Dim Card As String = ReadOffline(1, 2)
        Assert.Equal("0100414243313233" & "0109012C02000000", Card.Substring(0, 32))
        Assert.Equal("363534333231" & "1A0C0F091E2D" & "02000000", Card.Substring(32, 32))
        Assert.Equal("000000000000000000000000000000DE", Card.Substring(64, 32))
        Assert.Equal("00000102000003E9" & New String("0"c, 16), Card.Substring(96, 32))

        Assert.True(OffLineCardCenter.AntiInitializeAdminCard(Message), Message)
        ' The undo returns sector 2's trailer to the default key.
        Assert.Equal(DefaultKey, Blocks()(2 * 4 + 3).Substring(0, 12))
    End Sub

    <Fact>
    Public Sub OffLineCardCenter_RefusesACardOfAnotherKeyUntilUpdateKeyANamesIt()
        OffLineCardCenter.UpdateKeyA("111111")
        OffLineCardCenter.SetSectorNo(2)
        Assert.True(OffLineCardCenter.InitializeUserCard(Message), Message)

        OffLineCardCenter.UpdateKeyA("222222")
        ' Under a different key name, both the write and the undo are expected to be refused.
        Assert.False(OffLineCardCenter.UpdateUserCard(New OfflineUser(), Message))
        Assert.False(OffLineCardCenter.AntiInitializeUserCard(Message))

        ' Sector 2 opens with this key and sector 3 does not, as the assertions expect.
        OffLineCardCenter.SetKeyA("313131313131")
        Assert.True(Current.Ini(Message, Data), Message)
        Assert.True(Current.ReadSector(2, Data, False), Data)
        Assert.False(Current.ReadSector(3, Data, False))
        Current.Quit()

        OffLineCardCenter.UpdateKeyA("111111")
        Assert.True(OffLineCardCenter.UpdateUserCard(New OfflineUser With {.UserID = 7}, Message), Message)
        Assert.True(OffLineCardCenter.AntiInitializeUserCard(Message), Message)
    End Sub

    <Fact>
    Public Sub SetKeyB_IsTheKeyBThatChangeKeyAWrites()
        ' ChangeKeyA takes key B from the table, so the key set here ends up in the trailer.
        Current.SetKeyB("B0B1B2B3B4B5", 5)
        Assert.True(Current.Ini(Message, Data), Message)
        Assert.True(Current.ChangeKeyA(5, DefaultKey, Current.KeyType.Original, "A5A5A5A5A5A5", Current.KeyType.Original, Message, False), Message)
        Current.SetKeyA("A5A5A5A5A5A5", 5)
        Assert.True(Current.ReadBlock(20, Data, False), Data)
        Current.Quit()
        Assert.Equal("A5A5A5A5A5A5FF078069B0B1B2B3B4B5", Blocks()(23))
    End Sub

End Class
