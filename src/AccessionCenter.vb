Imports Mifare.Entity

Public Class AccessionCenter
    ''' <summary>
    ''' 初始化Mifare卡
    ''' </summary>
    Public Shared Function InitializeAccession(ByRef Message As String, IsBeep As Boolean) As Boolean
        Dim HResult As Boolean = False
        Dim HCardNo As String = String.Empty

        If Not Current.Ini(Message, HCardNo) Then Return False

        For I As Integer = 0 To 12
            HResult = Current.ChangeKeyA(I, Func.DefaultKey, Current.KeyType.Original, Func.GetKeyAString(I), Current.KeyType.Original, Message, False)

            If Not HResult Then
                Current.Quit()
                Return False
            End If
        Next

        ' A freshly constructed Person is written, so the card receives whatever field values
        ' Person's constructor leaves; Write_Person opens and closes its own session with Ini and
        ' Quit.
        Dim HPerson As New Person

        If Not Write_Person(HPerson, Message, IsBeep) Then Return False

        Current.Quit()
        Return True
    End Function

    ''' <summary>
    ''' 写入人员信息
    ''' </summary>
    Public Shared Function Write_Person(En As Person, ByRef Message As String, IsBeep As Boolean) As Boolean
        ' One 16-byte buffer is reused and cleared for each record, and every record is turned
        ' into 32 hex digits before it is written.
        Dim BArray(15) As Byte
        Dim FPCount As Integer
        Dim F1 As String

        Try
            Dim HResult As String = String.Empty
            Dim HCardNo As String = String.Empty
            Dim Message1 As String = String.Empty

            If Not Current.Ini(HResult, HCardNo) Then Throw New Exception(HResult)

            Dim BKey As Byte()
            Dim I, j As Integer
            Dim B As Byte()
            Dim FP As Byte()

            '用户基本信息
            FPCount = 0
            HResult = String.Empty

            ' Record one starts with the bytes Func.GetBytesFromUInteger gives for UserID; byte 4
            ' is set after the copy, so only the first four copied bytes survive if more are
            ' returned.
            BKey = Func.GetBytesFromUInteger(En.UserID)

            Array.Copy(BKey, 0, BArray, 0, BKey.Length)

            BArray(4) = IIf(En.UserEnabled, 1, 0)
            BArray(5) = En.BypassTimeZoneLevel

            ' Offsets 6 to 15 hold the first ten characters of PersonalPassword as character
            ' codes; a shorter password is zero-filled and a longer one is cut, so "1234" gives 31
            ' 32 33 34 and then six zeros.
            For I = 0 To 9
                If En.PersonalPassword.Length - 1 >= I Then
                    BArray(I + 6) = Asc(En.PersonalPassword.Chars(I))
                Else
                    BArray(I + 6) = 0
                End If
            Next

            For j = 0 To BArray.Length - 1
                ' Hex drops leading zeros and PadLeft restores them, so byte 10 becomes "0A"
                ' rather than "A" and each byte is exactly two digits.
                HResult &= Hex(BArray(j)).PadLeft(2, "0")
            Next

            '快速访问设置
            Array.Clear(BArray, 0, BArray.Length)
            ' Record two holds the user type at 0 and the expiry flag at 5, then the from and to
            ' year (last two digits), month and day, then the from and to hour and minute; bytes 1
            ' to 4 stay zero from the Clear.
            BArray(0) = En.UserType

            BArray(5) = IIf(En.CheckExpire, 1, 0)
            BArray(6) = En.ExpireFrom.Year Mod 100
            BArray(7) = En.ExpireFrom.Month
            BArray(8) = En.ExpireFrom.Day
            BArray(9) = En.ExpireTo.Year Mod 100
            BArray(10) = En.ExpireTo.Month
            BArray(11) = En.ExpireTo.Day
            BArray(12) = En.ExpireFrom.Hour
            BArray(13) = En.ExpireFrom.Minute
            BArray(14) = En.ExpireTo.Hour
            BArray(15) = En.ExpireTo.Minute
            For j = 0 To BArray.Length - 1
                HResult &= Hex(BArray(j)).PadLeft(2, "0")
            Next

            ' HResult now holds both records, 64 hex digits, handed to WriteBlocks with 1 and 2;
            ' on failure its message is thrown and reported through the Catch.
            If Not Current.WriteBlocks(1, 2, HResult, Message1, False) Then Throw New Exception(Message1)

            '卡号
            Array.Clear(BArray, 0, BArray.Length)
            HResult = String.Empty

            ' An empty or missing CardNo is stored back on the caller's Person as "0", so the
            ' parse below always has input.
            If String.IsNullOrEmpty(En.CardNo) Then
                En.CardNo = "0"
            End If

            ' CULng parses the decimal card number and the hex is padded to 16 digits, giving
            ' eight big-endian bytes: "1000" becomes 00000000000003E8, ending in 03 E8.
            ' Non-numeric or negative text throws and lands in the Catch.
            F1 = Hex(CULng(En.CardNo)).PadLeft(16, "0")
            For j = 0 To 7
                BArray(j) = Convert.ToByte(F1.Substring(2 * j, 2), 16)
            Next
            BArray(8) = En.Group01
            BArray(9) = En.Group02
            BArray(10) = En.Group03
            BArray(11) = En.Group04

            '指纹个数
            If Not IsNothing(En.FPList) Then
                For Each FP In En.FPList
                    If IsNothing(FP) Then
                        Continue For
                    Else
                        FPCount += 1
                    End If
                Next

                If FPCount > 2 Then FPCount = 2
                BArray(12) = FPCount
            Else
                BArray(12) = 0
            End If
            BArray(14) = En.TerminalGroup
            For j = 0 To BArray.Length - 1
                HResult &= Hex(BArray(j)).PadLeft(2, "0")
            Next

            If Not Current.WriteBlocks(4, 1, HResult, Message1, False) Then Throw New Exception(Message1)

            '写工号
            Array.Clear(BArray, 0, BArray.Length)
            HResult = String.Empty
            ' The bytes returned for EmployeeID with length 10 fill the start of the record and
            ' the rest stays zero.
            BKey = Func.GetBytesFromString(En.EmployeeID, 10)
            Array.Copy(BKey, 0, BArray, 0, BKey.Length)
            For j = 0 To BArray.Length - 1
                HResult &= Hex(BArray(j)).PadLeft(2, "0")
            Next
            If Not Current.WriteBlocks(6, 1, HResult, Message1, False) Then Throw New Exception(Message1)

            '写姓名
            Array.Clear(BArray, 0, BArray.Length)
            HResult = String.Empty
            ' The loop reads indexes 0 to 31, so GetBytesFromString must return at least 32 bytes
            ' for Name; all 64 hex digits go out with 8 and 2.
            BKey = Func.GetBytesFromString(En.Name, 32)
            For I = 0 To 31
                HResult &= Hex(BKey(I)).PadLeft(2, "0")
            Next

            If Not Current.WriteBlocks(8, 2, HResult, Message1, False) Then Throw New Exception(Message1)

            '获取指纹
            HResult = String.Empty

            ' FPCount above zero implies FPList is not Nothing, so AndAlso keeps Count from being
            ' read on a null list.
            If FPCount > 0 AndAlso En.FPList.Count > 0 Then
                Dim FPIndex As Integer = 0
                For Each B In En.FPList
                    If IsNothing(B) Then
                        Continue For
                    Else
                        FPIndex += 1
                    End If

                    Dim BLength As Integer = 256 '模板长度
                    Dim H As New System.Text.StringBuilder

                    ' Each of the first two non-null templates gives at most 256 bytes as hex,
                    ' right-filled with "0" to exactly 512 digits; a 100-byte template gives 200
                    ' digits plus 312 zeros. A third non-null entry ends the loop.
                    If FPIndex = 1 Then
                        If B.Length < BLength Then BLength = B.Length

                        For I = 0 To BLength - 1
                            H.Append(Hex(B(I)).PadLeft(2, "0"))
                        Next

                        HResult = H.ToString.PadRight(512, "0")
                    ElseIf FPIndex = 2 Then
                        If B.Length < BLength Then BLength = B.Length

                        For I = 0 To BLength - 1
                            H.Append(Hex(B(I)).PadLeft(2, "0"))
                        Next

                        Dim F As String = H.ToString.PadRight(512, "0")

                        HResult &= F
                    Else
                        Exit For
                    End If
                Next

                '写指纹
                Select Case FPCount
                    ' The second argument is 19 for one template and 38 for two, matching the 512
                    ' or 1024 digits in HResult.
                    Case 1
                        If Not Current.WriteBlocks_KeyB6Byte(12, 19, HResult, Message1, False) Then Throw New Exception(Message1)
                    Case 2
                        If Not Current.WriteBlocks_KeyB6Byte(12, 38, HResult, Message1, False) Then Throw New Exception(Message1)
                End Select
            End If

            ' The beep happens before Quit, while the reader session is still open.
            If IsBeep Then Current.Beep(10)
            Current.Quit()

            Return True
        Catch ex As Exception
            ' Every failure here, Ini's included, closes the session and hands the exception text
            ' to the caller's Message.
            Current.Quit()
            Message = ex.Message
            Return False
        End Try
    End Function
End Class
