''' <summary>
''' Declares entry points of a native DLL for building and sending content to a screen controller.
''' The layout calls share ids: AddScreen takes a screen id, program calls add a ShowID under it,
''' and shape calls add a ShapeID under both. Together they address one element. The class holds no
''' state and adds no checks, so every call goes straight to native code with the caller's values.
''' </summary>
Friend Class HuiDuLED

    ''' <summary>
    ''' Declare statements with no charset modifier marshal String arguments as ANSI, so text passed
    ''' here and to the font and text calls is converted from .NET Unicode.
    ''' </summary>
    Public Declare Function Huidu_InitDll Lib "Huidu_dll.dll" (ByVal ScreenID As Integer, ByVal nType As UInt32, ByVal pBuf As String, ByVal Buf_Size As Integer) As Integer
    Public Declare Function Huidu_FreeDLLResource Lib "Huidu_dll.dll" () As Boolean
    Public Declare Function Huidu_SetBaudrate Lib "Huidu_dll.dll" (ByVal nScreenID As Integer, ByVal nType As UInt32) As Boolean
    Public Declare Function Huidu_TestInstruction Lib "Huidu_dll.dll" (ByVal nScreenID As Integer, ByVal nType As UInt32) As Boolean
    ''' <summary>
    ''' Alias binds this shorter VB name to the export Huidu_SetLuminance. The value, check and time
    ''' parameters come in three groups plus one leading value.
    ''' </summary>
    Public Declare Function Huidu_SetLumin Lib "Huidu_dll.dll" Alias "Huidu_SetLuminance" (ByVal nScreenID As Integer, ByVal nType As UInt32, ByVal nValue As UInt32, ByVal nCheck1 As UInt32, ByVal nValue1 As UInt32, ByVal Time1 As UInt32, ByVal nCheck2 As UInt32, ByVal nValue2 As UInt32, ByVal Time2 As UInt32, ByVal nCheck3 As UInt32, ByVal nValue3 As UInt32, ByVal Time3 As UInt32) As Boolean
    ''' <summary>
    ''' The VB name differs from the export, which is Huidu_ParametersReadback.
    ''' </summary>
    Public Declare Function Huidu_SendReadParameters Lib "Huidu_dll.dll" Alias "Huidu_ParametersReadback" (ByVal nScreenID As Integer) As Boolean
    Public Declare Function Huidu_GetFirmwareVersion Lib "Huidu_dll.dll" (ByVal nScreenID As Integer) As Boolean
    Public Declare Function Huidu_GetReadBufSize Lib "Huidu_dll.dll" (ByVal nScreenID As Integer) As UInt32
    ''' <summary>
    ''' The buffer is a raw pointer, so the caller must allocate the unmanaged memory, keep it alive
    ''' during the call and free it afterwards. Huidu_GetReadBufSize takes the same screen id.
    ''' </summary>
    Public Declare Function Huidu_GetReadBuf Lib "Huidu_dll.dll" (ByVal nScreenID As Integer, ByVal buf As IntPtr) As UInt32
    Public Declare Function Huidu_GetFactorTime Lib "Huidu_dll.dll" (ByVal nScreenID As Integer) As Boolean
    ''' <summary>
    ''' Date and time parts are passed as separate unsigned integers, not as a .NET Date.
    ''' </summary>
    Public Declare Function Huidu_SetTimer Lib "Huidu_dll.dll" (ByVal nScreenID As Integer, ByVal year As UInt32, ByVal month As UInt32, ByVal days As UInt32, ByVal Hour As UInt32, ByVal Minute As UInt32, ByVal seconds As UInt32) As Boolean

    Public Declare Function Huidu_DeleteScreen Lib "Huidu_dll.dll" (ByVal nScreenID As Integer) As Integer
    Public Declare Function Huidu_ClearScreen Lib "Huidu_dll.dll" (ByVal nScreenID As Integer) As Boolean
    ''' <summary>
    ''' Most settings are passed as single bytes and only the width and height as UInt32, so values
    ''' must fit those widths before the call.
    ''' </summary>
    Public Declare Function Huidu_AddScreen Lib "Huidu_dll.dll" (ByVal ScreenID As Integer, ByVal cCardType As Byte, ByVal cUser138 As Byte, ByVal cFrequency As Byte, ByVal cOptimize As Byte, ByVal cBtnSetting As Byte, ByVal cClkDelay As Byte, ByVal cWidth As UInt32, ByVal cHeight As UInt32, ByVal cColor As Byte, ByVal cDataPola As Byte, ByVal cOEPola As Byte, ByVal cSanMode As Byte, ByVal cDataMirror As Byte, ByVal cGhosting As Byte) As Integer
    ''' <summary>
    ''' Exported as Huidu_AddProgram. It takes both the screen id and the ShowID that later shape
    ''' calls refer to.
    ''' </summary>
    Public Declare Function Huidu_AddScreenToShow Lib "Huidu_dll.dll" Alias "Huidu_AddProgram" (ByVal ScreenID As Integer, ByVal ShowID As Integer, ByVal cBorderMode As Byte, ByVal cSpeceTime As Byte, ByVal nStartTime As Byte, ByVal nEndTime As Byte, ByVal cPlayMode As Byte, ByVal nFixedTime As Byte, ByVal cPlayWeek As Byte, ByVal cClassicSpeed As UInt32, ByVal cClassicEffect As Byte, ByVal cDirection As Byte, ByVal cColor As Byte) As Integer
    Public Declare Function Huidu_AddTime Lib "Huidu_dll.dll" (ByVal ScreenID As Integer, ByVal ShowID As Integer, ByVal ShapeID As Integer, ByVal nX As UInt32, ByVal nY As UInt32, ByVal nWidth As UInt32, ByVal nHeight As UInt32, ByVal cDisplayMode As UInt32, ByVal cSize As UInt32, ByVal cSpace As UInt32, ByVal cDateStyle As UInt32, ByVal cDateColor As UInt32, ByVal cWeekStyle As UInt32, ByVal cWeekColor As UInt32, ByVal cTimeStyle As UInt32, ByVal cTimeColor As UInt32, ByVal cLocation As UInt32) As Integer
    Public Declare Function Huidu_SendMessage Lib "Huidu_dll.dll" (ByVal ScreenID As Integer) As Boolean
    Public Declare Function Huidu_AddLedTextParameters Lib "Huidu_dll.dll" (ByVal ScreenID As Integer, ByVal ShowID As Integer, ByVal ShapeID As Integer, ByVal nX As UInt32, ByVal nY As UInt32, ByVal nWidth As UInt32, ByVal nHeight As UInt32, ByVal cDispEffect As Byte, ByVal nDispSpeed As UInt32, ByVal cClearEffect As Byte, ByVal cClearSpeed As UInt32, ByVal cDwellTime As UInt32) As Integer
    ''' <summary>
    ''' pText is marshalled as ANSI, while textLen is passed as a separate count. The two must agree
    ''' with how the native side measures the text.
    ''' </summary>
    Public Declare Function Huidu_AddShapeText Lib "Huidu_dll.dll" (ByVal ScreenID As Integer, ByVal ShowID As Integer, ByVal ShapeID As Integer, ByVal nX As Integer, ByVal nY As Integer, ByVal pText As String, ByVal textLen As Integer, ByVal cImage As UInt32) As Integer
    ''' <summary>
    ''' Takes no screen id, so the font settings are not tied to any screen in this signature.
    ''' </summary>
    Public Declare Function Huidu_SetFontFormat Lib "Huidu_dll.dll" (ByVal FontName As String, ByVal FontLength As Integer, ByVal FontSize As Integer, ByVal FontClr As Integer, ByVal Alignment As Integer, ByVal Bold As Integer, ByVal Italics As Integer, ByVal Underline As Integer, ByVal FontSpace As Integer, ByVal LineSpace As Integer) As Boolean
    ''' <summary>
    ''' Exported as Huidu_AddDial. Unlike Huidu_AddTiming, it uses UInt32 for position and size.
    ''' </summary>
    Public Declare Function Huidu_AddDialShapeToShow Lib "Huidu_dll.dll" Alias "Huidu_AddDial" (ByVal ScreenID As Integer, ByVal ShowID As Integer, ByVal ShapeID As Integer, ByVal nX As UInt32, ByVal nY As UInt32, ByVal nWidth As UInt32, ByVal nHeight As UInt32, ByVal nHourR As UInt32, ByVal nSecondR As UInt32, ByVal nHourWidth As UInt32, ByVal nMinWidth As UInt32, ByVal nSecondWidth As UInt32, ByVal cHourRColor As Byte, ByVal cSeconRColor As Byte, ByVal cHourWidhtColor As Byte, ByVal cMinWidthColor As Byte, ByVal cSecondWidthColor As Byte) As Integer
    Public Declare Function Huidu_AddTiming Lib "Huidu_dll.dll" (ByVal ScreenID As Integer, ByVal ShowID As Integer, ByVal ShapeID As Integer, ByVal nShapeX As Short, ByVal nShapeY As Short, ByVal nWidth As Short, ByVal nHeight As Short, ByVal cUintType As Byte, ByVal nFontSize As Byte, ByVal nDataClrType As Byte, ByVal nUintClrType As Byte, ByVal nX As Integer, ByVal nY As Integer, ByVal nTime As Integer, ByVal clanguage As Byte, ByVal cDirection As Byte) As Integer
    Public Declare Function Huidu_AddTemperature Lib "Huidu_dll.dll" (ByVal ScreenID As Integer, ByVal ShowID As Integer, ByVal ShapeID As Integer, ByVal nShapeX As Integer, ByVal nShapeY As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal cUintType As Byte, ByVal nFontSize As Byte, ByVal nDataClrType As Byte, ByVal nUintClrType As Byte, ByVal nX As Integer, ByVal nY As UInt32, ByVal nTemperature As Integer) As Integer
    ''' <summary>
    ''' Exported as Huidu_DeleteProgram. Its first parameter is named nID here, where the other
    ''' calls name it ScreenID.
    ''' </summary>
    Public Declare Function Huidu_DeleteShowToShape Lib "Huidu_dll.dll" Alias "Huidu_DeleteProgram" (ByVal nID As Integer, ByVal ShowID As Integer, ByVal ShapeID As Integer) As Integer
    ''' <summary>
    ''' Takes no arguments, so it is the only way these declarations expose error detail beyond the
    ''' plain return values.
    ''' </summary>
    Public Declare Function Huidu_GetLastError Lib "Huidu_dll.dll" () As Integer
End Class
