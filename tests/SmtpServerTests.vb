Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Form1 run as its Sub Main runs it, in a network namespace where the host's only address is
''' 127.0.0.1 (see scripts/test.sh).
''' </summary>
Public Class SmtpServerTests
    Implements IDisposable

    ''' <summary>
    ''' Created on the UI thread and used from the test thread only through Invoke.
    ''' </summary>
    Private form As SMTPServer.Form1

    ''' <summary>
    ''' Opens the window on an STA thread, fills in port, idle time and check interval, clicks Start.
    ''' </summary>
    Private Sub Start(ByVal port As String, ByVal time As String, ByVal interval As String)
        ' Windows Forms needs an STA thread running its own message loop; the thread is a
        ' background one so that it cannot keep the test process alive.
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 form = New SMTPServer.Form1
                                 AddHandler form.Shown, Sub() shown.Set()
                                 Application.Run(form)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ' Invoke needs the window handle, which exists once Shown has fired; the test waits up to
        ' 30 seconds for it.
        Assert.True(shown.WaitOne(30000))
        form.Invoke(Sub()
                        Assert.Equal("127.0.0.1", form.Controls("ComboIP").Text)
                        form.Controls("txtPort").Text = port
                        form.Controls("txtTime").Text = time
                        form.Controls("txtInterval").Text = interval
                        ' The fields are filled and Start is clicked in one Invoke on the UI
                        ' thread, before any client connects.
                        CType(form.Controls("btnStart"), Button).PerformClick()
                    End Sub)
    End Sub

    ''' <summary>
    ''' xUnit disposes each test's instance, so each form is closed on its UI thread, which ends
    ''' that thread's message loop.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then form.Invoke(Sub() form.Close())
    End Sub

    Private Function ListText() As String
        Return CStr(form.Invoke(Function() form.Controls("txtList").Text))
    End Function

    Private Shared Function Connect(ByVal port As Integer) As TcpClient
        ' Start runs on the UI thread after Invoke returns, so the listener may not be open yet;
        ' connecting is tried 50 times, 100 ms apart.
        For attempt As Integer = 1 To 50
            Try
                Dim client As New TcpClient("127.0.0.1", port)
                ' A reply that never comes fails ReadLine after 10 seconds instead of hanging the
                ' test.
                client.ReceiveTimeout = 10000
                Return client
            Catch ex As SocketException When attempt < 50
                Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends CRLF, sends the line as ASCII and returns the single reply line; a multi-line DATA
    ''' body sent this way gets one reply.
    ''' </summary>
    Private Shared Function Send(ByVal client As TcpClient, ByVal reader As StreamReader, ByVal line As String) As String
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(line & vbCrLf)
        client.GetStream().Write(bytes, 0, bytes.Length)
        Return reader.ReadLine()
    End Function

    <Fact>
    Public Sub SmtpDialogue_GetsEachAnswer_AndTheListShowsItUntilCleared()
        Start("11025", "60", "120")
        Using client As TcpClient = Connect(11025)
            Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
            Dim say = Function(line As String) Send(client, reader, line)

            Assert.Equal("220 Sample SMTP Server", reader.ReadLine())
            ' A command that arrives in two pieces, as a terminal client sends it.
            client.GetStream().Write(Encoding.ASCII.GetBytes("HE"), 0, 2)
            Thread.Sleep(300)
            Assert.Equal("250 OK", say("LO client.example.jp"))
            Assert.Equal("250 OK", say("MAIL FROM:<taro@example.jp>"))
            Assert.Equal("250 OK", say("RCPT TO:<hanako@example.jp>"))
            Assert.Equal("354 OK", say("DATA"))
            Assert.Equal("250 OK", say("Subject: test" & vbCrLf & vbCrLf & "Hello" & vbCrLf & "."))
            Assert.Equal("502 Command not implemented", say("NOOP"))
            Assert.Equal("250 OK", say("RSET"))
            Assert.Equal("250 OK", say("QUIT"))
            ' After QUIT the server closes the connection, so ReadLine reaches end of stream and
            ' returns Nothing.
            Assert.Null(reader.ReadLine())
        End Using

        Dim list As String = ListText()
        ' The log list marks sent and received lines with these prefixes; clearing it must leave
        ' it empty.
        Assert.Contains("■送信：220 Sample SMTP Server", list)
        Assert.Contains("■受信したデータ：MAIL FROM:<taro@example.jp>", list)
        Assert.Contains("■送信したデータ：354 OK", list)
        form.Invoke(Sub() CType(form.Controls("btnClear"), Button).PerformClick())
        Assert.Equal("", ListText())
    End Sub

    <Fact>
    Public Sub QuitBesideAnotherClient_LeavesItWorking_AndAClientThatCloses_IsDisconnected()
        Start("11027", "60", "120")
        Using first As TcpClient = Connect(11027)
            Dim firstReader As New StreamReader(first.GetStream(), Encoding.ASCII)
            Assert.Equal("220 Sample SMTP Server", firstReader.ReadLine())
            Using second As TcpClient = Connect(11027)
                Dim secondReader As New StreamReader(second.GetStream(), Encoding.ASCII)
                Assert.Equal("220 Sample SMTP Server", secondReader.ReadLine())
                Assert.Equal("250 OK", Send(second, secondReader, "HELO second.example.jp"))

                ' QUIT from the first client closes only its own connection; the second is still
                ' answered afterwards.
                Assert.Equal("250 OK", Send(first, firstReader, "QUIT"))
                Assert.Null(firstReader.ReadLine())
                Assert.Equal("250 OK", Send(second, secondReader, "MAIL FROM:<taro@example.jp>"))

                ' When the client shuts down its sending side, the server receives zero bytes and
                ' closes the connection, so ReadLine returns Nothing.
                second.Client.Shutdown(SocketShutdown.Send)
                Assert.Null(secondReader.ReadLine())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub IdleClient_GetsTimeOutCheck()
        ' Idle time and check interval of 1 make the check fire soon after the greeting.
        Start("11026", "1", "1")
        Using client As TcpClient = Connect(11026)
            Dim received As String = ""
            Dim buffer(1023) As Byte
            Do Until received.Contains("[TimeOutCheck]")
                Dim count As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                ' A zero count means the server closed the connection before sending the check.
                Assert.NotEqual(0, count)
                received &= Encoding.ASCII.GetString(buffer, 0, count)
            Loop
            Assert.StartsWith("220 Sample SMTP Server", received)
        End Using
    End Sub
End Class
