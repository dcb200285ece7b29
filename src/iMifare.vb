''' <summary>
''' Call this before any other member, as every card method in OffLineCardCenter does.
''' </summary>
Interface iMifare

    'This must be executed first when program begins
    Function Ini(ByRef Result As String, ByRef CardNo As String) As Boolean

    Function ReadBlock_Hex(ByVal Block As UShort, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean

    Function ReadSector_Hex(ByVal Sector As UShort, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean

    ''' <summary>
    ''' How many 16byte blocks to write, this function does not fill 00 automatically and does not erase
    ''' </summary>
    Function WriteBlocks_Hex(ByVal startBlockIndex As UShort, ByVal Length As UShort, ByVal WriteData As String, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean

    ''' <summary>
    ''' Free Card,Reset
    ''' </summary>
    Sub Quit()

    ''' <summary>
    ''' First change B3 of a sector mannually by KeyA, now KeyB of the sector is 6bytes
    ''' </summary>
    Function ChangeB3(ByVal Sector As Integer, ByVal KeyB() As Byte, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean

    Function WriteBlocks_KeyB6Bytes_Hex(ByVal startBlockIndex As UShort, ByVal Length As UShort, ByVal WriteData As String, ByRef Result As String, ByVal IsBeep As Boolean) As Boolean

    ''' <summary>
    ''' Time defaults to 10, the value every card method passes.
    ''' </summary>
    Sub Beep(Optional ByVal Time As Integer = 10)

    ''' <summary>
    ''' Each key has its own KeyType, so one call can move a sector between the Original and
    ''' Formatted key forms, as the initialize and reset methods do.
    ''' </summary>
    Function ChangeKeyA(ByVal Sector As Integer, ByVal OldKeyA As String, ByVal OldKeyAType As Current.KeyType, ByVal NewKeyA As String, ByVal NewKeyAType As Current.KeyType, ByRef Message As String, ByVal IsBeep As Boolean) As Boolean

    ''' <summary>
    ''' Clear KeyA to 000000
    ''' </summary>
    Function FreeKeyA(ByVal Sector As Integer, ByRef Message As String, ByVal IsBeep As Boolean) As Boolean

End Interface
