''' <summary>
''' A caller's part: reads the card's number, prepares the card as an offline user card, writes
''' the user given as "Example USERID PASSWORD" and reads the first sector back.
''' </summary>
Module Program

    Function Main(ByVal Args As String()) As Integer
        Dim Message As String = String.Empty, CardNo As String = String.Empty, Data As String = String.Empty
        Dim User As New OffLine.OfflineUser With {.VerifyMode = OffLine.OfflineUser.VerifyType.CardAndPassword}
        If Args.Length > 0 Then User.UserID = CUInt(Args(0))
        If Args.Length > 1 Then User.PersonalPassword = Args(1)

        If Not Current.ReadCardNo(Message, CardNo) Then Return Failed("ReadCardNo", Message)
        Console.WriteLine("card number: " & CardNo)

        OffLineCardCenter.SetSectorNo(1)
        If Not OffLineCardCenter.InitializeUserCard(Message) Then Return Failed("InitializeUserCard", Message)
        If Not OffLineCardCenter.UpdateUserCard(User, Message) Then Return Failed("UpdateUserCard", Message)
        Console.WriteLine("user " & User.UserID & " written")

        If Not Current.Ini(Message, CardNo) Then Return Failed("Ini", Message)
        Dim Read As Boolean = Current.ReadSector(1, Data, False)
        Current.Quit()
        If Not Read Then Return Failed("ReadSector", Data)
        Console.WriteLine("sector 1: " & Data)
        Return 0
    End Function

    Private Function Failed(ByVal Job As String, ByVal Message As String) As Integer
        Console.WriteLine(Job & " failed: " & Message)
        Return 1
    End Function

End Module
