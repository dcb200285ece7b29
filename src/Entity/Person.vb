' Plain record of a person and the card, group and access settings tied to them, with a fixed-size
' list of fingerprint slots.
Namespace Entity
Public Class Person
    Public UserID As Long = 0
    Public EmployeeID As String = ""
    Public CardNo As String = ""
    Public Name As String = ""

    Public UserType As UserTypes = UserTypes.NormalUser
    Public Enum UserTypes
        NormalUser
        SuperUser
        Visitor
        GuardTouring
        DefenseCard
    End Enum

    ''' <summary>
    ''' The default is Level1, not None.
    ''' </summary>
    Public BypassTimeZoneLevel As BypassTimeZoneLevelType = BypassTimeZoneLevelType.Level1
    Public Enum BypassTimeZoneLevelType
        None
        Level1
        Level2
        Level3
        Level4
        Level5
        Level6
        Level7
        Level8
        Level9
        Level10
    End Enum


    Public UserEnabled As Boolean = True
    Public CheckExpire As Boolean = False
    Public ExpireFrom As Date = Now
    Public ExpireTo As Date = Now
    Public PersonalPassword As String = ""
    Public Group01 As Integer = 0
    Public Group02 As Integer = 0
    Public Group03 As Integer = 0
    Public Group04 As Integer = 0
    Public TerminalGroup As Integer = 0

    Public FPList As List(Of Byte()) = Nothing
    ''' <summary>
    ''' Ten Nothing entries are added so that slots 0 to 9 can be assigned by index straight away.
    ''' Assigning to index 10 or higher without Add would throw.
    ''' </summary>
    Public Sub New()
        FPList = New List(Of Byte())
        For i = 0 To 9
            FPList.Add(Nothing) '这里定义个空值
        Next
    End Sub

End Class
End Namespace
