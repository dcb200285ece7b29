' Configures the offline card layout, initializes and resets MIFARE cards for users and admins,
' and writes their records. It works through the shared Current reader object. SectorIndex and
' KeyA are shared by every method: they set which sectors are touched and which key A is
' registered or written. Each card operation calls Current.Ini first and releases the card through
' Current.Quit in a Finally block, so the card is freed on success, on an early False return and
' on an exception. User cards span six sectors starting at SectorIndex; admin cards span two.
Imports Mifare.OffLine

Public Class OffLineCardCenter
    ''' <summary>
    ''' First sector of the card area. The six-sector key loops and the block writes (SectorIndex *
    ''' 4) are based on it.
    ''' </summary>
    Private Shared SectorIndex As UShort = 1
    Private Shared KeyA As String = "ABC123"
    ''' <summary>
    ''' Sets the starting sector, then registers the current KeyA as Formatted for that sector and
    ''' the next five. A negative SectorNo throws when it is converted to UShort.
    ''' </summary>
    Public Shared Sub SetSectorNo(ByVal SectorNo As Integer)
        SectorIndex = SectorNo
        For i As Integer = SectorNo To SectorNo + 5
            Current.SetKeyA(KeyA, i, Current.KeyType.Formatted)
        Next
    End Sub

    ''' <summary>
    ''' Changes key A of six consecutive sectors from Func.DefaultKey to KeyA. It stops at the first
    ''' failure and appends the failing sector number to Message. Sectors changed before the failure
    ''' are not rolled back.
    ''' </summary>
    Public Shared Function InitializeUserCard(ByRef Message As String) As Boolean
        Try
            Dim Result As String = String.Empty
            If Not Current.Ini(Message, Result) Then Return False
            For i As Integer = SectorIndex To SectorIndex + 5
                If Not Current.ChangeKeyA(i, Func.DefaultKey, Current.KeyType.Original, KeyA, Current.KeyType.Formatted, Message, False) Then
                    Message &= " SectorIndex:" & i
                    Return False
                End If
            Next
            Current.Beep(10)
        Catch ex As Exception
            Message = ex.Message : Return False
        Finally
            Current.Quit()
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Reverses InitializeUserCard by changing key A of the same six sectors from KeyA back to
    ''' Func.DefaultKey.
    ''' </summary>
    Public Shared Function AntiInitializeUserCard(ByRef Message As String) As Boolean
        Try
            Dim Result As String = String.Empty
            If Not Current.Ini(Message, Result) Then Return False
            For i As Integer = SectorIndex To SectorIndex + 5
                If Not Current.ChangeKeyA(i, KeyA, Current.KeyType.Formatted, Func.DefaultKey, Current.KeyType.Original, Message, False) Then
                    Message &= " SectorIndex:" & i
                    Return False
                End If
            Next
            Current.Beep(10)
        Catch ex As Exception
            Message = ex.Message : Return False
        Finally
            Current.Quit()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same as InitializeUserCard, but only for the two sectors that UpdateAdminCard writes to.
    ''' </summary>
    Public Shared Function InitializeAdminCard(ByRef Message As String) As Boolean
        Try
            Dim Result As String = String.Empty
            If Not Current.Ini(Message, Result) Then Return False
            For i As Integer = SectorIndex To SectorIndex + 1
                If Not Current.ChangeKeyA(i, Func.DefaultKey, Current.KeyType.Original, KeyA, Current.KeyType.Formatted, Message, False) Then
                    Message &= " SectorIndex:" & i
                    Return False
                End If
            Next
            Current.Beep(10)
        Catch ex As Exception
            Message = ex.Message : Return False
        Finally
            Current.Quit()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the two admin sectors from KeyA to Func.DefaultKey.
    ''' </summary>
    Public Shared Function AntiInitializeAdminCard(ByRef Message As String) As Boolean
        Try
            Dim Result As String = String.Empty
            If Not Current.Ini(Message, Result) Then Return False
            For i As Integer = SectorIndex To SectorIndex + 1
                If Not Current.ChangeKeyA(i, KeyA, Current.KeyType.Formatted, Func.DefaultKey, Current.KeyType.Original, Message, False) Then
                    Message &= " SectorIndex:" & i
                    Return False
                End If
            Next
            Current.Beep(10)
        Catch ex As Exception
            Message = ex.Message : Return False
        Finally
            Current.Quit()
        End Try
        Return True
    End Function

    Public Shared Sub UpdateKeyA(ByVal NewKey As String)
        ' Left-pads the key to six characters, so "42" becomes "000042". A longer key is kept
        ' unchanged. The new key is then registered for the six user sectors.
        KeyA = NewKey.PadLeft(6, "0"c)
        For i As Integer = SectorIndex To SectorIndex + 5
            Current.SetKeyA(KeyA, i, Current.KeyType.Formatted)
        Next
    End Sub

    ''' <summary>
    ''' Passes straight through to Current.ReadCardNo, without the Ini and Quit pair that the other
    ''' card methods use.
    ''' </summary>
    Public Shared Function ReadCardNo(ByRef Message As String, ByRef CardNo As String) As Boolean
        Return Current.ReadCardNo(Message, CardNo)
    End Function

    Public Shared Function UpdateUserCard(ByVal En As OfflineUser, ByRef Message As String) As Boolean
        Try
            Dim Result As String = String.Empty
            If Not Current.Ini(Message, Result) Then Return False
            Dim Str As String
            ' 288 bytes fill the 18 sixteen-byte blocks written below.
            Dim B(287) As Byte
            ' Byte 0 = 2 marks a user record; UpdateAdminCard writes 1 instead.
            B(0) = &H2
            SetUInt32IntoBytes(B, 1, En.UserID)
            ' Builds the flag byte as a bit string, prepending each flag. Bits 0-3 hold the verify
            ' mode, bit 4 AllDoorAllowed, bit 5 CheckDoorTimes and bit 6 CheckExpire. Example:
            ' expire on, door times off, all doors on, Card gives "1010001", which is 81.
            If En.VerifyMode = OfflineUser.VerifyType.Card Then
                Str = "0001"
            ElseIf En.VerifyMode = OfflineUser.VerifyType.CardAndPassword Then
                Str = "0011"
            Else
                Str = "0000"
            End If
            If En.AllDoorAllowed Then
                Str = "1" & Str
            Else
                Str = "0" & Str
            End If
            If En.CheckDoorTimes Then
                Str = "1" & Str
            Else
                Str = "0" & Str
            End If
            If En.CheckExpire Then
                Str = "1" & Str
            Else
                Str = "0" & Str
            End If
            B(5) = Convert.ToByte(Str, 2)
            ' Stores up to six password characters as ASCII codes in bytes 6-11.
            If Not String.IsNullOrEmpty(En.PersonalPassword) Then
                For i As Integer = 0 To En.PersonalPassword.Length - 1
                    If i = 6 Then Exit For
                    Str = En.PersonalPassword.Substring(i, 1)
                    B(6 + i) = CByte(Asc(Str))
                Next
            End If
            If En.CheckDoorTimes Then SetShortIntoBytes(B, 12, CType(En.DoorTimes, UShort))
            ' Stores the first 16 allowed doors in bytes 16-31.
            If En.AllowedDoorList.Count > 0 Then
                For i As Integer = 0 To En.AllowedDoorList.Count - 1
                    If i = 16 Then Exit For
                    B(16 + i) = CType(En.AllowedDoorList(i), Byte)
                Next
            End If
            ' Stores up to eight denied doors in bytes 32-39.
            If En.NotAllowedDoorList.Count > 0 Then
                For i As Integer = 0 To En.NotAllowedDoorList.Count - 1
                    If i = 8 Then Exit For
                    B(32 + i) = CType(En.NotAllowedDoorList(i), Byte)
                Next
            End If
            If En.CheckExpire Then
                With En
                    ' The year is stored as an offset from 2000. A year before 2000 makes the Byte
                    ' conversion throw, and the Catch then reports it in Message.
                    B(40) = CType(.ExpireDate.Year - 2000, Byte)
                    B(41) = CType(.ExpireDate.Month, Byte)
                    B(42) = CType(.ExpireDate.Day, Byte)
                    B(43) = CType(.ExpireDate.Hour, Byte)
                    B(44) = CType(.ExpireDate.Minute, Byte)
                End With

            End If
            ' The checksum is computed over bytes 0-46 before the extra door list is filled in, so
            ' bytes 48 and up are outside it.
            B(47) = GetCheckSum(B)
            ' Allowed doors 17 and later go into bytes 48-287. The cap at index 256 gives exactly
            ' 240 extra slots, for 256 doors in total.
            If En.AllowedDoorList.Count > 16 Then
                For i As Integer = 16 To En.AllowedDoorList.Count - 1
                    If i = 256 Then Exit For
                    B(48 + i - 16) = CType(En.AllowedDoorList(i), Byte)
                Next
            End If

            ' Hex(5) yields "5", so each byte is padded to two characters, giving 576 hex
            ' characters.
            Dim HexData As String = String.Empty
            For i As Integer = 0 To B.Length - 1
                HexData &= Hex(B(i)).PadLeft(2, "0"c)
            Next
            If Not Current.WriteBlocks(SectorIndex * 4, 18, HexData, Message, True) Then Return False
            Return True
        Catch ex As Exception
            Message = ex.Message : Return False
        Finally
            Current.Quit()
        End Try
    End Function

    Public Shared Function UpdateAdminCard(ByVal En As OffLineAdmin, ByRef Message As String) As Boolean
        Try
            Dim Result As String = String.Empty
            If Not Current.Ini(Message, Result) Then Return False
            ' 96 bytes fill six blocks, which is two of the sectors that InitializeAdminCard keys.
            Dim B(95) As Byte
            B(0) = &H1
            If Not String.IsNullOrEmpty(En.KeyA) Then
                For i As Integer = 0 To En.KeyA.Length - 1
                    If i = 6 Then Exit For
                    ' Byte 1 is left zero. Up to six key characters go into bytes 2-7.
                    B(2 + i) = CByte(Asc(En.KeyA.Substring(i, 1)))
                Next
            End If
            B(8) = CType(En.SectorNo, Byte)
            B(9) = CType(En.DoorNo, Byte)
            SetShortIntoBytes(B, 10, CType(En.DoorOpenTime, UShort)) '10-11
            B(12) = CType(En.DoorManagement, Byte)
            If Not String.IsNullOrEmpty(En.CommonPassword) Then
                For i As Integer = 0 To En.CommonPassword.Length - 1
                    If i = 6 Then Exit For
                    B(16 + i) = CByte(Asc(En.CommonPassword.Substring(i, 1)))
                Next
            End If
            If En.UpdateDatetime Then
                With En
                    B(22) = CType(.DateTime.Year - 2000, Byte)
                    B(23) = CType(.DateTime.Month, Byte)
                    B(24) = CType(.DateTime.Day, Byte)
                    B(25) = CType(.DateTime.Hour, Byte)
                    B(26) = CType(.DateTime.Minute, Byte)
                    B(27) = CType(.DateTime.Second, Byte)
                End With
            End If
            ' Byte 28 holds 200 when the blacklist is to be cleared; otherwise it holds the sector
            ' after SectorIndex.
            If En.ClearBlackUserIDList Then
                B(28) = 200
            Else
                B(28) = CType(SectorIndex + 1, Byte)
            End If
            B(47) = GetCheckSum(B)
            ' Stores up to 12 blacklisted user IDs as four bytes each, in bytes 48-95. This is
            ' outside the checksum, which is computed just above.
            If En.BlackUserIDList.Count > 0 Then
                For i As Integer = 0 To En.BlackUserIDList.Count - 1
                    If i = 12 Then Exit For
                    SetUInt32IntoBytes(B, 48 + i * 4, En.BlackUserIDList(i))
                Next
            End If

            Dim HexData As String = String.Empty
            For i As Integer = 0 To B.Length - 1
                HexData &= Hex(B(i)).PadLeft(2, "0"c)
            Next
            If Not Current.WriteBlocks(SectorIndex * 4, 6, HexData, Message, True) Then Return False

            Return True
        Catch ex As Exception
            Message = ex.Message : Return False
        Finally
            Current.Quit()
        End Try
    End Function

    ''' <summary>
    ''' The parameter hides the shared KeyA field, so the field is left unchanged. Only the one
    ''' sector at SectorIndex is registered, using the two-argument overload.
    ''' </summary>
    Public Shared Sub SetKeyA(ByVal KeyA As String)
        Current.SetKeyA(KeyA, SectorIndex)
    End Sub

#Region "Private Functions"
    ''' <summary>
    ''' Adds bytes 0-46, then adds bytes 32-46 a second time, inverts all bits and adds 0x35 mod
    ''' 256. Example: a sum of 0x12 inverts to 0xFFFFFFED, and 0xED + 0x35 = 0x122, so the result is
    ''' 0x22.
    ''' </summary>
    Private Shared Function GetCheckSum(ByVal B() As Byte) As Byte
        Dim Sum As UInt32 = 0
        For i As Integer = 0 To 46
            Sum += B(i)
        Next
        For i As Integer = 32 To 46
            Sum += B(i)
        Next
        Sum = Not Sum
        ' UInt32 plus an Integer literal widens to Long in Visual Basic, so adding 0x35 to an
        ' inverted sum near the UInt32 maximum does not overflow.
        Return CType((Sum + &H35) Mod 256, Byte)
    End Function
#End Region
End Class
