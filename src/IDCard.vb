' Holds the fields of one identity card in IDEntity, including the photo both as an Image and as
' raw bytes, and wraps opening and closing a card reader through CPIDMR.
Imports System.Drawing

Public Class IDCard

    Public Class IDEntity
        Public UserName As String = String.Empty
        Public Sex As String = String.Empty
        Public Photo As Image = Nothing
        Public Birthday As DateTime
        Public Address As String = String.Empty
        Public Nation As String = String.Empty
        Public Police As String = String.Empty
        Public ValidStart As DateTime
        Public ValidEnd As DateTime
        Public IDNo As String = String.Empty
        ''' <summary>
        ''' Starts as Nothing, like Photo, until filled.
        ''' </summary>
        Public PhotoBuffer() As Byte = Nothing
    End Class


    Private Shared Function Open() As Integer
        ' Passes the value returned by CPIDMR.OpenCardReader back unchanged, so callers must
        ' interpret it.
        Return CPIDMR.OpenCardReader(0, 2UI, 115200UI)
    End Function

    Private Shared Sub Close()
        CPIDMR.CloseCardReader()
    End Sub

End Class
