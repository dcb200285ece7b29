Namespace OffLine
Public Class OffLineAdmin
    Public CardNo As String = String.Empty
    Public KeyA As String = String.Empty
    Public SectorNo As Integer = 0

    Public DoorNo As Integer = 0
    Public DoorOpenTime As Integer = 0
    ''' <summary>
    ''' Defaults to NotSet rather than Normal.
    ''' </summary>
    Public DoorManagement As DoorStatus = DoorStatus.NotSet
    Enum DoorStatus
        ''' <summary>
        ''' 未设置
        ''' </summary>
        NotSet
        ''' <summary>
        ''' 正常开关
        ''' </summary>
        Normal
        ''' <summary>
        ''' 长开
        ''' </summary>
        KeepOpen
        ''' <summary>
        ''' 长关
        ''' </summary>
        KeepClosed
    End Enum

    ''' <summary>
    ''' 卡通用密码
    ''' </summary>
    Public CommonPassword As String = String.Empty

    ''' <summary>
    ''' 是否校正时间
    ''' </summary>
    Public UpdateDatetime As Boolean = False
    ''' <summary>
    ''' Holds the time this object was created, not the time it is sent.
    ''' </summary>
    Public DateTime As Date = Now

    ''' <summary>
    ''' 清空黑名单用户列表
    ''' </summary>
    Public ClearBlackUserIDList As Boolean = False
    ''' <summary>
    ''' Never Nothing; it starts as an empty list.
    ''' </summary>
    Public BlackUserIDList As New List(Of UInteger)

End Class
End Namespace
