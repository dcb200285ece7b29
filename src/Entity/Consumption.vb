' Holds a card's balance-related state. Callers can set the value, enabled flag, expiry check and
' user id. The backup value, latest consumption, and card number are Friend fields that only code
' in the same assembly can assign, and outside code sees them through read-only properties.
Namespace Entity
Public Class Consumption
    Public Value As Double = 0
    Public IsEnabled As Boolean = False

    Public IsCheckExpiration As Boolean = False
    Public DateOfExpiration As Date = Now


    Public UserID As UInteger = 0

#Region "只读属性"

    Friend _ValueOfBackup As Double = 0
    ReadOnly Property ValueOfBackup() As Double
        Get
            Return Me._ValueOfBackup
        End Get
    End Property

    ''' <summary>
    ''' This literal has no date part, so it equals Date.MinValue.
    ''' </summary>
    Friend _DateOfLatestConsumption As Date = #12:00:00 AM#
    ReadOnly Property DateOfLatestConsumption() As Date
        Get
            Return Me._DateOfLatestConsumption
        End Get
    End Property

    Friend _ValueOfLatestConsumption As Double = 0
    ReadOnly Property ValueOfLatestConsumption() As Double
        Get
            Return Me._ValueOfLatestConsumption
        End Get
    End Property


#End Region


    Friend _CardNo As String = String.Empty
    ReadOnly Property CardNo() As String
        Get
            Return Me._CardNo
        End Get
    End Property

End Class

End Namespace
