''' <summary>
''' One gift card lookup as Service.SeekGC serialises it to JSON.
''' </summary>
Public Class giftcard
    Public id As String
    Public success As Boolean
    Public balance As String
    Public previousbalance As String
    Public redeemedlast As String
    Public cashout As String
    Public activationdate As String
    Public history As DataTable
End Class
