''' <summary>
''' Exposes the card reader as shared methods, each passing its arguments, ByRef result and message
''' strings included, to one MR303U object and returning that object's result unchanged. The class
''' adds no checks or state of its own, so any required order of calls comes from MR303U rather than
''' from this code.
''' </summary>
Public Class CardCPU

#Region " Cpu 接口定义 "

    ''' <summary>
    ''' Created when the class is first used and shared by every caller in the process; there is no
    ''' locking, so concurrent callers reach the same object.
    ''' </summary>
    Private Shared Instance As New MR303U

    Public Enum SAMID
        ViceSlot = 12      '辅槽
        SAM1 = 13          'SAM1
        SAM2 = 13          'SAM2
        SAM3 = 13          'SAM3
    End Enum
    '退出
    Public Shared Sub Quit()
        Instance.Quit()
    End Sub

    '初始化
    Public Shared Function Ini(ByRef Message As String, ByRef CardNo As String) As Boolean
        Return Instance.Ini(Message, CardNo)
    End Function

    '蜂鸣
    Public Shared Sub Beep(Optional ByVal Time As Integer = 10)
        Instance.Beep(Time)
    End Sub

    Public Shared Function CPUReset(ByRef ReturnData As String, ByRef Message As String) As Boolean
        Return Instance.CPUReset(ReturnData, Message)
    End Function

    Public Shared Function CPUAPDU(ByVal Command As String, ByRef recData As String, ByRef Message As String) As Boolean
        Return Instance.CPUAPDU(Command, recData, Message)
    End Function

    Public Shared Function SetCPU(ByVal T As SAMID, ByRef Message As String) As Boolean
        Return Instance.SetCPU(T, Message)
    End Function

    ''' <summary>
    ''' Two overloads: this one leaves the key choice to MR303U, while the next passes HexKey
    ''' explicitly.
    ''' </summary>
    Public Shared Function EncryptDES(ByVal sContent As String, ByRef Result As String, ByRef Message As String) As Boolean
        Return Instance.EncryptDES(sContent, Result, Message)
    End Function

    Public Shared Function EncryptDES(ByVal HexKey As String, ByVal sContent As String, ByRef Result As String, ByRef Message As String) As Boolean
        Return Instance.EncryptDES(HexKey, sContent, Result, Message)
    End Function

    Public Shared Function ConfigTypeAB(ByVal T As String, ByRef Message As String) As Boolean
        Return Instance.ConfigTypeAB(T, Message)
    End Function

    Public Shared Function DCReset(ByVal T As UInt16, ByRef Message As String) As Boolean
        Return Instance.DCReset(T, Message)
    End Function

    Public Shared Function DCProResetHex(ByRef ReturnData As String, ByRef Message As String) As Boolean
        Return Instance.DCProResetHex(ReturnData, Message)
    End Function

    Public Shared Function ProCommand(ByVal Command As String, ByRef ReturnData As String, ByRef Message As String) As Boolean
        Return Instance.ProCommand(Command, ReturnData, Message)
    End Function

    Public Shared Function Connect(ByRef Result As String) As Boolean
        Return Instance.Connect(Result)
    End Function

#End Region

End Class
