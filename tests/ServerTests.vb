' Starts the server once, the way the program does, in a new working folder that holds the shipped data
Public Class ServerFixture
    Implements IDisposable

    ''' <summary>
    ''' The random folder name gives each test run a fresh working folder, so the database, room
    ''' file, uploads and images start from only the data copied in below.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ' the first connection, held until the end
    Private ReadOnly FirstClient As ChatClient

    Public Sub New()
        ' The server runs with this folder as its working folder, and the tests read Room, Files
        ' and Images in it directly; the folders are made before the server thread starts.
        Directory.CreateDirectory(Path.Combine(Folder, "Room"))
        Directory.CreateDirectory(Path.Combine(Folder, "Files"))
        Directory.CreateDirectory(Path.Combine(Folder, "Images"))
        ' The Path.Combine entry keeps the Room subfolder in both the source under the test output
        ' folder and the target, so Room\1.txt lands in the Room folder made above.
        For Each Data As String In {"BannedIPs.txt", Path.Combine("Room", "1.txt")}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Data), Path.Combine(Folder, Data))
        Next
        ' CurrentDirectory is process-wide and must be set before the server thread starts, so
        ' that the server's relative paths resolve inside Folder.
        Environment.CurrentDirectory = Folder
        ' As a background thread, the server does not keep the test process alive once the tests
        ' end; nothing here stops it.
        Dim Server As New Thread(AddressOf xoredServer.Main) With {.IsBackground = True}
        Server.Start()
        ' Connecting fails with a SocketException until the server listens on port 8000, so the
        ' loop retries every 100 ms; a successful connection also proves the server has sent its
        ' key.
        Do Until FirstClient IsNot Nothing
            Try
                FirstClient = New ChatClient("127.0.0.1")
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Only the held first client is closed; the background server thread stays up until the
    ''' process ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        FirstClient.Dispose()
    End Sub

End Class

''' <summary>
''' xUnit builds one ServerFixture for this whole class and hands it to each new ServerTests
''' instance, so every test talks to the same running server and database.
''' </summary>
Public Class ServerTests
    Implements IClassFixture(Of ServerFixture)

    Private Shared LastAddress As Integer = 1
    Private ReadOnly Server As ServerFixture

    Public Sub New(Server As ServerFixture)
        Me.Server = Server
    End Sub

    ' each client from an address of its own, so that one client's private packets and timeout don't touch another's
    Private Function Connect() As ChatClient
        Return New ChatClient("127.0.1." & Interlocked.Increment(LastAddress))
    End Function

    ''' <summary>
    ''' Registers with password "pw" and packet ID 1, which the server echoes back; regReturn 0 is
    ''' success, as the refusals in RegisterRefusesTakenAndBracketedNames answer 1.
    ''' </summary>
    Private Function Registered(Name As String) As ChatClient
        Dim Client As ChatClient = Connect()
        Client.Send("/register " & Name & " pw 1")
        Client.Receive("PacketID: 1 regReturn 0")
        ' the handler goes on after its answer: let it end before the client goes on
        Client.Sync()
        Return Client
    End Function

    ''' <summary>
    ''' Same password as Registered; packet ID 2 tells this answer apart from the registration's.
    ''' </summary>
    Private Function LoggedIn(Name As String) As ChatClient
        Dim Client As ChatClient = Registered(Name)
        Client.Send("/login " & Name & " pw 2")
        Client.Receive("PacketID: 2 logReturn 0")
        Client.Sync()
        Return Client
    End Function

    ' Name accepts the invite of FriendName
    Private Sub Befriend(Client As ChatClient, Name As String, FriendName As String)
        ' The accepter's name is given twice, the second time as the sender, which
        ' AcceptInviteSendsBothTheirNewLists shows must match for the acceptance to count; the
        ' friend list for Name marks it done.
        Client.Send("/AcceptInvite " & FriendName & " " & Name & " " & Name & " pw 5")
        Client.Receive("/SendFriendListToClient " & Name)
    End Sub

    ''' <summary>
    ''' Opens the server's SQLite file directly to see what was stored.
    ''' </summary>
    Private Function StoredPassword(Name As String) As String
        Using Connection As New SqliteConnection("Data Source=" & Path.Combine(Server.Folder, "Accounts.sqlite"))
            Connection.Open()
            Dim Command As SqliteCommand = Connection.CreateCommand()
            Command.CommandText = "SELECT Password FROM user WHERE Username = @Username"
            Command.Parameters.AddWithValue("@Username", Name)
            Return Command.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub StartMakesTheDatabaseAndCountsConnections()
        Using Client As ChatClient = Connect()
            ' Any number is accepted, because earlier tests may leave other clients connected.
            Assert.Matches("^/OnlineUsers \d+$", Client.Receive("/OnlineUsers"))
        End Using
        ' The bot account made at start is expected to hold "123" as it stands, while registered
        ' users hold the String2MD5 hash, as RegisterStoresTheHashedPassword checks.
        Assert.Equal("123", StoredPassword("[Bot]Core"))
    End Sub

    <Fact>
    Public Sub BannedAddressGetsTheKeyAndIsClosed()
        Dim BanFile As String = Path.Combine(Server.Folder, "BannedIPs.txt")
        ' no list bans nobody, and a line bans its own address, not the addresses it holds
        File.Delete(BanFile)
        Using Client As New ChatClient("127.0.9.9")
            Client.Sync()
        End Using
        File.WriteAllText(BanFile, "127.0.9.99" & Environment.NewLine & "127.0.9.8")
        Using Client As New ChatClient("127.0.9.9")
            Client.Sync()
        End Using
        Using Client As New ChatClient("127.0.9.8")
            ' a packet sent to all before the address was checked may come first
            Assert.True(Client.Reader.ReadLine() Is Nothing OrElse Client.Reader.ReadLine() Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub RegisterStoresTheHashedPassword()
        Using Client As ChatClient = Connect()
            Client.Send("/register reguser secret 7")
            ' Waiting for this ID and then comparing the whole line also checks the result code.
            Assert.Equal("PacketID: 7 regReturn 0", Client.Receive("PacketID: 7"))
        End Using
        Assert.Equal(Crypt.String2MD5("secret"), StoredPassword("reguser"))
    End Sub

    <Fact>
    Public Sub RegisterRefusesTakenAndBracketedNames()
        Using Client As ChatClient = Registered("regtaken")
            Client.Send("/register regtaken other 8")
            Assert.Equal("PacketID: 8 regReturn 1", Client.Receive("PacketID: 8"))
            ' A name holding "[" gets the same refusal code as a taken name.
            Client.Send("/register reg[x pw 9")
            Assert.Equal("PacketID: 9 regReturn 1", Client.Receive("PacketID: 9"))
        End Using
    End Sub

    <Fact>
    Public Sub LoginAnswersAndTellsEveryone()
        Using Client As ChatClient = Registered("loguser"), Other As ChatClient = Connect()
            Client.Send("/login loguser pw 3")
            Assert.Equal("PacketID: 3 logReturn 0", Client.Receive("PacketID: 3"))
            ' Other never logged in, yet receives the join announcement.
            Other.Receive("/JoinedPacket")
        End Using
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPassword()
        ' Neighbour connects from the same loopback address as Client, to tell a reply sent per
        ' connection from one sent per address.
        Using Client As ChatClient = Registered("logwrong"), Neighbour As New ChatClient(Client.Address)
            Client.Send("/login logwrong wrong 4")
            Assert.Equal("PacketID: 4 logReturn 1", Client.Receive("PacketID: 4"))
            ' an answer goes to its own connection, not to all from the same address
            Assert.DoesNotContain(Neighbour.Sync(), Function(Packet) Packet.StartsWith("PacketID"))
        End Using
    End Sub

    <Fact>
    Public Sub NickListAddsAndDeletesNames()
        Using Client As ChatClient = Connect()
            ' Each name in the list is wrapped as [~1]name[+1], and the bot entry comes first.
            Client.Send("/SendNick nickuser 1")
            Dim NickList As String = Client.Receive("/SendNickList")
            Assert.StartsWith("/SendNickList [~1][Bot]xored[+1]", NickList)
            Assert.Contains("[~1]nickuser[+1]", NickList)
            Client.Send("/DeleteNick nickuser")
            Assert.DoesNotContain("[~1]nickuser[+1]", Client.Receive("/SendNickList"))
        End Using
    End Sub

    <Fact>
    Public Sub HeartBeatSendsTheUsersSeenLately()
        Using Client As ChatClient = Registered("beatuser")
            Client.Send("/SendMyHeartBeat beatuser pw")
            Dim NickList As String = Client.Receive("/SendNickList")
            Assert.Contains("[~1][Bot]Core[+1]", NickList)
            Assert.Contains("[~1]beatuser[+1]", NickList)
            ' The online count must equal the number of [~1] entries: with only [Bot]Core and
            ' beatuser listed, it would be "/OnlineUsers 2".
            Assert.Equal("/OnlineUsers " & Regex.Matches(NickList, "\[~1\]").Count, Client.Receive("/OnlineUsers"))
        End Using
    End Sub

    <Fact>
    Public Sub ChatGoesToAllAndIntoTheRoom()
        ' the first message into an empty room starts its first file
        File.Delete(Path.Combine(Server.Folder, "Room", "1.txt"))
        Using Client As ChatClient = Registered("chatuser"), Other As ChatClient = Connect()
            ' Waiting for a timer tick clears the timeout that Registered's packets may have
            ' started, so the chat is not refused.
            Client.WaitTick()
            ' The fields are name, message, a number, extra text and password; the expected
            ' broadcast drops the number and the password.
            Client.Send("/Chat chatuser hello 3 extra pw")
            Assert.Equal("/ChatIncome: chatuser hello extra", Other.Receive("/ChatIncome"))
            ' The Sync answer comes after the chat handler finishes, so the room file is written
            ' before it is read.
            Client.Sync()
            Assert.Contains("chatuser: hello", File.ReadAllText(Path.Combine(Server.Folder, "Room", "1.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ChatRefusesLongMessagesAndPacketsInsideTheTimeout()
        Using Client As ChatClient = Registered("chatrules")
            Client.WaitTick()
            Client.Send("/Chat chatrules " & New String("x"c, 201) & " 1 extra pw")
            ' Matching on "/" takes the first packet of any kind, so nothing, not even a
            ' broadcast, may come before the refusal of a 201-character message.
            Assert.Equal("/TimeOutPacket: chatrules", Client.Receive("/"))
            ' The refused long message does not stop this one, but this accepted message starts a
            ' timeout that refuses the next.
            Client.Send("/Chat chatrules first 2 extra pw")
            Client.Receive("/ChatIncome: chatrules first")
            Client.Send("/Chat chatrules second 3 extra pw")
            Assert.Equal("/TimeOutPacket: chatrules", Client.Receive("/TimeOutPacket"))
        End Using
    End Sub

    <Fact>
    Public Sub ChatHistorySendsTheRoom()
        Using Client As ChatClient = Registered("historyuser"), Other As ChatClient = Connect()
            Client.WaitTick()
            Client.Send("/Chat historyuser remember 3 extra pw")
            Client.Sync()
            Other.Send("/RequestChat reader 6")
            Dim History As String = Other.Receive("reader SendWholeChat")
            ' In the history, spaces are stored as 'sp% and each line ends with ~nl=; the
            ' request's packet ID 6 closes the packet.
            Assert.Contains("historyuser:'sp%remember~nl=", History)
            Assert.EndsWith(" 6", History)
        End Using
    End Sub

    <Fact>
    Public Sub PrivateChatReachesTheLoggedInTarget()
        Using Target As ChatClient = LoggedIn("pctarget"), Sender As ChatClient = Registered("pcsender")
            Sender.WaitTick()
            Sender.Send("/PChat pctarget pcsender psst pw")
            Assert.Equal("/PChatInc pctarget pcsender psst", Target.Receive("/PChatInc"))
        End Using
    End Sub

    <Fact>
    Public Sub StopTypingLeavesTheOthersTyping()
        Using First As ChatClient = Registered("typefirst"), Second As ChatClient = Registered("typesecond")
            ' Each tick empties the typing list, so starting just after one leaves nearly a second
            ' for the steps below.
            Second.WaitTick()
            First.Send("/StartTyping typefirst 1 pw")
            Second.Receive("/SendTypingList typefirst~nl=")
            Second.Send("/StartTyping typesecond 2 pw")
            Second.Receive("/SendTypingList typefirst~nl=typesecond~nl=")
            Second.Send("/StopTyping typesecond 3 pw")
            ' Only the stopping user's entry goes; the other keeps its ~nl= terminator.
            Assert.Equal("/SendTypingList typefirst~nl=", Second.Receive("/SendTypingList"))
        End Using
    End Sub

    <Fact>
    Public Sub InviteGoesToAll()
        Using Sender As ChatClient = Registered("invsender"), Other As ChatClient = Connect()
            Sender.Send("/Invite invtarget invsender pw")
            ' Other never logged in and is not the target, yet gets the invite.
            Assert.Equal("/SendInviteToClient invtarget invsender", Other.Receive("/SendInviteToClient"))
        End Using
    End Sub

    <Fact>
    Public Sub InviteIsNotSentBetweenFriends()
        Using Sender As ChatClient = Registered("friendsender"), Target As ChatClient = Registered("friendtarget")
            Befriend(Sender, "friendsender", "friendtarget")
            Sender.Send("/Invite friendtarget friendsender pw")
            ' Sync returns every packet before its own answer, so an invite sent to anyone would
            ' appear here.
            Assert.DoesNotContain(Sender.Sync(), Function(Packet) Packet.StartsWith("/SendInviteToClient"))
        End Using
    End Sub

    <Fact>
    Public Sub AcceptInviteSendsBothTheirNewLists()
        Using Inviter As ChatClient = LoggedIn("accinviter"), Accepter As ChatClient = LoggedIn("accaccepter"), Other As ChatClient = Registered("accother")
            ' only the one who sends it accepts for himself
            Other.Send("/AcceptInvite accinviter accaccepter accother pw 5")
            Other.Sync()
            Inviter.Send("/RequestFriendList accinviter accinviter pw")
            Assert.Equal("/SendFriendListToClient accinviter ", Inviter.Receive("/SendFriendListToClient"))
            Accepter.Send("/AcceptInvite accinviter accaccepter accaccepter pw 5")
            Assert.Equal("/SendFriendListToClient accinviter [~1]accaccepter[+1]", Inviter.Receive("/SendFriendListToClient"))
            Assert.Equal("/SendFriendListToClient accaccepter [~1]accinviter[+1]", Accepter.Receive("/SendFriendListToClient"))
        End Using
    End Sub

    <Fact>
    Public Sub FriendListIsSentOnRequest()
        Using Client As ChatClient = Registered("listuser"), FriendClient As ChatClient = Registered("listfriend")
            Befriend(Client, "listuser", "listfriend")
            Client.Send("/RequestFriendList listuser listuser pw")
            Assert.Equal("/SendFriendListToClient listuser [~1]listfriend[+1]", Client.Receive("/SendFriendListToClient"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteFriendRemovesBothWholeEntries()
        Using Client As ChatClient = Registered("deluser"), Gone As ChatClient = Registered("delann"), Kept As ChatClient = Registered("delannie")
            Befriend(Client, "deluser", "delann")
            Befriend(Client, "deluser", "delannie")
            Client.Send("/DeleteFriend delann deluser pw")
            Client.Send("/RequestFriendList deluser deluser pw")
            ' "delann" is a prefix of "delannie": only the exact entry goes, and delann's own list
            ' is emptied too.
            Assert.Equal("/SendFriendListToClient deluser [~1]delannie[+1]", Client.Receive("/SendFriendListToClient"))
            Gone.Send("/RequestFriendList delann delann pw")
            Assert.Equal("/SendFriendListToClient delann ", Gone.Receive("/SendFriendListToClient"))
        End Using
    End Sub

    <Fact>
    Public Sub ImageIsStoredAndSent()
        Using Client As ChatClient = LoggedIn("imageuser"), Other As ChatClient = Registered("imageother")
            Other.WaitTick()
            Client.Send("/SendImage imageuser aW1hZ2U=")
            Client.Sync()
            ' only the user logged in on the connection sets his image
            Other.Send("/SendImage imageuser b3RoZXI=")
            Other.Sync()
            Client.Send("/RequestImage imageuser 4")
            Assert.Equal("/SendRequestedImage 4 imageuser aW1hZ2U=", Client.Receive("/SendRequestedImage"))
        End Using
    End Sub

    <Fact>
    Public Sub FilesAreStoredListedAndSent()
        Using Client As ChatClient = Registered("fileuser")
            Client.WaitTick()
            Client.Send("/SendFile fileuser ZGF0YQ== notes fileuser pw")
            Assert.Equal("/FileAccepted fileuser", Client.Receive("/FileAccepted"))
            ' The file is stored under its given name plus ".txt", and the upload answer already
            ' carries the new list.
            Assert.Contains("[~1]notes.txt[+1]", Client.Receive("/SendFileListToClient fileuser"))
            Client.Send("/RequestFileList fileuser")
            Assert.Contains("[~1]notes.txt[+1]", Client.Receive("/SendFileListToClient fileuser"))
            Client.Send("/RequestUpload notes someone")
            Assert.Equal("/SendFileToClient  someone ZGF0YQ==", Client.Receive("/SendFileToClient"))
        End Using
    End Sub

    <Fact>
    Public Sub SendFileRefusesAFileThatExists()
        Using Client As ChatClient = Registered("dupuser"), Other As ChatClient = Connect()
            Client.WaitTick()
            Client.Send("/SendFile dupuser Zmlyc3Q= dup dupuser pw")
            Client.Receive("/FileAccepted")
            Other.Send("/SendFile dupuser c2Vjb25k dup dupuser pw")
            ' "/File" matches either the acceptance or the refusal, so the check sees whichever
            ' came.
            Assert.Equal("/FileAlreadyExist dupuser", Other.Receive("/File"))
        End Using
        ' The refused upload leaves the first file's content in place.
        Assert.Equal("Zmlyc3Q=", File.ReadAllText(Path.Combine(Server.Folder, "Files", "dup.txt")))
    End Sub

    <Fact>
    Public Sub DisconnectTellsTheRest()
        Using Client As ChatClient = Connect()
            ' lets what earlier tests' disconnects announce pass
            Client.WaitTick()
            Dim Online As Integer
            Using Other As ChatClient = Connect()
                ' The count read while Other is connected; after Other closes, it must drop by
                ' one, for instance from 5 to 4.
                Online = CInt(Client.Receive("/OnlineUsers").Substring("/OnlineUsers ".Length))
            End Using
            Assert.Equal("/OnlineUsers " & (Online - 1), Client.Receive("/OnlineUsers"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleLinesGoToTheLogFile()
        Using Client As ChatClient = Connect()
            ' The Sync answer comes after the request is handled, so its log line is written
            ' before the file is read.
            Client.Sync()
            Dim Log As String = File.ReadAllText(Path.Combine(Server.Folder, "Log.txt"))
            Assert.Contains(Client.Address & ": Received connection", Log)
            Assert.Contains(Client.Address & ": Recv RequestFileListPacket", Log)
        End Using
    End Sub

End Class
