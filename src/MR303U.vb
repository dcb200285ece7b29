''' <summary>
''' The MR303U reader, driven through the vendor's dcrf32 library. There is one reader for the
''' process, so every instance shares its handle. A sector is opened with its key A from Func's
''' table before it is read or written.
''' </summary>
Friend Class MR303U
    Implements iMifare

#Region "dcrf32"

    ''' <summary>
    ''' The dcrf32 calls below return 0 on success, which is what every check in this class tests
    ''' for, except dc_init: it returns the device handle, which is negative on failure. The _hex
    ''' variants exchange block and APDU data as hex strings, and the StringBuilder arguments are
    ''' buffers the library fills with its answer.
    ''' </summary>
    Private Declare Function dc_init Lib "dcrf32.dll" (ByVal port As Short, ByVal baud As Integer) As IntPtr
    Private Declare Function dc_exit Lib "dcrf32.dll" (ByVal icdev As IntPtr) As Short
    Private Declare Function dc_card Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Mode As Byte, ByRef Snr As UInteger) As Short
    Private Declare Function dc_halt Lib "dcrf32.dll" (ByVal icdev As IntPtr) As Short
    Private Declare Function dc_beep Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Msec As UShort) As Short
    Private Declare Function dc_load_key Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Mode As Byte, ByVal SecNr As Byte, ByVal NKey As Byte()) As Short
    Private Declare Function dc_authentication Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Mode As Byte, ByVal SecNr As Byte) As Short
    Private Declare Function dc_read_hex Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Adr As Byte, ByVal Data As System.Text.StringBuilder) As Short
    Private Declare Function dc_write_hex Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Adr As Byte, ByVal Data As String) As Short
    Private Declare Function dc_changeb3 Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal SecNr As Byte, ByVal KeyA As Byte(), ByVal B0 As Byte, ByVal B1 As Byte, ByVal B2 As Byte, ByVal B3 As Byte, ByVal Bk As Byte, ByVal KeyB As Byte()) As Short
    Private Declare Function dc_setcpu Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Address As Byte) As Short
    Private Declare Function dc_cpureset_hex Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByRef rlen As Byte, ByVal databuffer As System.Text.StringBuilder) As Short
    Private Declare Function dc_cpuapdu_hex Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal slen As Byte, ByVal sendbuffer As String, ByRef rlen As Byte, ByVal databuffer As System.Text.StringBuilder) As Short
    Private Declare Function dc_config_card Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal cardtype As Byte) As Short
    Private Declare Function dc_reset Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal Msec As UShort) As Short
    Private Declare Function dc_pro_resethex Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByRef rlen As Byte, ByVal receive_data As System.Text.StringBuilder) As Short
    Private Declare Function dc_pro_commandhex Lib "dcrf32.dll" (ByVal icdev As IntPtr, ByVal slen As Byte, ByVal sendbuffer As String, ByRef rlen As Byte, ByVal databuffer As System.Text.StringBuilder, ByVal timeout As Byte) As Short

#End Region

    ''' <summary>
    ''' Negative while the reader is closed.
    ''' </summary>
    Private Shared Handle As IntPtr = New IntPtr(-1)

    ''' <summary>
    ''' Sets the ByRef message and returns False, so a failing check can be written as a single
    ''' Return or OrElse expression.
    ''' </summary>
    Private Shared Function Refused(ByRef Message As String, ByVal Reason As String) As Boolean
        Message = Reason
        Return False
    End Function

#Region "Mifare"

    ''' <summary>
    ''' Opens the reader only while Handle is negative. Repeated calls therefore reuse the shared
    ''' handle, and only Quit makes the next call initialise the device again.
    ''' </summary>
    Public Function Connect(ByRef Result As String) As Boolean
        If Handle.ToInt64() < 0 Then Handle = dc_init(100, 115200)
        ' A failed dc_init leaves Handle negative, so the next Connect tries again.
        Return Handle.ToInt64() >= 0 OrElse Refused(Result, "dc_init: no reader on USB")
    End Function

    ''' <summary>
    ''' Each call reselects the card. dc_card with mode 0 returns the 4-byte serial as a UInteger,
    ''' and CardNo receives it in decimal.
    ''' </summary>
    Public Function Ini(ByRef Result As String, ByRef CardNo As String) As Boolean Implements iMifare.Ini
        Dim Snr As UInteger = 0
        If Not Connect(Result) Then Return False
        ' The serial is already in Snr here, but CardNo is left unchanged when dc_card fails.
        If dc_card(Handle, 0, Snr) <> 0 Then Return Refused(Result, "dc_card: no card in the field")
        CardNo = Snr.ToString()
        Return True
    End Function

    ''' <summary>
    ''' Halts the card, then closes the device. Resetting Handle to -1 is what lets Connect reopen
    ''' it later. Calling this on a closed reader does nothing.
    ''' </summary>
    Public Sub Quit() Implements iMifare.Quit
        If Handle.ToInt64() < 0 Then Return
        dc_halt(Handle)
        dc_exit(Handle)
        Handle = New IntPtr(-1)
    End Sub

    Public Sub Beep(Optional ByVal Time As Integer = 10) Implements iMifare.Beep
        dc_beep(Handle, CUShort(Time))
    End Sub

    ''' <summary>
    ''' Loads the 6-byte key into the reader's key slot for the sector and then authenticates with
    ''' it. Both use mode 0, which is the key A mode used throughout this class. AndAlso skips the
    ''' authentication when loading fails. Both failures give the same message.
    ''' </summary>
    Private Function OpenSector(ByVal Sector As Integer, ByVal HexKeyA As String, ByRef Message As String) As Boolean
        If dc_load_key(Handle, 0, CByte(Sector), Func.GetBytesFromHexString(6, HexKeyA)) = 0 AndAlso
            dc_authentication(Handle, 0, CByte(Sector)) = 0 Then Return True
        Return Refused(Message, "dc_authentication: sector " & Sector & " does not open with key A " & HexKeyA)
    End Function

    Public Function ReadBlock_Hex(ByVal Block As UShort, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean Implements iMifare.ReadBlock_Hex
        Dim Data As New System.Text.StringBuilder(64)
        ' Block \ 4 gives the sector, so block 8 opens sector 2. The key comes from Func's table
        ' and not from the card, so after a key change the table must be updated before reads
        ' succeed again.
        If Not OpenSector(Block \ 4, Func.GetKeyAString(Block \ 4), Result) Then Return False
        If dc_read_hex(Handle, CByte(Block), Data) <> 0 Then Return Refused(Result, "dc_read_hex: block " & Block & " can't be read")
        Result = Data.ToString()
        If IsBeep Then Beep()
        Return True
    End Function

    ''' <summary>
    ''' Reads only the three data blocks of the sector and skips its trailer. For sector 1 that is
    ''' blocks 4, 5 and 6, which gives 96 hex chars. Result doubles as scratch space, so on failure
    ''' it holds the reason and not partial data.
    ''' </summary>
    Public Function ReadSector_Hex(ByVal Sector As UShort, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean Implements iMifare.ReadSector_Hex
        Dim Data As String = String.Empty
        For Block As Integer = Sector * 4 To Sector * 4 + 2
            If Not ReadBlock_Hex(Block, Result, False) Then Return False
            Data &= Result
        Next
        Result = Data
        If IsBeep Then Beep()
        Return True
    End Function

    ''' <summary>
    ''' Writes Length data blocks of 32 hex chars each and steps over trailers. From block 5 with
    ''' Length 3 the blocks are 5, 6 and 8, because 7 is skipped. Extra data past Length * 32 chars
    ''' is ignored.
    ''' </summary>
    Public Function WriteBlocks_Hex(ByVal startBlockIndex As UShort, ByVal Length As UShort, ByVal WriteData As String, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean Implements iMifare.WriteBlocks_Hex
        ' The length check runs before any write, so short data changes nothing on the card.
        If WriteData.Length < Length * 32 Then Return Refused(Result, Length & " blocks need " & Length * 32 & " hex chars, " & WriteData.Length & " given")
        Dim Block As Integer = startBlockIndex
        For I As Integer = 0 To Length - 1
            ' Only one step is needed: after a trailer (Mod 4 = 3) the next block always begins a
            ' sector.
            If Block Mod 4 = 3 Then Block += 1
            ' The sector is opened again for every block. A failure part way leaves the earlier
            ' blocks written.
            If Not OpenSector(Block \ 4, Func.GetKeyAString(Block \ 4), Result) Then Return False
            If dc_write_hex(Handle, CByte(Block), WriteData.Substring(I * 32, 32)) <> 0 Then Return Refused(Result, "dc_write_hex: block " & Block & " can't be written")
            Block += 1
        Next
        If IsBeep Then Beep()
        Return True
    End Function

    ''' <summary>
    ''' Length counts the trailers too: a data block takes the next 32 hex chars, a trailer the
    ''' next 12 as its key B. After the data ends, the rest is zeros.
    ''' </summary>
    Public Function WriteBlocks_KeyB6Bytes_Hex(ByVal startBlockIndex As UShort, ByVal Length As UShort, ByVal WriteData As String, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean Implements iMifare.WriteBlocks_KeyB6Bytes_Hex
        ' The padding is Length * 32 even though a trailer uses only 12 chars. The data can
        ' therefore never run out. Example: 5 blocks from block 4 use 32 + 32 + 32 + 12 + 32 = 140
        ' chars, and the 112 chars given are padded to 160, so block 8 receives its 4 remaining
        ' chars followed by 28 zeros.
        Dim Data As String = WriteData.PadRight(Length * 32, "0"c)
        Dim Position As Integer = 0
        For Block As Integer = startBlockIndex To startBlockIndex + Length - 1
            If Block Mod 4 = 3 Then
                ' A trailer goes through ChangeB3, which keeps key A from Func's table, so only
                ' the trailer's key B holds data.
                If Not ChangeB3(Block \ 4, Func.GetBytesFromHexString(6, Data.Substring(Position, 12)), Result, False) Then Return False
                Position += 12
            Else
                ' Block is never a trailer in this branch, so WriteBlocks_Hex with Length 1 writes
                ' exactly this block.
                If Not WriteBlocks_Hex(Block, 1, Data.Substring(Position, 32), Result, False) Then Return False
                Position += 32
            End If
        Next
        If IsBeep Then Beep()
        Return True
    End Function

    ''' <summary>
    ''' Writes an opened sector's trailer with the transport access conditions: data blocks 0,
    ''' trailer 1, so key B is read and written with key A.
    ''' </summary>
    Private Function WriteTrailer(ByVal Sector As Integer, ByVal KeyA As Byte(), ByVal KeyB As Byte(), ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        ' B0 to B3 and Bk are passed as fixed values, so every trailer written here receives the
        ' same access bytes, whatever they were before.
        If dc_changeb3(Handle, CByte(Sector), KeyA, 0, 0, 0, 1, 0, KeyB) <> 0 Then Return Refused(Message, "dc_changeb3: the trailer of sector " & Sector & " can't be written")
        If IsBeep Then Beep()
        Return True
    End Function

    ''' <summary>
    ''' Opens the sector with its table key A and writes that same key A back. Only key B changes.
    ''' </summary>
    Public Function ChangeB3(ByVal Sector As Integer, ByVal KeyB() As Byte, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean Implements iMifare.ChangeB3
        If Not OpenSector(Sector, Func.GetKeyAString(Sector), Result) Then Return False
        Return WriteTrailer(Sector, Func.GetKeyABytes(Sector), KeyB, Result, IsBeep)
    End Function

    ''' <summary>
    ''' Formatted keys go through Func.GetKeyFromFormatted. Any other type is already the 12-char
    ''' hex key.
    ''' </summary>
    Private Shared Function KeyToHex(ByVal Key As String, ByVal Type As Current.KeyType) As String
        If Type = Current.KeyType.Formatted Then Return Func.GetKeyFromFormatted(Key)
        Return Key
    End Function

    ''' <summary>
    ''' Opens the sector with the old key. It then writes the new key A together with key B from
    ''' Func's table, so a key B set earlier is kept rather than replaced. Func's key A table is not
    ''' changed here, so later reads need the caller to set the new key A.
    ''' </summary>
    Public Function ChangeKeyA(ByVal Sector As Integer, ByVal OldKeyA As String, ByVal OldKeyAType As Current.KeyType, ByVal NewKeyA As String, ByVal NewKeyAType As Current.KeyType, ByRef Message As String, ByVal IsBeep As Boolean) As Boolean Implements iMifare.ChangeKeyA
        If Not OpenSector(Sector, KeyToHex(OldKeyA, OldKeyAType), Message) Then Return False
        Return WriteTrailer(Sector, Func.GetBytesFromHexString(6, KeyToHex(NewKeyA, NewKeyAType)), Func.GetBytesFromHexString(6, Func.GetKeyBString(Sector)), Message, IsBeep)
    End Function

    Public Function FreeKeyA(ByVal Sector As Integer, ByRef Message As String, ByVal IsBeep As Boolean) As Boolean Implements iMifare.FreeKeyA
        ' The old key is taken from Func's table. The new key is the literal twelve zeros, given
        ' in Original form.
        Return ChangeKeyA(Sector, Func.GetKeyAString(Sector), Current.KeyType.Original, "000000000000", Current.KeyType.Original, Message, IsBeep)
    End Function

#End Region

#Region "CPU"

    ''' <summary>
    ''' The hex answer of a dcrf32 call that returned Code, or False with the reason.
    ''' </summary>
    Private Shared Function Answered(ByVal Code As Short, ByVal Data As System.Text.StringBuilder, ByRef ReturnData As String, ByRef Message As String, ByVal Reason As String) As Boolean
        ' On failure ReturnData keeps its previous value.
        If Code <> 0 Then Return Refused(Message, Reason)
        ReturnData = Data.ToString()
        Return True
    End Function

    Public Function SetCPU(ByVal T As CardCPU.SAMID, ByRef Message As String) As Boolean
        ' The SAMID value is passed as a byte. If dc_setcpu fails, the message gives that value as
        ' a number.
        Return dc_setcpu(Handle, CByte(T)) = 0 OrElse Refused(Message, "dc_setcpu: no SAM slot " & CInt(T))
    End Function

    Public Function CPUReset(ByRef ReturnData As String, ByRef Message As String) As Boolean
        Dim Data As New System.Text.StringBuilder(1024), Size As Byte
        ' The answer length written to Size is not used. The whole hex answer comes from the
        ' buffer.
        Return Answered(dc_cpureset_hex(Handle, Size, Data), Data, ReturnData, Message, "dc_cpureset_hex: the SAM does not answer")
    End Function

    Public Function CPUAPDU(ByVal Command As String, ByRef recData As String, ByRef Message As String) As Boolean
        Dim Data As New System.Text.StringBuilder(1024), Size As Byte
        ' The length argument counts bytes, so the hex length is halved: "0084000008" has 10
        ' chars, which is 5 bytes. A command longer than 255 bytes makes CByte throw an
        ' OverflowException instead of returning False.
        Return Answered(dc_cpuapdu_hex(Handle, CByte(Command.Length \ 2), Command, Size, Data), Data, recData, Message, "dc_cpuapdu_hex: the SAM does not answer")
    End Function

    Public Function ConfigTypeAB(ByVal T As String, ByRef Message As String) As Boolean
        ' The card type is the character code of T's first character: "A" is sent as 65.
        Return dc_config_card(Handle, CByte(Asc(T))) = 0 OrElse Refused(Message, "dc_config_card: no card type " & T)
    End Function

    Public Function DCReset(ByVal T As UInt16, ByRef Message As String) As Boolean
        ' T is passed to dc_reset as its millisecond argument.
        Return dc_reset(Handle, T) = 0 OrElse Refused(Message, "dc_reset: the reader does not answer")
    End Function

    Public Function DCProResetHex(ByRef ReturnData As String, ByRef Message As String) As Boolean
        Dim Data As New System.Text.StringBuilder(1024), Size As Byte
        Return Answered(dc_pro_resethex(Handle, Size, Data), Data, ReturnData, Message, "dc_pro_resethex: no CPU card in the field")
    End Function

    Public Function ProCommand(ByVal Command As String, ByRef ReturnData As String, ByRef Message As String) As Boolean
        Dim Data As New System.Text.StringBuilder(1024), Size As Byte
        ' Same byte count as CPUAPDU. The last argument is dc_pro_commandhex's timeout, here
        ' always 7.
        Return Answered(dc_pro_commandhex(Handle, CByte(Command.Length \ 2), Command, Size, Data, 7), Data, ReturnData, Message, "dc_pro_commandhex: the CPU card does not answer")
    End Function

    ''' <summary>
    ''' Any exception from Crypt.TripleDes, such as one for a malformed key or input, becomes a
    ''' False result with its message.
    ''' </summary>
    Public Function EncryptDES(ByVal HexKey As String, ByVal sContent As String, ByRef Result As String, ByRef Message As String) As Boolean
        Try
            Result = Crypt.TripleDes(HexKey, sContent)
            Return True
        Catch ex As Exception
            Return Refused(Message, ex.Message)
        End Try
    End Function

    Public Function EncryptDES(ByVal sContent As String, ByRef Result As String, ByRef Message As String) As Boolean
        ' The same encryption using Func.DefaultKey.
        Return EncryptDES(Func.DefaultKey, sContent, Result, Message)
    End Function

#End Region

End Class
