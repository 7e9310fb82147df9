''' <summary>
''' A WinForms chat server in which a background thread listens on the IP and port typed into the
''' text boxes, and each accepted socket gets its own receive thread. The first character of every
''' received message picks the command: "0" registers a nickname, "9" removes it, "1" broadcasts,
''' and any other character relays a private message. HT maps each nickname to its socket, and every
''' change to HT and to the list box happens under SyncLock HT. OnlineList turns the list box into
''' the "L" roster, which is sent to everyone after each join or leave.
''' </summary>
Public Class Form1

    ''定義變數
    Private Server As System.Net.Sockets.TcpListener
    Private Client As System.Net.Sockets.Socket
    Private Th_Svr, Th_Clt As System.Threading.Thread
    Private HT As New Hashtable
    ''' <summary>
    ''' The event starts unsignaled, and each Set releases one WaitOne, so ServerSub cannot
    ''' overwrite the shared Client and Th_Clt until the new Listen thread has copied them.
    ''' </summary>
    Private Taken As New System.Threading.AutoResetEvent(False) ''監聽執行緒取得Client與Th_Clt後通知

    Private Sub Server_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text = MyIP() ''取得IP
    End Sub

    ''取得本機IP的副程式
    Public Function MyIP() As String
        Dim IPEntry As System.Net.IPHostEntry
        Dim IP As System.Net.IPAddress
        IPEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
        For Each IP In IPEntry.AddressList
            ' Only the first IPv4 address is returned, and IPv6 entries are skipped; if there is
            ' none, an empty string is returned.
            If IP.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then	''IPv4 
                Return IP.ToString
            End If
        Next
        Return ""
    End Function
    ''建立伺服器
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False ''可由不同執行緒來呼叫另一個執行緒所建立的控制項
        Th_Svr = New System.Threading.Thread(AddressOf ServerSub) ''建立伺服器執行緒
        ' Background threads do not keep the process alive after the form closes.
        Th_Svr.IsBackground = True ''將執行緒設為背景執行緒
        Th_Svr.Start() ''啟動執行緒 
        Button1.Enabled = False ''停用按鈕
    End Sub
    ''伺服器的主程序
    Private Sub ServerSub()
        Dim IP_End As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(TextBox1.Text), CInt(TextBox2.Text))
        Server = New System.Net.Sockets.TcpListener(IP_End) ''建立TCP物件
        ' Up to 100 connections may wait in the queue before AcceptSocket takes them.
        Server.Start(100) ''開始監聽，並可接受最近100個連線
        Do
            Client = Server.AcceptSocket() ''等待接受Client
            Th_Clt = New System.Threading.Thread(AddressOf Listen) ''建立監聽執行緒
            Th_Clt.IsBackground = True
            Th_Clt.Start()
            ' This pairs with Taken.Set in Listen, so each accepted socket is handed to exactly
            ' one thread.
            Taken.WaitOne() ''等監聽執行緒取得Client與Th_Clt，再接受下一個Client
        Loop
    End Sub
    ''監聽執行緒
    Private Sub Listen()
        Dim Sck As System.Net.Sockets.Socket = Client ''指向Socket
        Dim Th As System.Threading.Thread = Th_Clt ''指向該執行緒
        Taken.Set() ''已取得，可接受下一個Client
        While (True) ''形成無限回圈
            Try
                Dim ByteArray(1023) As Byte ''設定緩衝區
                Dim BL As Integer ''收到Bytes的長度
                Try
                    BL = Sck.Receive(ByteArray)
                Catch ex As System.Net.Sockets.SocketException
                    BL = 0
                Catch ex As System.ObjectDisposedException
                    BL = 0
                End Try
                ' A graceful close (Receive returns 0), a socket error and a disposed socket all
                ' end up here, so every nickname bound to this socket is dropped.
                If BL = 0 Then ''連線已中斷
                    RemoveUser(Sck)
                    Exit While
                End If
                Dim Recv As String = System.Text.Encoding.Default.GetString(ByteArray, 0, BL) ''將接到的Bytes轉成字串
                ' For example, "1hello" gives CMD "1" and Val "hello".
                Dim CMD As String = Recv.Substring(0, 1) ''取第一個字元為指令
                Dim Val As String = Recv.Substring(1) ''第二個以後的為訊息字串
                SyncLock HT ''一次只讓一個執行緒使用HT與線上名單
                    Select Case CMD
                        Case "0"
                            ' Hashtable.Add throws on a duplicate nickname, and the outer Catch
                            ' swallows it, so the second registration is ignored.
                            HT.Add(Val, Sck) ''將使用者新增到使用者管理集合中，Val為暱稱
                            Invoke(New MethodInvoker(Sub() Listbox1.Items.Add(Val))) ''通知在列表框顯示使用者暱稱
                            SendAll(OnlineList()) ''發送所有線上名單給所有人
                        Case "9"
                            ' For an unknown key HT returns Nothing, which never matches Sck, so a
                            ' client can remove only its own nickname.
                            If HT(Val) Is Sck Then ''只能移除自己的暱稱
                                HT.Remove(Val)
                                Invoke(New MethodInvoker(Sub() Listbox1.Items.Remove(Val)))
                                SendAll(OnlineList())
                                Sck.Close() ''關掉Client的Socket聯機
                                Th.Abort() ''中止這個執行緒
                            End If
                        Case "1"
                            ' The whole string is forwarded, command character included, so
                            ' receivers see "1hello".
                            SendAll(Recv) ''廣播訊息到所有連線，此第二訊息之後皆是傳遞給所有人的訊息
                        Case Else
                            ' The expected form is "<cmd><text>|<nickname>". For example,
                            ' "2hey|Bob" sends "2hey" to Bob's socket.
                            Dim Str_Array() As String = Val.Split("|") ''利用|當分隔字，區分對象與內容
                            SendTo(CMD & Str_Array(0), Str_Array(1)) ''傳送私人訊息 
                    End Select
                End SyncLock
            Catch ex As Exception

            End Try
        End While
    End Sub

    ''移除屬於指定Socket的使用者並關閉連線
    Private Sub RemoveUser(ByVal Sck As System.Net.Sockets.Socket)
        SyncLock HT
            Dim Names As New System.Collections.Generic.List(Of String)
            ' Names are collected first because removing entries from a Hashtable while
            ' enumerating it throws.
            For Each Entry As System.Collections.DictionaryEntry In HT
                If Entry.Value Is Sck Then Names.Add(CStr(Entry.Key))
            Next
            For Each Name As String In Names
                HT.Remove(Name)
                Invoke(New MethodInvoker(Sub() Listbox1.Items.Remove(Name)))
            Next
            Sck.Close()
            ' The roster is rebroadcast only when a nickname was actually removed.
            If Names.Count > 0 Then SendAll(OnlineList())
        End SyncLock
    End Sub

    Private Function OnlineList() As String
        ' For list entries Amy and Bob this returns "LAmy,Bob". An empty list gives just "L".
        Dim Str As String = "L" ''L代說線上名單
        For a As Integer = 0 To Listbox1.Items.Count - 1
            Str += Listbox1.Items(a)
            If a < Listbox1.Items.Count - 1 Then Str += ","
        Next
        Return Str
    End Function
    ''對指定的使用者傳送訊息     
    Private Sub SendTo(ByVal Str As String, ByVal User As String)
        Dim ByteArray() As Byte = System.Text.Encoding.Default.GetBytes(Str) ''取得字串文字
        Dim Sck As System.Net.Sockets.Socket = DirectCast(HT(User), System.Net.Sockets.Socket) ''由HasTable集合中取得指定Key的Socket物件
        Sck.Send(ByteArray, 0, ByteArray.Length, Net.Sockets.SocketFlags.None) ''將字元從指定Socket送出
    End Sub

    ''對所有使用者發送訊息
    Private Sub SendAll(ByVal Str As String)
        Dim ByteArray() As Byte = System.Text.Encoding.Default.GetBytes(Str) ''取得字串文字
        ' Each send is attempted separately, so one failed socket does not block delivery to the
        ' others.
        For Each Sck As System.Net.Sockets.Socket In HT.Values
            Try
                Sck.Send(ByteArray, 0, ByteArray.Length, Net.Sockets.SocketFlags.None) ''將字元從指定Socket送出
            Catch ex As System.Net.Sockets.SocketException ''送不出的連線略過，其他人照常收到
            End Try
        Next
    End Sub

    Private Sub Server_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' This ends the UI thread's message loop, and the background server and client threads
        ' stop with the process.
        Application.ExitThread() ''結束應用程序主執行緒
    End Sub
End Class
