' Holds one offline user's card settings: the verify mode, an optional door-use count, door allow
' and deny lists, and an optional expiry date.
Namespace OffLine
Public Class OfflineUser
    Public CardNo As String = String.Empty
    Public UserID As UInteger = 0
    Public VerifyMode As VerifyType = VerifyType.Card
    Enum VerifyType
        None
        Card
        CardAndPassword
    End Enum
    Public PersonalPassword As String = String.Empty

    Public CheckDoorTimes As Boolean = False
    Public DoorTimes As Integer = 0

    Public AllDoorAllowed As Boolean = False
    ''' <summary>
    ''' Both lists start empty and are never null.
    ''' </summary>
    Public NotAllowedDoorList As New List(Of Integer)
    Public AllowedDoorList As New List(Of Integer)

    Public CheckExpire As Boolean = False
    Public ExpireDate As Date = Now
End Class
End Namespace
