<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts a new card file of the dcrf32 stand-in in the field and sets every sector's stored keys
''' back to the default, since the library keeps them for the whole process.
''' </summary>
Module TestCard

    Public Const DefaultKey As String = "FFFFFFFFFFFF"
    Public Path As String

    Public Sub NewCard()
        Current.Quit()
        Path = IO.Path.Combine(IO.Path.GetTempPath(), "mifare-" & Guid.NewGuid().ToString("N") & ".txt")
        Environment.SetEnvironmentVariable("DCRF32_CARD", Path)
        For Sector As Integer = 0 To 15
            Current.SetKeyA(DefaultKey, Sector)
            Current.SetKeyB(DefaultKey, Sector)
        Next
    End Sub

    ''' <summary>
    ''' The card's 64 blocks as the card file holds them, trailers with their real keys.
    ''' </summary>
    Public Function Blocks() As String()
        Return IO.File.ReadAllLines(Path)
    End Function

    ''' <summary>
    ''' Reads blocks through the library, as a caller does after Ini.
    ''' </summary>
    Public Function Read(ByVal Block As Integer) As String
        Dim Result As String = String.Empty, CardNo As String = String.Empty
        Assert.True(Current.Ini(Result, CardNo), Result)
        Assert.True(Current.ReadBlock(Block, Result, False), Result)
        Return Result
    End Function

    Public Function Hex(ByVal Data As Byte()) As String
        Return BitConverter.ToString(Data).Replace("-", "")
    End Function

End Module
