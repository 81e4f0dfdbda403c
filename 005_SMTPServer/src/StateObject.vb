Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' 非同期受信の状態(クライアントのソケット、受信バッファ、受信した文字列)
''' </summary>
Public Class StateObject
    Public workSocket As Socket
    Public buffer() As Byte
    ''' <summary>
    ''' Text received so far from this client, built up across receives.
    ''' </summary>
    Public sb As New StringBuilder
End Class
