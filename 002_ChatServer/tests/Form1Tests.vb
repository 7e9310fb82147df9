''' <summary>
''' Runs Form1 as a live chat server and talks to it over raw TcpClients. Open starts the form on
''' its own STA thread, enters loopback and a free port, then clicks the start button. Each message
''' is a one-character code plus text: 0 sets a name, 1 broadcasts, 2 sends privately to the name
''' after the bar, and 9 logs out. ReadUntil collects the stream until it ends with a suffix, and
''' Users reads ListBox1 through Invoke.
''' </summary>
Public Class Form1Tests

    <Fact>
    Public Sub LoggedInUsersGetTheListBroadcastsAndTheirPrivateMessages()
        Dim Form As Form1 = Open()
        ' Bob connects without LogIn so that both clients can be checked for the same "Lalice,bob"
        ' list.
        Using Alice As TcpClient = LogIn(Form, "alice"), Bob As TcpClient = Connect(Form)
            Send(Bob, "0bob")
            Assert.Equal("Lalice,bob", ReadUntil(Bob, "Lalice,bob"))
            Assert.Equal("Lalice,bob", ReadUntil(Alice, "Lalice,bob"))
            Assert.Equal({"alice", "bob"}, Users(Form))
            Send(Alice, "1hello")
            Assert.Equal("1hello", ReadUntil(Alice, "1hello"))
            Assert.Equal("1hello", ReadUntil(Bob, "1hello"))
            Send(Alice, "2psst|bob")
            Send(Alice, "1end")
            ' Bob gets the private text, without the bar and name, followed by the broadcast,
            ' while Alice gets only "1end", so the private message is not echoed to its sender.
            Assert.Equal("2psst1end", ReadUntil(Bob, "1end"))
            Assert.Equal("1end", ReadUntil(Alice, "1end"))
        End Using
        Close(Form)
    End Sub

    <Fact>
    Public Sub ClientsConnectingTogetherAreEachServed()
        Dim Form As Form1 = Open()
        ' All ten connect before any sends a name, so the server must hold every connection at
        ' once.
        Dim Clients() As TcpClient = Enumerable.Range(0, 10).Select(Function(i) Connect(Form)).ToArray()
        For i As Integer = 0 To 9
            Send(Clients(i), "0u" & i)
        Next
        Assert.Equal(Enumerable.Range(0, 10).Select(Function(i) "u" & i), Users(Form))
        For Each Client As TcpClient In Clients
            Client.Close()
        Next
        Close(Form)
    End Sub

    <Fact>
    Public Sub LogOutTakesOnlyOnesOwnName()
        Dim Form As Form1 = Open()
        Using Alice As TcpClient = LogIn(Form, "alice"), Bob As TcpClient = LogIn(Form, "bob")
            ReadUntil(Alice, "Lalice,bob")
            Send(Alice, "9bob")
            Send(Alice, "1end")
            ' The "1end" echo shows the server has handled the "9bob" message before the list is
            ' checked.
            Assert.Equal("1end", ReadUntil(Alice, "1end"))
            Assert.Equal({"alice", "bob"}, Users(Form))
            Send(Alice, "9alice")
            ' Bob's stream still holds the earlier broadcast, so the expected text starts with
            ' "1end".
            Assert.Equal("1endLbob", ReadUntil(Bob, "Lbob"))
            Assert.Equal({"bob"}, Users(Form))
            ' A zero-byte read means the server closed Alice's connection after her own logout.
            Assert.Equal(0, Alice.GetStream().Read(New Byte(9) {}, 0, 10))
        End Using
        Close(Form)
    End Sub

    <Fact>
    Public Sub DroppedConnectionLeavesTheList()
        Dim Form As Form1 = Open()
        Using Alice As TcpClient = LogIn(Form, "alice")
            LogIn(Form, "bob").Close()
            Assert.Equal("Lalice,bobLalice", ReadUntil(Alice, "bobLalice"))
            Assert.Equal({"alice"}, Users(Form))
        End Using
        Close(Form)
    End Sub

    ''顯示Form1，如使用者般輸入127.0.0.1與未使用的Port後啟動伺服器
    Private Shared Function Open() As Form1
        ' Port 0 lets the OS choose a free port, which is then released so the server can bind it.
        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        Dim Form As Form1 = Nothing
        Dim Shown As New ManualResetEventSlim()
        Dim UI As New Thread(Sub()
                                 Form = New Form1()
                                 AddHandler Form.Shown, Sub() Shown.Set()
                                 Application.Run(Form)
                             End Sub)
        UI.SetApartmentState(ApartmentState.STA)
        UI.Start()
        ' Waits up to ten seconds for the form to be shown, so that Form is set and can accept
        ' Invoke calls.
        Assert.True(Shown.Wait(10000))
        Form.Invoke(New MethodInvoker(Sub()
                                          Assert.Equal(Form.MyIP(), Form.TextBox1.Text)
                                          Form.TextBox1.Text = "127.0.0.1"
                                          Form.TextBox2.Text = Port.ToString()
                                          Form.Button1.PerformClick()
                                          Assert.False(Form.Button1.Enabled)
                                      End Sub))
        Return Form
    End Function

    Private Shared Sub Close(Form As Form1)
        Form.Invoke(New MethodInvoker(AddressOf Form.Close))
    End Sub

    ''登入後等到線上名單含有自己才返回，讓Client一個一個連線
    Private Shared Function LogIn(Form As Form1, Name As String) As TcpClient
        Dim Client As TcpClient = Connect(Form)
        Send(Client, "0" & Name)
        ' The list is comma-joined, so it ends with the newest name once the server has added it.
        ReadUntil(Client, Name)
        Return Client
    End Function

    Private Shared Function Connect(Form As Form1) As TcpClient
        Dim Client As New TcpClient()
        ' Retries up to 100 times at 50 ms intervals, about five seconds, while the server may not
        ' yet be listening.
        For i As Integer = 1 To 100
            Try
                Client.Connect("127.0.0.1", CInt(Form.TextBox2.Text))
                Exit For
            Catch ex As SocketException
                Thread.Sleep(50)
            End Try
        Next
        ' A missing reply then fails the read with an exception instead of hanging the test.
        Client.ReceiveTimeout = 5000
        Return Client
    End Function

    ''送出後稍等，讓伺服器分開收到每一則訊息
    Private Shared Sub Send(Client As TcpClient, Str As String)
        Dim ByteArray() As Byte = System.Text.Encoding.Default.GetBytes(Str)
        Client.GetStream().Write(ByteArray, 0, ByteArray.Length)
        Thread.Sleep(200)
    End Sub

    Private Shared Function ReadUntil(Client As TcpClient, Expected As String) As String
        Dim Recv As String = ""
        Dim ByteArray(1023) As Byte
        Do Until Recv.EndsWith(Expected)
            Dim BL As Integer = Client.GetStream().Read(ByteArray, 0, ByteArray.Length)
            ' A closed stream ends the loop early and returns the partial text, so the assertion
            ' shows what did arrive.
            If BL = 0 Then Exit Do
            Recv &= System.Text.Encoding.Default.GetString(ByteArray, 0, BL)
        Loop
        Return Recv
    End Function

    Private Shared Function Users(Form As Form1) As String()
        ' Invoke runs the read on the UI thread that owns ListBox1.
        Return DirectCast(Form.Invoke(New Func(Of String())(Function() Form.Listbox1.Items.Cast(Of String)().ToArray())), String())
    End Function
End Class
