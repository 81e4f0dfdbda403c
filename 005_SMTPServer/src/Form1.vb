Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.ComponentModel

Public Class Form1
    Inherits System.Windows.Forms.Form

    <System.STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub

    ''' <summary>
    ''' Signalled by CallbackAccept once EndAccept has returned, so the Accept loop keeps only one
    ''' BeginAccept pending at a time.
    ''' </summary>
    Private MREventAccept As New ManualResetEvent(False)
    Private AcceptThread As Thread
    ''' <summary>
    ''' One receive thread per configured thread count; _StartService grows the array one slot ahead
    ''' of the thread it starts.
    ''' </summary>
    Private ReceiveThread(0) As Thread
    ''' <summary>
    ''' Connected sockets in accept order. The list position i of a client maps to slot i + 1 in
    ''' Thread_ClientAccesses, Time_ClientAccesses, SMTPDataFlg, SMTPDParam and SMTPSendBuff, whose
    ''' slot 0 is never used for a client.
    ''' </summary>
    Private ClientAccesses As ArrayList
    ''' <summary>
    ''' Handoff slot: CallbackAccept stores the newly accepted socket here and Receive copies it
    ''' into a new StateObject before starting the first read.
    ''' </summary>
    Private FSocketHandler As New Socket(AddressFamily.InterNetwork, _
    SocketType.Stream, ProtocolType.Tcp)
    Private MREventReceiveList As ArrayList
    Private MREventReceive As New ManualResetEvent(False)
    Private MREventUser As New ManualResetEvent(False)
    Private MREventSocket As New ManualResetEvent(False)
    ''' <summary>
    ''' Flg = 1 while an accepted socket is being handed to a receive thread; CallbackAccept waits
    ''' on MREventUser while it is set, and Receive clears it and sets MREventUser when the handoff
    ''' is done.
    ''' </summary>
    Private WaitFlg As New WaitFlgObject
    ''' <summary>
    ''' Number of clients assigned to each receive thread, used by CallbackAccept to pick the least
    ''' loaded thread.
    ''' </summary>
    Private ThreadUserCount(0) As Integer
    Private Thread_ClientAccesses(0) As Integer
    Private Time_ClientAccesses(0) As DateTime
    Private AcceptCount As Integer = 0 'Acceptで何回アクセスがあったかの数

    Private DispDataBuf As String

    Private Delegate Sub AsyncServerDelegate()

    Private _ThreadNumber As Integer = 1             'スレッド数(デフォルトで1)
    Private _PortNumber As Integer                   'ポート番号
    Private _TimeOut As Integer = 60000              'タイムアウト時間(デフォルトで1分)
    Private _TimeOutCheckInterval As Integer = 120000 '2分置きに接続をチェック
    Private _TimeOutCheckType As String = "NoCheck"  'チェックしない。
    Private _CheckTimeOutData As Byte() = Encoding.Default.GetBytes(" ")  'チェック方法「データ送信」で送るデータ
    Private _NICNo As Integer = 0
    ''' <summary>
    ''' Maximum bytes read per BeginReceive; the receive buffer is dimensioned with upper bound
    ''' _buffer_size, so it holds one more byte than is ever requested.
    ''' </summary>
    Private _buffer_size As Integer = 1024

    '個別定義
    Private SMTPDataFlg(0) As Integer '受信状況フラグ(INT(0:HELO処理前  1:HELO処理完了  2:DATA処理中 3:DATA処理完了 4:QUIT処理完了))
    Private SMTPDParam(0) As String
    Private SMTPSendBuff(0) As String

#Region "各イベント"

    Private Sub btnStart_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles btnStart.Click
        ' Val yields 0 for non-numeric text; the time boxes are entered in seconds and converted
        ' to milliseconds.
        _ThreadNumber = Val(txtThread.Text)
        _PortNumber = Val(txtPort.Text)
        _TimeOut = Val(txtTime.Text) * 1000

        _TimeOutCheckInterval = Val(txtInterval.Text) * 1000
        ' Because the type is set to "DataSend" here, starting from the button always enables
        ' Timer1 and the TimeSet refreshes in the callbacks.
        _TimeOutCheckType = "DataSend"
        _CheckTimeOutData = System.Text.Encoding.Default.GetBytes("[TimeOutCheck]")


        _NICNo = ComboIP.SelectedIndex

        _StartService()

        ' The settings are locked once the service runs, since the threads and arrays were sized
        ' from them.
        txtThread.Enabled = False
        txtPort.Enabled = False
        txtTime.Enabled = False
        txtInterval.Enabled = False
        btnStart.Enabled = False
        ComboIP.Enabled = False
    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
        txtList.Text = ""
    End Sub

#End Region

#Region "ユーザー提供処理"

    Private Sub AppCallbackReceive(ByVal state As StateObject, ByVal bytesRead As Integer)
        '非同期受信完了時呼ばれる
        '(SMTPコマンドを処理してレスポンスを返す)
        '同時に呼ばれる可能性があるため、リエントラントに注意

        Dim HdString As String '分析用文字列
        Dim SyoriKbn As String = ""
        Dim i As Integer 'カウント
        Dim j As Integer
        Dim WaitNum As Integer = -1
        Dim CmdString As String


        Dim Client As Socket = state.workSocket

        ' Received bytes are appended to the per-connection StringBuilder, so a line split across
        ' several reads is rebuilt here until a CRLF arrives.
        state.sb.Append(System.Text.Encoding.Default.GetString(state.buffer, 0, bytesRead))

        HdString = state.sb.ToString


        _OutputData("■受信したデータ：" & HdString)


        ' The matching list position i gives per-client slot i + 1 in the SMTP arrays.
        For i = 0 To ClientAccesses.Count - 1
            If ClientAccesses(i) Is Client Then
                WaitNum = i + 1
                Exit For
            End If
        Next

        ' The command is the first four characters of the buffered text, compared
        ' case-sensitively.
        CmdString = Mid(HdString, 1, 4)
        If SMTPDataFlg(WaitNum) = 2 Then CmdString = "" 'DATA受信中の本文はコマンドとして扱わない
        Select Case CmdString
            Case "HELO"
                SyoriKbn = "250 OK"
                SMTPDataFlg(WaitNum) = 1

            Case "MAIL"
                SyoriKbn = "250 OK"

            Case "RCPT"
                SyoriKbn = "250 OK"

                i = InStr(HdString, "@")
                Do Until i <= 0

                    j = InStr(i + 1, HdString, ">")
                    If j <= 0 Then Exit Do

                    SMTPDParam(WaitNum) = SMTPDParam(WaitNum) & Mid(HdString, i + 1, j - i - 1) & vbCrLf

                    i = InStr(j + 1, HdString, "@")
                Loop


            Case "DATA"
                SyoriKbn = "354 OK"
                SMTPDataFlg(WaitNum) = 2

            Case "RSET"
                SyoriKbn = "250 OK"

            Case "QUIT"
                SyoriKbn = "250 OK"
                SMTPDataFlg(WaitNum) = 4

            Case Else
                If SMTPDataFlg(WaitNum) = 2 Then 'DATA受信中なら
                    ' The end marker is detected either as a lone "." line or as CRLF "." CRLF
                    ' inside the text buffered since the last cleared line.
                    If HdString = "." & vbCrLf Or InStr(HdString, vbCrLf & "." & vbCrLf) > 0 Then 'データ終了
                        SyoriKbn = "250 OK"
                        SMTPDataFlg(WaitNum) = 3
                    Else
                        SyoriKbn = ""
                    End If
                Else
                    ' Text without CRLF is a partial line, so no reply is sent and the builder
                    ' keeps it for the next read.
                    If InStr(HdString, vbCrLf) > 0 Then
                        SyoriKbn = "502 Command not implemented"
                    Else
                        SyoriKbn = ""
                    End If
                End If

        End Select


        ' The builder is emptied only once a CRLF is seen, and the complete text is appended to
        ' the per-client log in SMTPSendBuff.
        If InStr(HdString, vbCrLf) > 0 Then
            state.sb.Remove(0, state.sb.Length) '先頭からすべて削除
            SMTPSendBuff(WaitNum) = SMTPSendBuff(WaitNum) & HdString
        End If

        ' After QUIT (state 4) no further read is started; the connection is then closed by
        ' AppCallbackSend when the QUIT reply has been sent.
        If SMTPDataFlg(WaitNum) < 4 Then
            '再度リスンを開始する
            Client.BeginReceive(state.buffer, 0, _buffer_size, 0, New AsyncCallback(AddressOf CallbackReceive), state)
        End If

        '送信Mode(QUITの応答の送信完了で切断されるため、状態の参照より後に送る)
        If SyoriKbn <> "" Then
            _SendOne(Client, System.Text.Encoding.Default.GetBytes(SyoriKbn & vbCrLf))

            _OutputData("■送信したデータ：" & SyoriKbn & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Runs on the UI thread through _OutputData, so DispDataBuf holds the text of the single call
    ''' being shown.
    ''' </summary>
    Private Sub AppOutputData()
        'データを出力する関数

        txtList.Text = txtList.Text & DispDataBuf
        System.Diagnostics.Debug.Write(vbCrLf & DispDataBuf)

    End Sub

    Private Sub AppCallbackAccept(ByVal SocketHandler As Socket)
        '非同期Accept完了時呼ばれる
        '(外部からの最初のメッセージを送る)

        ReDim Preserve SMTPDataFlg(ClientAccesses.Count)
        SMTPDataFlg(ClientAccesses.Count) = 0 '0:HELO処理未  1:HELO処理完
        ReDim Preserve SMTPDParam(ClientAccesses.Count)
        SMTPDParam(ClientAccesses.Count) = ""
        ReDim Preserve SMTPSendBuff(ClientAccesses.Count)
        SMTPSendBuff(ClientAccesses.Count) = ""

        _SendOne(SocketHandler, System.Text.Encoding.Default.GetBytes("220 Sample SMTP Server" & vbCrLf))
        _OutputData("■送信：220 Sample SMTP Server" & vbCrLf)

    End Sub

    Private Sub AppDisconnectionUser(ByVal SocketHandler As Socket)
        '切断時処理

    End Sub

    Private Sub AppCallbackSend(ByVal SocketHandler As Socket)
        '非同期送信完了時処理

        Dim i As Integer
        Dim WaitNum As Integer = -1


        '引数SocketHandlerから、WaitNumを算出する
        For i = 0 To ClientAccesses.Count - 1
            If ClientAccesses(i) Is SocketHandler Then
                WaitNum = i + 1
                Exit For
            End If
        Next


        ' Every completed send passes here, including the greeting; only a client that has reached
        ' QUIT (state 4) is closed, after its final reply has gone out.
        If WaitNum > 0 AndAlso SMTPDataFlg(WaitNum) = 4 Then
            _DisconnectionUser(SocketHandler)
        End If

    End Sub

#End Region

    Private Sub _OutputData(ByVal strDisp As String)

        '表示文字の設定(受信スレッド同士で上書きしないよう、UIスレッドで行う)
        Me.Invoke(New AsyncServerDelegate(Sub()
                                              DispDataBuf = strDisp
                                              AppOutputData()
                                          End Sub))

    End Sub

    Private Sub _StartService()
        'スレッドを作成してAccept処理を開始する

        Dim i As Integer

        Timer1.Interval = _TimeOutCheckInterval

        MREventReceiveList = New ArrayList

        ' Each receive thread gets its own ManualResetEvent at the same index, and receives that
        ' index as its ThreadNo.
        For i = 0 To _ThreadNumber - 1
            MREventReceiveList.Add(New ManualResetEvent(False)) 'スレッドごとのイベント
            ReDim Preserve ReceiveThread(i + 1)
            ReDim Preserve ThreadUserCount(i + 1)
            ThreadUserCount(i) = 0
            ReceiveThread(i) = New Thread(AddressOf Receive)
            ReceiveThread(i).Start(i)
        Next

        AcceptThread = New Thread(AddressOf Accept)
        AcceptThread.Start()

        '切断チェック開始
        If _TimeOutCheckType <> "NoCheck" Then
            Timer1.Enabled = True
        End If

    End Sub

    Private Sub Accept()
        'リスンして接続要求がきたらスレッド作成

        'リスン準備
        Dim IpList As IPHostEntry = Dns.Resolve(Dns.GetHostName)
        Dim IP As IPAddress = IpList.AddressList(_NICNo)

        Dim IpEnd As New IPEndPoint(IP, _PortNumber)
        Dim Client As New Socket(AddressFamily.InterNetwork, _
        SocketType.Stream, ProtocolType.Tcp)

        ClientAccesses = New ArrayList

        'リスン開始
        Client.Bind(IpEnd)
        ' Up to 100 pending connection requests are queued by the OS.
        Client.Listen(100)

        'Accept開始
        While True
            MREventAccept.Reset()
            Client.BeginAccept( _
            New AsyncCallback(AddressOf CallbackAccept), Client)
            MREventAccept.WaitOne()
        End While

    End Sub

    Private Sub CallbackAccept(ByVal ar As IAsyncResult)
        '非同期Accept完了時呼ばれる
        '(外部からの最初のメッセージを送る)


        Dim SocketHandler As Socket
        Dim ir As Integer
        Dim UserCount As Integer
        Dim UserCountNum As Integer

        AcceptCount = AcceptCount + 1
        ' ir is later reused as the loop index and overwritten with UserCountNum, so the thread
        ' actually used is the least loaded one.
        ir = AcceptCount Mod _ThreadNumber

        ' Accepts are serialised: a second callback blocks here until the receive thread has
        ' finished taking the previous socket.
        MREventUser.Reset()
        SyncLock WaitFlg
            If WaitFlg.Flg = 1 Then MREventUser.WaitOne()
            WaitFlg.Flg = 1
        End SyncLock

        SocketHandler = CType(ar.AsyncState.EndAccept(ar), Socket)
        MREventAccept.Set()

        SyncLock ClientAccesses
            ClientAccesses.Add(SocketHandler)

            UserCount = ThreadUserCount(0)
            UserCountNum = 0
            ' Picks the first thread with the strictly smallest count; with counts {2, 1, 1}
            ' thread 1 is chosen.
            For ir = 1 To _ThreadNumber - 1
                If UserCount > ThreadUserCount(ir) Then
                    UserCount = ThreadUserCount(ir)
                    UserCountNum = ir
                End If
            Next

            ir = UserCountNum
            ReDim Preserve Thread_ClientAccesses(ClientAccesses.Count)
            ' Records the owning thread and the connect time as the initial last-activity time in
            ' the new client's slot ClientAccesses.Count.
            Thread_ClientAccesses(ClientAccesses.Count) = ir
            ThreadUserCount(ir) = ThreadUserCount(ir) + 1

            ReDim Preserve Time_ClientAccesses(ClientAccesses.Count)

            Time_ClientAccesses(ClientAccesses.Count) = DateTime.Now 'タイムアウトの判定をクライアントと紐付けるための配列
        End SyncLock


        AppCallbackAccept(SocketHandler)

        MREventReceive = CType(MREventReceiveList(ir), ManualResetEvent)

        ' Publishes the socket, wakes the chosen receive thread, and waits until that thread has
        ' copied FSocketHandler before releasing the lock.
        SyncLock FSocketHandler
            FSocketHandler = SocketHandler
            MREventReceive.Set()
            MREventSocket.WaitOne()
        End SyncLock

    End Sub

    Private Sub Receive(ByVal ThreadNo As Object)
        'セットされたイベントを元に非同期受信開始

        Dim state As StateObject

        ' Each thread waits only on its own event, so only the thread chosen by CallbackAccept
        ' picks up the published socket.
        Dim MREventThread As ManualResetEvent = CType(MREventReceiveList(ThreadNo), ManualResetEvent)

        While True
            MREventThread.WaitOne()

            state = New StateObject
            ReDim state.buffer(_buffer_size)
            state.workSocket = FSocketHandler

            ' Tells CallbackAccept that FSocketHandler has been copied, so it can be overwritten
            ' by the next accept.
            MREventSocket.Set()

            FSocketHandler.BeginReceive(state.buffer, 0, _buffer_size, _
            0, New AsyncCallback(AddressOf CallbackReceive), state)

            ' Rearms this thread's event so it sleeps until its next assigned client; later reads
            ' on the socket are restarted from AppCallbackReceive.
            MREventThread.Reset()

            WaitFlg.Flg = 0
            MREventUser.Set()

        End While

    End Sub

    Private Sub CallbackReceive(ByVal ar As IAsyncResult)
        '非同期受信完了時呼ばれる
        '(SMTPコマンドを処理してレスポンスを返す)
        '同時に呼ばれる可能性があるため、リエントラントに注意
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim Client As Socket = state.workSocket
        Dim BytesRead As Integer

        Try
            ' If EndReceive throws, BytesRead stays 0 and the connection goes down the disconnect
            ' path below.
            BytesRead = Client.EndReceive(ar)

        Catch
            '非同期受信時に例外が発生した場合
            '正常に接続が切断されたとみなして終了する

        End Try

        ' Zero bytes means the peer closed the connection.
        If BytesRead > 0 Then
            '受信処理
            AppCallbackReceive(state, BytesRead)
            If _TimeOutCheckType <> "NoCheck" Then
                TimeSet(Client)
            End If
        Else
            '切断されたユーザーを除去する
            _DisconnectionUser(Client)
        End If

    End Sub

    ''' <summary>
    ''' Only a synchronous failure of BeginSend is handled here; failures of the send itself are
    ''' caught in CallbackSend.
    ''' </summary>
    Private Sub _SendOne(ByVal SocketHandler As Socket, ByVal byteData() As Byte)
        '特定のユーザーにデータを送る
        Try
            SocketHandler.BeginSend(byteData, 0, byteData.Length, _
            0, New AsyncCallback(AddressOf CallbackSend), SocketHandler)

        Catch e As Exception
            _DisconnectionUser(SocketHandler)
        End Try

    End Sub

    Private Sub _SendAll(ByVal SocketHandler As Socket, ByVal byteData() As Byte)
        '全てのユーザーにデータを送る


        Dim i As Integer
        ' Slot 0 is a placeholder; failed list positions are appended after it, so UBound(ir) > 0
        ' means at least one send failed.
        Dim ir() As Integer = New Integer() {0}
        Dim Client As Socket

        For i = 0 To ClientAccesses.Count - 1

            Try

                Client = CType(ClientAccesses(i), Socket)
                Client.BeginSend(byteData, 0, byteData.Length, _
                0, New AsyncCallback(AddressOf CallbackSend), Client)

            Catch e As Exception
                ReDim Preserve ir(UBound(ir) + 1)
                ir(UBound(ir)) = i
            End Try

        Next

        If UBound(ir) > 0 Then
            ' Removal runs from the highest position down so earlier removals do not shift
            ' positions still to be removed; with ir = {0, 1, 3}, RemoveUser(3) runs before
            ' RemoveUser(1).
            For i = UBound(ir) To 1 Step -1
                RemoveUser(ir(i))
            Next
        End If

    End Sub

    Private Sub CallbackSend(ByVal ar As IAsyncResult)
        '非同期送信完了時呼ばれる

        Try
            ' A successful send refreshes the client's last-activity time, so a passing timeout
            ' probe keeps the connection open.
            ar.AsyncState.EndSend(ar)
        Catch
            '送信に失敗した場合は、接続が切断されたとみなしてユーザーを除去する
            _DisconnectionUser(CType(ar.AsyncState, Socket))
            Exit Sub
        End Try

        If _TimeOutCheckType <> "NoCheck" Then
            TimeSet(CType(ar.AsyncState, Socket))
        End If

        AppCallbackSend(CType(ar.AsyncState, Socket))

    End Sub

    ''' <summary>
    ''' Stores Now as the last-activity time of the socket's slot (list position + 1), which
    ''' Timer1_Tick compares against _TimeOut.
    ''' </summary>
    Private Sub TimeSet(ByVal SocketHandler As Socket)

        Dim i As Integer

        SyncLock ClientAccesses
            For i = 0 To ClientAccesses.Count - 1
                If ClientAccesses(i) Is SocketHandler Then
                    Time_ClientAccesses(i + 1) = Now()
                    'クライアントと関連付けられた配列がClientAccessesと同期を取れない可能性がある為修正
                    Exit For
                End If
            Next
        End SyncLock

    End Sub

#Region "ユーザー開放処理"

    Private Sub _DisconnectionUser(ByVal SocketHandler As Socket)
        'ユーザーを除去する

        Dim i As Integer
        SyncLock ClientAccesses
            For i = 0 To ClientAccesses.Count - 1
                If ClientAccesses(i) Is SocketHandler Then
                    RemoveUser(i)
                    Exit For
                End If
            Next
        End SyncLock

        AppDisconnectionUser(SocketHandler)

        ' Shutdown throws when the socket is already disconnected; that is ignored so Close still
        ' runs.
        Try
            SocketHandler.Shutdown(SocketShutdown.Both)
        Catch
            '既に切断または解放されている場合
        End Try
        SocketHandler.Close()

    End Sub

    Private Sub RemoveUser(ByVal uIndex As Integer)
        'ユーザーをリストから削除する
        Dim i As Integer

        ' The owning thread loses one client before the slots shift, while uIndex + 1 still refers
        ' to this client.
        ThreadUserCount(Thread_ClientAccesses(uIndex + 1)) = _
        ThreadUserCount(Thread_ClientAccesses(uIndex + 1)) - 1

        ' Slots above the removed one move down by one; with three clients and uIndex 0, slot 1
        ' takes slot 2 and slot 2 takes slot 3. The arrays are not shrunk, so the top slot keeps a
        ' stale copy beyond the new Count.
        For i = uIndex + 1 To ClientAccesses.Count - 1
            Thread_ClientAccesses(i) = Thread_ClientAccesses(i + 1)
            Time_ClientAccesses(i) = Time_ClientAccesses(i + 1)
            SMTPDataFlg(i) = SMTPDataFlg(i + 1)
            SMTPDParam(i) = SMTPDParam(i + 1)
            SMTPSendBuff(i) = SMTPSendBuff(i + 1)
        Next
        ClientAccesses.RemoveAt(uIndex)

    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim i As Integer

        ' A disabled Start button means _StartService has run and the threads exist.
        If btnStart.Enabled = False Then
            AcceptThread.Abort()
            For i = 0 To _ThreadNumber - 1
                ReceiveThread(i).Abort()
            Next
        End If

    End Sub

#End Region

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim SocketHandler As Socket
        Dim k As Integer

        ' Walks backward so that RemoveUser in "Time" mode does not shift clients not yet visited.
        For k = ClientAccesses.Count - 1 To 0 Step -1
            ' A client is due once now passes its last activity plus _TimeOut; with _TimeOut 60000
            ' and last activity at t, it is due after t + 60 s.
            If DateTime.Compare(DateTime.Now, Time_ClientAccesses(k + 1).AddMilliseconds(_TimeOut)) > 0 Then
                Try
                    SocketHandler = CType(ClientAccesses(k), Socket)

                    ' "Time" mode drops the client directly; otherwise probe data is sent, and a
                    ' dead connection is then removed by CallbackSend while a live one has its
                    ' time refreshed.
                    If _TimeOutCheckType = "Time" Then
                        RemoveUser(k)
                        SocketHandler.Shutdown(SocketShutdown.Both)
                        SocketHandler.Close()
                    Else
                        _SendOne(SocketHandler, _CheckTimeOutData)
                    End If
                Catch e1 As Exception
                    _OutputData(vbCrLf & e1.ToString)
                End Try
            End If
        Next

    End Sub


    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim i As Integer
        Dim IpList As IPHostEntry = Dns.Resolve(Dns.GetHostName)
        Dim IP As IPAddress
        For i = 0 To UBound(IpList.AddressList)
            IP = IpList.AddressList(i)
            ComboIP.Items.Add(IP.ToString)
        Next
        ' Index 0 is preselected so _NICNo is valid even if the user never changes the selection.
        ComboIP.SelectedIndex = 0
    End Sub

End Class
