''' <summary>
''' Builds a 32-byte consumption record and passes it to WriteBlocks starting at SectorIndex × 4,
''' which is 52. Bytes 0 to 15 carry flags, expiry, balance and user ID with a checksum at 15, and
''' bytes 16 to 31 carry a write time, the balance again and a checksum at 31. The shared
''' ConsumptionType decides whether the balance is stored in hundredths or as a count, and it
''' applies to every later UpdateCard call, so it must be set first. UpdateCard opens its own
''' session with Ini and closes it with Quit in Finally.
''' </summary>
Public Class ConsumeCenter

#Region ""

    '2 3 类型 只能有一种类型能用
    Public Enum AccountType As Integer
        Money = 0       '金额(00)
        Times = 1       '次数(01)
    End Enum

#End Region

#Region ""

    Private Shared ReadOnly SectorIndex As UInt16 = 13
    Private Shared _ConsumptionType As AccountType = AccountType.Money

#End Region

#Region ""

    '获取卡号
    Public Shared Function ReadCardNo(ByRef Message As String, ByRef CardNo As String) As Boolean
        Return Current.ReadCardNo(Message, CardNo)
    End Function

    '更新人员信息
    Public Shared Function UpdateCard(ByVal En As Entity.Consumption, ByRef Message As String) As Boolean
        Try
            Dim Str As String = String.Empty
            If Not Current.Ini(Message, Str) Then Return False

            Dim HC As Byte()
            HC = New Byte(31) {}

            '有效、时限
            HC(0) = 1       '插入时自动修改
            ' Byte 1 is a bit set: 1 for enabled, plus 2 when expiry is checked, so 3 means both.
            If En.IsEnabled Then HC(1) = 1
            If En.IsCheckExpiration Then HC(1) += 2
            ' Years before 2000 or after 2255 overflow CByte, and the exception becomes a False
            ' return carrying its message.
            HC(2) = CByte(En.DateOfExpiration.Year - 2000)
            HC(3) = CByte(En.DateOfExpiration.Month)
            HC(4) = CByte(En.DateOfExpiration.Day)
            HC(5) = CByte(En.DateOfExpiration.Hour)
            HC(6) = CByte(En.DateOfExpiration.Minute)

            '余额
            Select Case _ConsumptionType
                Case AccountType.Money
                    ' Money stores hundredths, so a Value of 12.34 is written as 1234; Times
                    ' stores the value as a count.
                    Func.SetUInt32IntoBytes(HC, 7, CUInt(En.Value * 100))
                Case AccountType.Times
                    Func.SetUInt32IntoBytes(HC, 7, CUInt(En.Value))
            End Select

            Func.SetUInt32IntoBytes(HC, 11, En.UserID)
            ' This checksum covers bytes 0 to 14, so it must come after every first-half byte is
            ' set.
            HC(15) = GetCheckSum(HC, 0)

            Func.SetUInt32IntoBytes(HC, 16, 0UI)
            ' The second half stamps the write time from the local clock, and the balance is
            ' repeated at 26 so both halves carry it.
            HC(20) = CByte(Now.Year - 2000)
            HC(21) = CByte(Now.Month)
            HC(22) = CByte(Now.Day)
            HC(23) = CByte(Now.Hour)
            HC(24) = CByte(Now.Minute)
            HC(25) = CByte(Now.Second)

            Select Case _ConsumptionType
                Case AccountType.Money
                    Func.SetUInt32IntoBytes(HC, 26, CUInt(En.Value * 100))
                Case AccountType.Times
                    Func.SetUInt32IntoBytes(HC, 26, CUInt(En.Value))
            End Select
            HC(30) = 0

            HC(31) = GetCheckSum(HC, 16)

            Dim F As String = String.Empty
            For I As Integer = 0 To HC.Length - 1
                F &= Hex(HC(I)).PadLeft(2, "0")
            Next

            If Not Current.WriteBlocks(SectorIndex * 4, 2, F, Message, True) Then Return False
            Return True
        Catch ex As Exception
            Message = ex.Message
            Return False
        Finally
            Current.Quit()
        End Try
    End Function

    Public Shared Sub SetKeyA(ByVal KeyA As String)
        Current.SetKeyA(KeyA, SectorIndex)
    End Sub

#End Region

#Region " 期刷金额(类型:只能有一种类型能用) "

    ''' <summary>
    ''' Shared across the process: setting it changes how every later UpdateCard stores Value.
    ''' </summary>
    Public Shared Property ConsumptionType() As AccountType
        Get
            Return _ConsumptionType
        End Get
        Set(ByVal Value As AccountType)           '类型:只能有一种类型能用
            _ConsumptionType = Value
        End Set
    End Property

#End Region

#Region " ... "

    ''' <summary>
    ''' 获取校验 和
    ''' </summary>
    Private Shared Function GetCheckSum(ByVal B() As Byte, ByVal startIndex As Integer) As Byte
        ' Adds bytes start to start+14, then bytes start to start+9 a second time, inverts the
        ' 32-bit sum and adds 2013 modulo 256; the result equals (2012 − sum) mod 256, so fifteen
        ' zero bytes give 220 (DC).
        Dim Sum As UInt32 = 0
        For I As Integer = startIndex To startIndex + 14    '余额(0)备份余额(16)
            Sum += B(I)
        Next
        For I As Integer = startIndex To startIndex + 9
            Sum += B(I)
        Next
        Sum = Not Sum
        ' Sum + 2013 widens to Long, so the inverted value cannot overflow before Mod.
        Return CByte(((Sum + 2013) Mod 256))
    End Function

    '获取字节
    Private Shared Function GetBytes(ByVal BLength As Integer, ByVal ReadStr As String) As Byte()
        Dim BytesR(BLength - 1) As Byte
        For I As Integer = 0 To BytesR.Length - 1
            BytesR(I) = Convert.ToByte(ReadStr.Substring(I * 2, 2), 16)
        Next
        Return BytesR
    End Function

#End Region

End Class
