''' <summary>
''' Accept と受信スレッドの間で受け渡し中かを示すフラグ(1:受け渡し中)
''' </summary>
Public Class WaitFlgObject
    Public Flg As Integer
End Class
