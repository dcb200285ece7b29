''' <summary>
''' Native functions of the ID-card reader's DLL, loaded on the first call.
''' </summary>
Friend Class CPIDMR

    Public Declare Function OpenCardReader Lib "CPIDMR.dll" (ByVal nPort As Integer, ByVal uiReaderType As UInteger, ByVal uiBaudRate As UInteger) As Integer
    Public Declare Function CloseCardReader Lib "CPIDMR.dll" () As Integer

End Class
