''' <summary>
''' Static front end for a card reader: read, write, key-change and initialisation calls all go to
''' one shared iMifare instance, while the sector keys they use live in Func's per-sector cache.
''' Setting CurrentDevice replaces that instance and loads the customised KeyA into sectors 0 to 12.
''' The Initialize and AntiInitialize methods move the card's KeyA between Func.DefaultKey and the
''' cached key, using sectors 0 to 12 for one group and sector 13 for the other. ReadCardNo opens
''' the reader with Ini and always closes it with Quit.
''' </summary>
Public Class Current

    ''' <summary>
    ''' Every method in this class uses this instance. The starting value does not load the key
    ''' cache; until CurrentDevice is assigned, GetKeyAString returns Func.DefaultKey for any sector
    ''' that was not set by hand.
    ''' </summary>
    Private Shared Instance As iMifare = New MR303U()
    Public Enum KeyType
        Original
        Formatted
    End Enum

#Region "设备信息"

    Public Enum DeviceType
        MR303U
    End Enum

    Private Shared _CurrentDevice As DeviceType = DeviceType.MR303U
    Public Shared Property CurrentDevice() As DeviceType
        Get
            Return _CurrentDevice
        End Get
        Set(ByVal value As DeviceType)
            ' Each assignment, even of the same value, builds a new instance and reloads the keys.
            _CurrentDevice = value
            Select Case value
                Case DeviceType.MR303U
                    Instance = New MR303U()
                Case Else
                    Instance = New MR303U()
            End Select
            '初始化密码
            Dim AllbyteStr As String = Func.GetKeyFromFormatted(Func.CustomizedKey)
            For index = 0 To 12
                Func.SetKeyA(AllbyteStr, index)
            Next
        End Set
    End Property

#End Region

#Region "读函数"

    ''' <summary>
    ''' All read and write calls pass straight through to the device and report through the ByRef
    ''' Result string.
    ''' </summary>
    Public Shared Function ReadBlock(ByVal Block As UShort, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.ReadBlock_Hex(Block, Result, IsBeep)
    End Function

    Public Shared Function ReadSector(ByVal Sector As Short, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.ReadSector_Hex(Sector, Result, IsBeep)
    End Function

#End Region

#Region "写函数"

    Public Shared Function WriteBlocks(ByVal startBlockIndex As UShort, ByVal Length As UShort, ByVal WriteData As String, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.WriteBlocks_Hex(startBlockIndex, Length, WriteData, Result, IsBeep)
    End Function

    ''' <summary>
    ''' Uses the device's KeyB write path, not the KeyA one used by WriteBlocks.
    ''' </summary>
    Public Shared Function WriteBlocks_KeyB6Byte(ByVal startBlockIndex As UShort, ByVal Length As UShort, ByVal WriteData As String, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.WriteBlocks_KeyB6Bytes_Hex(startBlockIndex, Length, WriteData, Result, IsBeep)
    End Function

#End Region

#Region "公共函数"

    Public Shared Sub Quit()
        Instance.Quit()
    End Sub

    Public Shared Function Ini(ByRef Message As String, ByRef CardNo As String) As Boolean
        Return Instance.Ini(Message, CardNo)
    End Function

    Public Shared Sub Beep(Optional ByVal Time As Integer = 10)
        Instance.Beep(Time)
    End Sub

    Public Shared Sub SetKeyA(ByVal KeyA As String, ByVal SectorIndex As Integer)
        Func.SetKeyA(KeyA, SectorIndex)
    End Sub

    ''' <summary>
    ''' Formatted keys are padded on the left with "0" to six characters, and only the first six are
    ''' used. Each character becomes its two-digit hex code: "1234" becomes "001234" and then
    ''' "303031323334". Original keys are passed on as they are, and Func pads them on the right to
    ''' 12 characters.
    ''' </summary>
    Public Shared Sub SetKeyA(ByVal KeyA As String, ByVal SectorIndex As Integer, ByVal KeyType As KeyType)
        Select Case KeyType
            Case KeyType.Formatted
                Dim tempKeyAStr As String = KeyA.PadLeft(6, "0")
                Dim CorrectKeyA As String = String.Empty
                For index = 0 To 5
                    CorrectKeyA &=
                        Hex(Asc(tempKeyAStr.Substring(index, 1))).PadLeft(2, "0"c)
                Next
                Func.SetKeyA(CorrectKeyA, SectorIndex)

            Case KeyType.Original
                Func.SetKeyA(KeyA, SectorIndex)
        End Select
    End Sub

    Public Shared Sub SetKeyB(ByVal KeyB As String, ByVal SectorIndex As Integer)
        Func.SetKeyB(KeyB, SectorIndex)
    End Sub

    Public Shared Function ChangeB3(ByVal Sector As Short, ByVal KeyB As Byte(), ByRef Result As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.ChangeB3(Sector, KeyB, Result, IsBeep)
    End Function

    Public Shared Function ChangeKeyA(ByVal Sector As Integer, ByVal OldKeyA As String, ByVal OldKeyAType As KeyType, ByVal NewKeyA As String, ByVal NewKeyAType As KeyType, ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.ChangeKeyA(Sector, OldKeyA, OldKeyAType, NewKeyA, NewKeyAType, Message, IsBeep)
    End Function

    ''' <summary>
    ''' The old key is the cached KeyA for the sector, already in hex form. The new key is treated
    ''' as Formatted and converted to hex.
    ''' </summary>
    Public Shared Function ChangeKeyA(ByVal Sector As Integer, ByVal NewKeyA As String, ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        Dim OldKeyA As String = Func.GetKeyAString(Sector)
        Return Instance.ChangeKeyA(Sector, OldKeyA, KeyType.Original, NewKeyA, KeyType.Formatted, Message, IsBeep)

    End Function

    Public Shared Function FreeKeyA(ByVal Sector As Integer, ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.FreeKeyA(Sector, Message, IsBeep)
    End Function

    ''' <summary>
    ''' Finally runs Quit after success, after a failed Ini and after an exception. Only an
    ''' exception clears CardNo; a failed Ini leaves CardNo and Message as Ini set them.
    ''' </summary>
    Public Shared Function ReadCardNo(ByRef Message As String, ByRef CardNo As String) As Boolean
        Try
            If Not Ini(Message, CardNo) Then Return False
            Beep()
            Return True

        Catch ex As Exception
            CardNo = String.Empty
            Message = ex.Message
            Return False

        Finally
            Quit()
        End Try
    End Function

    ''' <summary>
    ''' Changes KeyA in sectors 0 to 12 from DefaultKey to the cached key. It stops at the first
    ''' failure, so sectors before it keep the new key, and Message holds the text from the failing
    ''' call. Beeping is off for each sector, and there is at most one beep at the end.
    ''' </summary>
    Public Shared Function InitializeAccession(ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        Dim Result As Boolean = False

        For sectorIndex = 0 To 12
            Result = Instance.ChangeKeyA(sectorIndex, Func.DefaultKey, KeyType.Original, Func.GetKeyAString(sectorIndex), KeyType.Original, Message, False)
            If Not Result Then Return False
        Next

        If IsBeep Then Instance.Beep()

        Return True
    End Function

    ''' <summary>
    ''' The reverse of InitializeAccession: it returns KeyA in sectors 0 to 12 from the cached key
    ''' to DefaultKey. A failure partway leaves some sectors already reset.
    ''' </summary>
    Public Shared Function AntiInitializeAccession(ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        Dim Result As Boolean = False

        For sectorIndex = 0 To 12
            Result = Instance.ChangeKeyA(sectorIndex, Func.GetKeyAString(sectorIndex), KeyType.Original, Func.DefaultKey, KeyType.Original, Message, False)
            If Not Result Then Return False
        Next

        If IsBeep Then Instance.Beep()

        Return True
    End Function

    ''' <summary>
    ''' Sector 13 is handled on its own with one ChangeKeyA call, so IsBeep is passed through to it
    ''' directly.
    ''' </summary>
    Public Shared Function InitializeConsumption(ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.ChangeKeyA(13, Func.DefaultKey, KeyType.Original, Func.GetKeyAString(13), KeyType.Original, Message, IsBeep)
    End Function

    Public Shared Function AntiInitializeConsumption(ByRef Message As String, ByVal IsBeep As Boolean) As Boolean
        Return Instance.ChangeKeyA(13, Func.GetKeyAString(13), KeyType.Original, Func.DefaultKey, KeyType.Original, Message, IsBeep)
    End Function


#End Region

End Class
