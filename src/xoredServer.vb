Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Data.Sqlite
Imports System.Text.RegularExpressions
Imports System.Timers
Imports System.Security.Cryptography

''' <summary>
''' Runs a line-based TCP chat server. StartServer prepares the SQLite account database, starts two
''' periodic clearing timers and then accepts clients forever, giving each one a random session key
''' and its own thread running ListenToConnection. Every line a client sends is decrypted with that
''' key, split on runs of spaces and tested against each command marker in turn. The matching
''' handlers check accounts through CheckIfUserVerified, read or write the database and the Room,
''' Images and Files folders, and answer through SendPacket (all connections) or SendPrivatePacket
''' (one endpoint). The connection list, the user, heartbeat, typing and rate-limit lists and the
''' username-to-endpoint table are shared by all client threads and both timers, and the short timer
''' empties the rate-limit list so a blocked address is free again after one tick.
''' </summary>
Public Class xoredServer

    ''' <summary>
    ''' Read only once, when ipendpoint is initialised further down (field initialisers run in
    ''' declaration order), so assigning a new value after construction does not change the port the
    ''' listener binds to.
    ''' </summary>
    Public Port As Integer = 8000
    Public Users As Integer = 0
    ''' <summary>
    ''' Count of accepted, non-banned connections: raised in the accept loop, lowered when a
    ''' connection's read fails, and broadcast as /OnlineUsers after each change.
    ''' </summary>
    Public ConnectedUsers As Integer = 0
    ''' <summary>
    ''' Interval in milliseconds for iptimeoutclearer, copied into the timer once in StartServer, so
    ''' later changes do not affect a running server; it bounds how long an address stays
    ''' rate-limited and how long a typing entry lasts.
    ''' </summary>
    Public IP_TimeOut_Time As Integer = 1000
    ''' <summary>
    ''' Compared with the character length of the data field of a /SendImage line, not with a
    ''' decoded byte count.
    ''' </summary>
    Public MaxImageSize As Integer = 1398104 '1 MegaByte
    ''' <summary>
    ''' Same kind of limit, applied to the data field of a /SendFile line.
    ''' </summary>
    Public MaxFileSize As Integer = 1398104 '1 MegaByte
    ''' <summary>
    ''' Live connections; every access is wrapped in SyncLock list, and the send helpers iterate a
    ''' snapshot from ListCopy instead of the list itself.
    ''' </summary>
    Dim list As New List(Of Connection)
    ''' <summary>
    ''' Nick list for /SendNick and /DeleteNick; entries are names wrapped as [~1]name[+1] and are
    ''' sent concatenated with no separator, e.g. [~1][Bot]xored[+1][~1]ann[+1].
    ''' </summary>
    Public UserList As New System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Bare usernames, without the [~1]/[+1] wrapping, of users currently typing; emptied on every
    ''' iptimeoutclearer tick, so an entry lasts at most one interval unless /StartTyping is sent
    ''' again.
    ''' </summary>
    Public TypingUserList As New System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Wrapped names seen through login or /SendMyHeartBeat within the current 10 second window;
    ''' HeartBeatListClearer empties it, and its count after refilling is the online figure the
    ''' heartbeat handler broadcasts.
    ''' </summary>
    Public HeartBeatList As New System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Client IP strings that did a rate-limited action since the last iptimeoutclearer tick;
    ''' handlers check Contains before acting and Add afterwards. Entries are addresses without
    ''' ports, so all connections from one address share a single slot.
    ''' </summary>
    Public IpTimeOutList As New System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Both timers are System.Timers.Timer, so their Elapsed handlers run on thread-pool threads at
    ''' the same time as the client threads that read and add to the same lists.
    ''' </summary>
    Dim HeartBeatListClearer As New System.Timers.Timer
    Dim iptimeoutclearer As New System.Timers.Timer

    ''' <summary>
    ''' When True, StartServer puts BotName into UserList and the heartbeat handler keeps
    ''' [~1][Bot]Core[+1] in HeartBeatList, so the bot counts as one online user.
    ''' </summary>
    Public EnableBot As Boolean = True
    ''' <summary>
    ''' When False, /Chat still opens the current room file (creating it if missing) but writes no
    ''' line to it.
    ''' </summary>
    Public StoreOfflineChat As Boolean = True
    ''' <summary>
    ''' Gates only the per-file send inside /RequestChat; the requesting address is still
    ''' rate-limited when nothing is sent.
    ''' </summary>
    Public SendOfflineChatOnJoin As Boolean = True
    Public BotName As String = "[Bot]xored"
    ''' <summary>
    ''' Relative name resolved against the current directory both by SQLite and by the existence
    ''' check in StartServer; when that file is missing StartServer builds a fresh database.
    ''' </summary>
    Public DataBaseFileName As String = "Accounts.sqlite"

    ''' <summary>
    ''' Serves as a table of logged-in users: the item text holds [~1]name[+1] and subitem 1 the
    ''' connection's EndPoint string; /PChat and /AcceptInvite search it to route private packets,
    ''' and disconnect cleanup prunes it.
    ''' </summary>
    Private LvUserWithIp As New ListView

    Private server As TcpListener
    ''' <summary>
    ''' Overwritten by each AcceptTcpClient; only the accept loop uses it, and every connection
    ''' keeps its own stream in a Connection.
    ''' </summary>
    Private client As New TcpClient
    ''' <summary>
    ''' Built from Port during construction; IPAddress.Any listens on all local interfaces.
    ''' </summary>
    Private ipendpoint As New IPEndPoint(IPAddress.Any, Port)

    Public Sub Log(LogText As String)
        ' Locks on this server instance so lines appended by different client threads and timer
        ' threads do not interleave; Log.txt is placed in the current directory.
        SyncLock Me
            File.AppendAllText(My.Computer.FileSystem.CurrentDirectory() & "\" & "Log.txt", LogText & Environment.NewLine)
        End SyncLock
    End Sub

    ' transforms bytes to image
    Private Function BytesToImage(ByVal ImageBytes() As Byte) As Image
        ' convert bytes to stream
        Dim M As New MemoryStream(ImageBytes)
        ' set image
        Dim IMGResult As Image = Image.FromStream(M)
        ' return image
        Return IMGResult
    End Function

    ' transforms image to bytes
    Private Function ImageToBytes(ByVal Image As Image) As Byte()
        ' init stream
        Dim M As New MemoryStream()
        ' Saving with Image.RawFormat re-encodes in the format the image was loaded from, so an
        ' image produced by BytesToImage comes back in its original format.
        Dim IMGBytesResult() As Byte
        ' save image to stream
        Image.Save(M, Image.RawFormat)
        ' set byte converted image
        IMGBytesResult = M.ToArray()
        ' return bytes
        Return IMGBytesResult
    End Function

    Public Function TextStringToByteArray(ByRef str As String) As Byte()
        ' ByRef has no effect here because the string is only read. Encoding.Default depends on
        ' the runtime and machine settings, so a byte array only converts back correctly through
        ' ByteArrayToTextString on the same setup.
        Dim enc As System.Text.Encoding = System.Text.Encoding.Default
        Return enc.GetBytes(str)
    End Function

    Public Function ByteArrayToTextString(ByRef Barr() As Byte) As String
        ' Must use the same encoding as TextStringToByteArray for the round trip to return the
        ' original text.
        Dim enc As System.Text.Encoding = System.Text.Encoding.Default
        Return enc.GetString(Barr)
    End Function

    ' the connections at this moment: other threads add and remove them while a packet is sent
    Private Function ListCopy() As Connection()
        ' Locked on the same object as the Add in StartServer and the Remove in disconnect
        ' cleanup, so the returned array is a consistent snapshot even while those run.
        SyncLock list
            Return list.ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Broadcasts one line to every connection in the snapshot, including connections that have not
    ''' logged in yet; each copy is encrypted with that connection's own Key.
    ''' </summary>
    Private Sub SendPacket(s As String)
        For Each client As Connection In ListCopy()
            Try
                ' Locking the writer keeps two threads writing to the same client from
                ' interleaving their lines. A write that throws on a dead connection is ignored so
                ' the remaining clients still receive the packet; the connection itself is removed
                ' by its own listener thread when its read fails.
                SyncLock client.streamw
                    client.streamw.WriteLine(Crypt.Encrypt(s, client.Key))
                    client.streamw.Flush()
                End SyncLock
            Catch ex As Exception

            End Try
        Next
    End Sub


    ''' <summary>
    ''' Sends only to connections whose EndPoint string (address:port) equals EndPoint; the whole
    ''' snapshot is scanned, and nothing is sent when no connection matches, for example after the
    ''' target disconnected.
    ''' </summary>
    Private Sub SendPrivatePacket(s As String, EndPoint As String)
        For Each client As Connection In ListCopy()
            Try
                If client.EndPoint = EndPoint Then
                    SyncLock client.streamw
                        client.streamw.WriteLine(Crypt.Encrypt(s, client.Key))
                        client.streamw.Flush()
                    End SyncLock
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    Private Sub HeartBeatListClearerTick(sender As Object, e As ElapsedEventArgs)
        ' Empties the heartbeat window every 10 seconds; a name reappears only when its client
        ' sends /SendMyHeartBeat again or logs in.
        HeartBeatList.Clear()
    End Sub

    Private Sub iptimeoutclearertick(sender As Object, e As ElapsedEventArgs)
        ' Lifts every rate limit and drops every typing entry in the same tick.
        IpTimeOutList.Clear()
        TypingUserList.Clear()

        ' Sende die aktualisierte TypingUserList an alle Clients
        Dim listBuilder As New StringBuilder()
        ' TypingUserList was emptied just above, so this loop appends nothing and the broadcast is
        ' the bare "/SendTypingList " with no names.
        For Each item As String In TypingUserList
            listBuilder.Append(item).Append("~nl=")
        Next

        SendPacket("/SendTypingList " & listBuilder.ToString)
    End Sub


    ''' <summary>
    ''' Builds the per-connection session key from uppercase letters and digits. The length comes
    ''' from System.Random, whose upper bound is exclusive, so RandomString(10, 15) yields 10 to 14
    ''' characters, while each character comes from the cryptographic generator. Declared without an
    ''' As clause, so it returns Object holding a String.
    ''' </summary>
    Public Function RandomString(ByVal minCharacters As Integer, ByVal maxCharacters As Integer)
        Dim allowableChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        ' Static locals are created on the first call and reused by every later call.
        Static r As Random = New Random()
        Static rng As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim maxChars As Integer = r.Next(minCharacters, maxCharacters)

        ' create a StringBuilder to hold the pw until we build it
        Dim pw As New StringBuilder
        Dim buffer(0) As Byte
        ' Rejection sampling: with 36 allowed characters, limit = (256 \ 36) * 36 = 7 * 36 = 252,
        ' so bytes 252 to 255 are drawn again and each remaining byte value maps to a character
        ' exactly 7 times, giving every character the same chance.
        Dim limit As Integer = (256 \ allowableChars.Length) * allowableChars.Length

        ' build the pw one letter/number at a time
        For i As Integer = 1 To maxChars

            ' pick a letter/num
            Do
                rng.GetBytes(buffer)
            Loop While buffer(0) >= limit
            ' Example: byte 100 gives 100 Mod 36 = 28, which is the character 2 (A to Z take
            ' indexes 0 to 25, digits 0 to 9 take 26 to 35).
            Dim at As Integer = buffer(0) Mod allowableChars.Length

            ' grab the char from the string and append it to your pw
            pw.Append(allowableChars.Substring(at, 1))
        Next

        ' return the pw
        Return pw.ToString
    End Function

    ''' <summary>
    ''' Returns the absolute path of FileName inside Folder under the current directory, or Nothing
    ''' when the name resolves outside it. GetFullPath collapses segments such as ..\ before the
    ''' test, and BasePath keeps its trailing separator, so a sibling folder such as ImagesX does
    ''' not pass the prefix check. Example: Folder Images with FileName ..\Log.txt resolves to the
    ''' current directory's Log.txt, fails StartsWith and returns Nothing.
    ''' </summary>
    Private Function GetPathInFolder(ByVal Folder As String, ByVal FileName As String) As String
        Dim BasePath As String = Path.GetFullPath(My.Computer.FileSystem.CurrentDirectory() & "\" & Folder & "\")
        Dim FullPath As String = Path.GetFullPath(BasePath & FileName)
        If Not FullPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Return FullPath
    End Function

    ''' <summary>
    ''' Creates the user table and seeds row 1 for [Bot]Core. Called only when the database file is
    ''' missing; run against a file that already holds the table, CREATE TABLE would throw.
    ''' </summary>
    Private Sub CreateDataBase()
        Dim connection As New Microsoft.Data.Sqlite.SqliteConnection

        connection.ConnectionString = "Data Source=" & DataBaseFileName & ";"
        connection.Open()

        Dim command As SqliteCommand = connection.CreateCommand()

        ' Friends holds the user's friends concatenated as [~1]name[+1] items; it is the fourth
        ' column, which the friend handlers read by index 3.
        command.CommandText = "CREATE TABLE user(ID INTEGER PRIMARY KEY AUTOINCREMENT,Username TEXT,Password TEXT,Friends TEXT);"
        command.ExecuteNonQuery()

        command = connection.CreateCommand()
        ' Seeding ID 1 means the first registration, which uses row count + 1, receives ID 2.
        command.CommandText = "INSERT INTO user (ID, Username, Password, Friends) VALUES (1, '[Bot]Core', '123', '')"
        command.ExecuteNonQuery()

        command.Dispose()
        connection.Close()
    End Sub

    ''' <summary>
    ''' True when at least one row has this username and the Crypt.String2MD5 form of the password,
    ''' the same form registration stores. Every credential-checked command comes through here and
    ''' opens a new connection per call; database errors propagate to the caller.
    ''' </summary>
    Public Function CheckIfUserVerified(ByVal Username As String, ByVal Password As String) As Boolean
        Dim connection As New SqliteConnection()

        connection.ConnectionString = "Data Source=" & DataBaseFileName & ";"
        connection.Open()
        Dim command As SqliteCommand = connection.CreateCommand()
        Dim UserCount As Integer

        ' Values are bound as parameters rather than concatenated into the SQL text.
        command.CommandText = "SELECT count(*) FROM user WHERE Username=@Username AND Password=@Password"
        command.Parameters.AddWithValue("@Username", Username)
        command.Parameters.AddWithValue("@Password", Crypt.String2MD5(Password))
        UserCount = Convert.ToInt32(command.ExecuteScalar())
        command.Dispose()
        connection.Close()

        If UserCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Process entry point; StartServer loops forever, so Main never returns.
    ''' </summary>
    Public Shared Sub Main()
        Dim Server As New xoredServer
        Server.StartServer()
    End Sub

    ''' <summary>
    ''' The order matters: the database must exist before any client thread queries it, the listener
    ''' starts before the timers, and the accept loop at the end blocks this thread for the life of
    ''' the process.
    ''' </summary>
    Public Sub StartServer()

        ' Checks CurrentDirectory plus DataBaseFileName, the same location SQLite opens for the
        ' relative Data Source.
        If Not My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CurrentDirectory() & "\" & DataBaseFileName) Then
            Console.WriteLine("No Database found! Generating new one...")
            Console.WriteLine("--------------------------------------------------------------------")
            CreateDataBase()
        Else
            Console.WriteLine("Database found! Connecting to database...")
            Console.WriteLine("--------------------------------------------------------------------")
        End If

        Console.ForegroundColor = ConsoleColor.Cyan

        ' Sets up the two-column username/endpoint table used for private routing.
        LvUserWithIp.Columns.Add("Username")
        LvUserWithIp.Columns.Add("IP")
        LvUserWithIp.View = View.Details

        Console.WriteLine("Server has been started...")
        Log("Server has been started...")
        Console.WriteLine("--------------------------------------------------------------------")
        Log("--------------------------------------------------------------------")

        'Add BotNickname if EnableBot = True
        If EnableBot = True Then
            ' Added once here in wrapped form, so nick lists broadcast from UserList start with
            ' the bot.
            UserList.Add("[~1]" & BotName & "[+1]")
        End If

        Console.ResetColor()

        ' Start the SERVER
        server = New TcpListener(ipendpoint)
        ' Start begins queuing incoming connections; they are taken one at a time by the accept
        ' loop below.
        server.Start()

        HeartBeatListClearer.AutoReset = True
        ' Heartbeat window: HeartBeatList is emptied every 10 seconds for as long as the process
        ' runs.
        HeartBeatListClearer.Interval = 10000
        AddHandler HeartBeatListClearer.Elapsed, AddressOf HeartBeatListClearerTick
        HeartBeatListClearer.Start()

        iptimeoutclearer.AutoReset = True
        ' Rate-limit and typing window; the interval is taken from IP_TimeOut_Time at this moment
        ' only.
        iptimeoutclearer.Interval = IP_TimeOut_Time 'SERVER Client TimeOut in Milliseconds
        AddHandler iptimeoutclearer.Elapsed, AddressOf iptimeoutclearertick
        iptimeoutclearer.Start()

        ' Runs on the thread that called StartServer; AcceptTcpClient blocks until the next
        ' client, and each pass ends by handing the connection to its own thread, so a slow client
        ' does not hold up accepting others.
        Do
            ' WAIT, until a CLIENT connects.
            client = server.AcceptTcpClient()

            ' connect with CLIENT, send data.
            Dim newcon As New Connection
            ' The reader and writer wrap the same NetworkStream; every protocol message is one
            ' line of ciphertext.
            newcon.stream = client.GetStream()
            newcon.streamr = New StreamReader(newcon.stream)
            newcon.streamw = New StreamWriter(newcon.stream)
            ' IP (address only) is the key for bans and rate limits, while EndPoint (address:port)
            ' identifies this exact connection for private replies and the routing table.
            newcon.IP = CType(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString()
            newcon.EndPoint = client.Client.RemoteEndPoint.ToString()
            newcon.Key = RandomString(10, 15)
            'send Key
            newcon.streamw.WriteLine(Crypt.Encrypt("/Key " & newcon.Key, "xored"))
            newcon.streamw.Flush()
            ' The connection joins the broadcast list before the ban check below, and a banned one
            ' is taken out again straight after.
            SyncLock list
                list.Add(newcon)
            End SyncLock

            Dim clientIP As String = newcon.IP
            Dim BannedIpsFile As String = My.Computer.FileSystem.CurrentDirectory() & "\" & "BannedIPs.txt"
            ' BannedIPs.txt is read on every accept, one address per line, so edits apply to the
            ' next connection without a restart; a missing file means no bans.
            Dim BannedIps As String() = If(File.Exists(BannedIpsFile), File.ReadAllLines(BannedIpsFile), {})

            ' Matching is exact string equality between a file line and the address text, so stray
            ' spaces on a line prevent a match.
            If BannedIps.Contains(clientIP) Then
                SyncLock list
                    list.Remove(newcon)
                End SyncLock
                ' A banned connection is closed without a log line and without touching
                ' ConnectedUsers, and no listener thread is started for it.
                newcon.stream.Close()
                newcon.stream.Dispose()
                newcon.streamw.Close()
                newcon.streamw.Dispose()
                newcon.streamr.Close()
                newcon.streamr.Dispose()
            Else
                ' Set Console Text Color to Green
                Console.ForegroundColor = ConsoleColor.Green
                Console.WriteLine(clientIP & ": " & "Received connection")
                Log(clientIP & ": " & "Received connection")
                Console.WriteLine("--------------------------------------------------------------------")
                Log("--------------------------------------------------------------------")

                ' Only non-banned connections are counted; the new total goes to every client,
                ' including the one just added.
                ConnectedUsers += 1
                'Send Online User Value to the clients
                SendPacket("/OnlineUsers " & ConnectedUsers)
                'Reset Console Textcolor
                Console.ResetColor()
                'Listen to Connection
                Dim userThread As New Thread(AddressOf ListenToConnection)
                ' Thread.Start passes newcon as Object, and the relaxed delegate conversion hands
                ' it to ListenToConnection as a Connection.
                userThread.Start(newcon)

            End If

        Loop

    End Sub

    ''' <summary>
    ''' Serves one connection until a read fails. Each pass reads one encrypted line, decrypts it
    ''' with con.Key and runs every handler whose command marker occurs anywhere in the text, so a
    ''' line containing two markers, such as a chat message quoting /login, triggers both. Handlers
    ''' split on runs of spaces with field 0 as the command, and For Each over the single-element
    ''' strArr runs each body exactly once.
    ''' </summary>
    Private Sub ListenToConnection(con As Connection)

        Do
            Try

                Dim ClientIP As String = con.IP
                ' An exception while reading or decrypting jumps to the outer Catch, which tears
                ' the connection down; exceptions inside the handlers are caught by the inner Try
                ' and only drop that one line.
                Dim recv As String = Crypt.Decrypt(con.streamr.ReadLine, con.Key)
                ' Content to Client goes here
                Try

                    ' -------------------- RegisterSystem ------------------------
                    If recv.Contains("/register") Then
                        ' Expected form: /register <name> <password> <packetId>. With fewer fields
                        ' SplitString(3) throws, the inner Catch swallows it and the client gets
                        ' no regReturn.
                        Console.WriteLine(ClientIP & ": " & "Recv RegPacket")
                        Log(ClientIP & ": " & "Recv RegPacket")

                        Dim UsernameAvailable As Boolean = False
                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)
                            Console.WriteLine(ClientIP & ": " & "RecvID:{0}  |  RecvPW:{1}  |  PacketID:{2}", SplitString(1), "***", SplitString(3))
                            ' Log does no formatting, so the {0}-style placeholders are written
                            ' literally, followed by the values appended after them.
                            Log(ClientIP & ": " & "RecvID:{0}  |  RecvPW:{1}  |  PacketID:{2} " & SplitString(1) & " " & "***" & " " & SplitString(3))

                            Dim connection As New SqliteConnection()

                            connection.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                            connection.Open()
                            Dim command As SqliteCommand = connection.CreateCommand()
                            Dim UserCount As Integer
                            Dim NewID As Integer = 0

                            ' An exact match; SQLite compares TEXT with = case-sensitively by
                            ' default, so Ann and ann count as different names.
                            command.CommandText = "SELECT count(*) FROM user WHERE Username=@Username"
                            command.Parameters.AddWithValue("@Username", SplitString(1))
                            UserCount = Convert.ToInt32(command.ExecuteScalar())

                            If UserCount = 0 Then
                                UsernameAvailable = True
                                UserCount = UserCount + 1

                                command.Parameters.Clear()
                                ' The new ID is the current row count plus one; with only the
                                ' seeded bot row, count 1 gives ID 2.
                                command.CommandText = "SELECT count(*) FROM user"
                                NewID = Convert.ToInt32(command.ExecuteScalar())
                                NewID = NewID + 1

                            Else
                                UsernameAvailable = False
                            End If

                            command.Dispose()
                            connection.Close()

                            ' checkt ob Username enthält "[~1]" oder "[+1]"
                            If SplitString(1).Contains("[~1]") Then UsernameAvailable = False
                            If SplitString(1).Contains("[+1]") Then UsernameAvailable = False

                            ' checkt ob SonderZeichen verwendet wurden
                            If SplitString(1).Contains("[") Then UsernameAvailable = False
                            ' A name containing [ or ] would clash with the [~1]name[+1] wrapping
                            ' used in every list, so it is refused.
                            If SplitString(1).Contains("]") Then UsernameAvailable = False

                            If UsernameAvailable = False Then
                                Console.WriteLine(ClientIP & ": " & "Account does already exist.")
                                Log(ClientIP & ": " & "Account does already exist.")

                                ' regReturn 1 is sent both for a taken name and for a refused
                                ' character, so the client cannot tell the two apart.
                                SendPrivatePacket("PacketID: " & SplitString(3) & " regReturn 1", con.EndPoint)

                                Console.WriteLine("--------------------------------------------------------------------")
                                Log("--------------------------------------------------------------------")

                            Else
                                ' If this address registered or did another rate-limited action in
                                ' the current window, nothing is written and no reply is sent at
                                ' all.
                                If Not IpTimeOutList.Contains(ClientIP) Then
                                    Dim connection2 As New SqliteConnection()
                                    connection2.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                    connection2.Open()
                                    Dim command2 As SqliteCommand = connection2.CreateCommand()

                                    command2.CommandText = "INSERT INTO user (ID, Username, Password, Friends) VALUES (@ID, @Username, @Password, '')"
                                    command2.Parameters.AddWithValue("@ID", NewID)
                                    command2.Parameters.AddWithValue("@Username", SplitString(1))
                                    ' The password is stored in the Crypt.String2MD5 form that
                                    ' CheckIfUserVerified compares against.
                                    command2.Parameters.AddWithValue("@Password", Crypt.String2MD5(SplitString(2)))
                                    command2.ExecuteNonQuery()

                                    command2.Dispose()
                                    connection2.Close()

                                    Log(ClientIP & ": " & "Account " & Chr(34) & SplitString(1) & Chr(34) & " " & " " & "has been created.")
                                    Console.WriteLine(ClientIP & ": " & "Account " & Chr(34) & SplitString(1) & Chr(34) & " " & " " & "has been created.")
                                    SendPrivatePacket("PacketID: " & SplitString(3) & " regReturn 0", con.EndPoint)
                                    Console.WriteLine("--------------------------------------------------------------------")
                                    Log("--------------------------------------------------------------------")
                                    ' Marks the address so a second registration before the next
                                    ' iptimeoutclearer tick is ignored.
                                    IpTimeOutList.Add(ClientIP)
                                End If
                            End If
                        Next
                    End If
                    ' -------------------- RegisterSystem --> END ----------------
                    ' -------------------- LoginSystem      ------------------------
                    If recv.Contains("/login") Then

                        ' Expected form: /login <name> <password> <packetId>; the fields are
                        ' copied out before the account check.
                        Console.WriteLine(ClientIP & ": " & "Recv LoginPacket")
                        Log(ClientIP & ": " & "Recv LoginPacket")

                        Dim AccountExist As Boolean = False
                        Dim SplitString(), strArr() As String
                        Dim RecvUsername, RecvPassword, PacketID As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)
                            RecvUsername = SplitString(1)
                            RecvPassword = SplitString(2)
                            PacketID = SplitString(3)
                        Next
                        Console.WriteLine(ClientIP & ": " & "RecvID:{0}  |  RecvPW:{1}  |  PacketID:{2}", RecvUsername, "***", PacketID)
                        Log(ClientIP & ": " & "RecvID:{0}  |  RecvPW:{1}  |  PacketID:{2} " & RecvUsername & " " & "***" & " " & PacketID)
                        Try
                            ' A database error counts as a failed login instead of reaching the
                            ' inner Catch, so the client still receives logReturn 1.
                            If CheckIfUserVerified(RecvUsername, RecvPassword) = True Then
                                AccountExist = True
                            Else
                                AccountExist = False
                            End If
                        Catch ex As Exception
                            AccountExist = False
                        End Try

                        If AccountExist = False Then
                            Console.WriteLine(ClientIP & ": " & "Wrong username or password.")
                            Log(ClientIP & ": " & "Wrong username or password.")
                            SendPrivatePacket("PacketID: " & PacketID & " logReturn 1", con.EndPoint)

                            Console.WriteLine("--------------------------------------------------------------------")
                            Log("--------------------------------------------------------------------")

                        Else

                            Console.WriteLine(ClientIP & ": " & "Account " & Chr(34) & RecvUsername & Chr(34) & " " & " " & "has logged in.")
                            Log(ClientIP & ": " & "Account " & Chr(34) & RecvUsername & Chr(34) & " " & " " & "has logged in.")
                            SendPrivatePacket("PacketID: " & PacketID & " logReturn 0", con.EndPoint)

                            ' Login counts as a heartbeat, so the user appears in the next
                            ' heartbeat broadcast without waiting for one.
                            HeartBeatList.Add("[~1]" & RecvUsername & "[+1]")
                            ' Binds the connection to an account; /SendImage accepts uploads only
                            ' under this name.
                            con.Username = RecvUsername

                            Dim GotItem As Boolean = False
                            ' Only the first login of a name is recorded with its endpoint. A
                            ' later login of the same name from another connection keeps the
                            ' earlier endpoint until that connection's cleanup removes it, and it
                            ' triggers no /JoinedPacket broadcast.
                            For Each m As ListViewItem In LvUserWithIp.Items
                                If m.SubItems(0).Text.Equals("[~1]" & RecvUsername & "[+1]") Then
                                    GotItem = True
                                    Exit For
                                End If
                            Next
                            If Not GotItem Then
                                Dim item = LvUserWithIp.Items.Add("[~1]" & RecvUsername & "[+1]")
                                item.SubItems.Add(con.EndPoint)
                                Console.WriteLine("--------------------------------------------------------------------")
                                Log("--------------------------------------------------------------------")
                                SendPacket("/JoinedPacket")
                            End If
                        End If
                    End If
                    ' -------------------- LoginSystem --> END ----------------

                    ' -------------------- SendNickPacket Handle --------------
                    If recv.Contains("/SendNick") Then
                        ' Expected form: /SendNick <name> <packetId>. The name goes into UserList
                        ' in wrapped form, and only a newly added name causes the full list to be
                        ' broadcast.
                        Console.WriteLine(ClientIP & ": " & "Recv SendNickPacket")
                        Log(ClientIP & ": " & "Recv SendNickPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            Console.WriteLine(ClientIP & ": " & "PacketID:{0} ", SplitString(2))
                            Log(ClientIP & ": " & "PacketID:{0} " & SplitString(2))

                            Dim SaveString As String
                            If Not UserList.Contains("[~1]" & SplitString(1) & "[+1]") Then
                                UserList.Add("[~1]" & SplitString(1) & "[+1]")

                                ' SaveString starts as Nothing; += treats Nothing as an empty
                                ' string, so the first name starts the concatenation.
                                SaveString = Nothing
                                For Each User As String In UserList
                                    SaveString += User
                                Next

                                SendPacket("/SendNickList" & " " & SaveString)
                                Console.WriteLine("Current Nicks: " & SaveString)
                            Else
                                ' In this branch SaveString was never assigned, so the line shows
                                ' no names and nothing is broadcast.
                                Console.WriteLine("Current Nicks: " & SaveString)
                            End If
                        Next
                    End If
                    ' -------------------- SendNickPacket Handle --> END ------


                    ' -------------------- SendMyHeartBeat Handler -----------
                    If recv.Contains("/SendMyHeartBeat") Then
                        ' '/SendMyHeartBeat[username][id][time]

                        Dim SplitString(), strArr() As String
                        ' Expected form: /SendMyHeartBeat <name> <password> ...; only verified
                        ' credentials refresh the entry.
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            If CheckIfUserVerified(SplitString(1), SplitString(2)) = True Then

                                'Not sure does "If EnableBot = True Then" deactivates HeartBeatListTick clear. So I add a workaround...

                                If EnableBot = True Then
                                    ' The bot entry is added back on each verified heartbeat,
                                    ' because the 10 second clear removes it along with the users.
                                    If HeartBeatList.Contains("[~1][Bot]Core[+1]") = False Then
                                        HeartBeatList.Add("[~1][Bot]Core[+1]")
                                    End If
                                End If

                                If HeartBeatList.Contains("[~1]" & SplitString(1) & "[+1]") = False Then
                                    HeartBeatList.Add("[~1]" & SplitString(1) & "[+1]")
                                End If

                                ' Example: the bot plus ann and bob gives "/SendNickList
                                ' [~1][Bot]Core[+1][~1]ann[+1][~1]bob[+1]" followed by
                                ' "/OnlineUsers 3"; this count includes the bot and can differ
                                ' from ConnectedUsers, which the accept loop and cleanup
                                ' broadcast.
                                Dim SaveString As String = ""
                                For Each User As String In HeartBeatList
                                    SaveString += User
                                Next
                                SendPacket("/SendNickList" & " " & SaveString)
                                SendPacket("/OnlineUsers " & HeartBeatList.Count)
                            End If
                        Next
                    End If
                    ' -------------------- SendMyHeartBeat Handler --> END ---

                    ' -------------------- InvitePacket Handler --------------
                    If recv.Contains("/Invite") Then
                        ' Expected form: /Invite <target> <sender> <senderPassword>; the sender's
                        ' credentials are checked, the target's account is not looked up.
                        Console.WriteLine(ClientIP & ": " & "Recv InvitePacket")
                        Log(ClientIP & ": " & "Recv InvitePacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            ' 1. InviteTarget | 2. SenderUsername | 3. SenderPassword
                            Log(ClientIP & ": " & "InviteTaget:{0}  |  SenderUsername:{1}  |  SenderPassword:{2} " & SplitString(1) & " " & SplitString(2) & " " & "***")
                            Console.WriteLine(ClientIP & ": " & "InviteTaget:{0}  |  SenderUsername:{1}  |  SenderPassword:{2}", SplitString(1), SplitString(2), "***")
                            'Validate that sender is Loggedin!
                            If CheckIfUserVerified(SplitString(2), SplitString(3)) = True Then
                                'Check Friend exists
                                Dim connection As New SqliteConnection()
                                connection.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection.Open()
                                Dim command As SqliteCommand = connection.CreateCommand()
                                ' Reads only the sender's Friends value; the Object from
                                ' ExecuteScalar is converted to String implicitly.
                                command.CommandText = "SELECT Friends FROM user Where Username = @Username"
                                command.Parameters.AddWithValue("@Username", SplitString(2))
                                Dim FriendList As String = command.ExecuteScalar()
                                command.Dispose()
                                connection.Close()

                                ' The invite is broadcast to every connection, whatever user it
                                ' belongs to, carrying target and sender names, and only when the
                                ' target is not already in the sender's Friends.
                                If Not FriendList.Contains("[~1]" & SplitString(1) & "[+1]") Then
                                    SendPacket("/SendInviteToClient " & SplitString(1) & " " & SplitString(2))
                                End If
                            End If
                            Log("--------------------------------------------------------------------")
                            Console.WriteLine("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- InvitePacket Handler --> END ------

                    ' -------------------- DeleteFriendPacket Handler --------
                    If recv.Contains("/DeleteFriend") Then
                        ' Expected form: /DeleteFriend <target> <sender> <senderPassword>. The
                        ' friendship is removed on both sides: the target from the sender's
                        ' Friends, then the sender from the target's, each step on its own
                        ' database connection.
                        Console.WriteLine(ClientIP & ": " & "Recv DeleteFriendPacket")
                        Log(ClientIP & ": " & "Recv DeleteFriendPacket")


                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            ' 1. DeleteTarget | 2. SenderUsername | 3. SenderPassword
                            Log(ClientIP & ": " & "DeleteTaget:{0}  |  SenderUsername:{1}  |  SenderPassword:{2}" & SplitString(1) & " " & SplitString(2) & " " & "***")
                            Console.WriteLine(ClientIP & ": " & "DeleteTaget:{0}  |  SenderUsername:{1}  |  SenderPassword:{2}", SplitString(1), SplitString(2), "***")
                            'Validate that sender is Loggedin!
                            If CheckIfUserVerified(SplitString(2), SplitString(3)) = True Then
                                Dim FriendList As String = ""

                                Dim connection As New SqliteConnection()

                                connection.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection.Open()
                                Dim command As SqliteCommand = connection.CreateCommand()

                                command.CommandText = "SELECT * FROM user Where Username = @Username"
                                command.Parameters.AddWithValue("@Username", SplitString(2))

                                Dim sqlDataReader = command.ExecuteReader()

                                While sqlDataReader.Read()
                                    ' Index 3 is the Friends column in the CREATE TABLE order; if
                                    ' no row matches, FriendList stays empty.
                                    FriendList = sqlDataReader(3)

                                End While

                                command.Dispose()
                                connection.Close()


                                ' Replace removes every occurrence of the wrapped name. Example:
                                ' [~1]ann[+1][~1]bob[+1] with bob removed becomes [~1]ann[+1]; a
                                ' name that is absent leaves the text unchanged.
                                FriendList = FriendList.Replace("[~1]" & SplitString(1) & "[+1]", "")

                                Dim connection2 As New SqliteConnection()
                                connection2.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection2.Open()
                                Dim command2 As SqliteCommand = connection2.CreateCommand()

                                command2.CommandText = "UPDATE user SET Friends=@Friends WHERE Username=@Username"
                                command2.Parameters.AddWithValue("@Friends", FriendList)
                                command2.Parameters.AddWithValue("@Username", SplitString(2))
                                command2.ExecuteNonQuery()

                                command2.Dispose()
                                connection2.Close()

                                Dim FriendList2 As String = ""

                                Dim connection3 As New SqliteConnection()

                                connection3.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection3.Open()
                                Dim command3 As SqliteCommand = connection3.CreateCommand()

                                command3.CommandText = "SELECT * FROM user Where Username = @Username"
                                command3.Parameters.AddWithValue("@Username", SplitString(1))

                                Dim sqlDataReader2 = command3.ExecuteReader()

                                While sqlDataReader2.Read()
                                    FriendList2 = sqlDataReader2(3)

                                End While

                                command3.Dispose()
                                connection3.Close()

                                ' If the target account does not exist, FriendList2 stays empty
                                ' and the UPDATE below matches no row.
                                FriendList2 = FriendList2.Replace("[~1]" & SplitString(2) & "[+1]", "")

                                Dim connection4 As New SqliteConnection()
                                connection4.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection4.Open()
                                Dim command4 As SqliteCommand = connection4.CreateCommand()

                                command4.CommandText = "UPDATE user SET Friends=@Friends WHERE Username=@Username"
                                command4.Parameters.AddWithValue("@Friends", FriendList2)
                                command4.Parameters.AddWithValue("@Username", SplitString(1))
                                command4.ExecuteNonQuery()

                                command4.Dispose()
                                connection4.Close()

                            End If
                            Console.WriteLine("--------------------------------------------------------------------")
                            Log("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- DeleteFriendPacket Handler --> END

                    ' -------------------- AcceptInvitePacket Handler --------
                    If recv.Contains("/AcceptInvite") Then
                        Console.WriteLine(ClientIP & ": " & "Recv AcceptInvitePacket")
                        Log(ClientIP & ": " & "Recv AcceptInvitePacket")

                        ' Example: /AcceptInvite RecvUser SenderUsername SenderPassword Registration - TimeStamp
                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            ' Field 2 is the accepting user and field 1 the user being added; the
                            ' check below requires field 3 to repeat field 2 and verifies that
                            ' user with the password in field 4.
                            SplitString = rx.Split(Field)

                            ' /AcceptInvite[Id][Sender][SenderUsername][SenderPassword][PacketID]
                            ' 1. AcceptInviteTarget | 2. Sender | 3. SenderUsername | 4. SenderPassword | 5. PacketID
                            Console.WriteLine(ClientIP & ": " & "AcceptTarget:{0}  |  Sender:{1}  |  SenderUsername:{2}  |  SenderPassword:{3}  |  PacketID:{1}", SplitString(1), SplitString(2), SplitString(3), "***", SplitString(5))
                            Log(ClientIP & ": " & "AcceptTarget:{0}  |  Sender:{1}  |  SendeUsername:{2}  |  SenderPassword:{3}  |  PacketID:{1} " & SplitString(1) & " " & SplitString(2) & " " & SplitString(3) & " " & "***" & " " & SplitString(5))
                            'Validate that sender is Login in!
                            If SplitString(3) = SplitString(2) AndAlso CheckIfUserVerified(SplitString(3), SplitString(4)) = True Then

                                ' Both Friends lists are read first, and the link is added only
                                ' when neither already names the other, so a repeated accept
                                ' changes nothing and sends nothing.
                                Dim FriendList As String = ""
                                Dim FriendList2 As String = ""

                                Dim connection As New SqliteConnection()

                                connection.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection.Open()
                                Dim command As SqliteCommand = connection.CreateCommand()

                                command.CommandText = "SELECT * FROM user Where Username = @Username"
                                command.Parameters.AddWithValue("@Username", SplitString(2))

                                Dim sqlDataReader = command.ExecuteReader()

                                While sqlDataReader.Read()
                                    FriendList = sqlDataReader(3)

                                End While

                                command.Dispose()
                                connection.Close()

                                Dim connection3 As New SqliteConnection()

                                connection3.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection3.Open()
                                Dim command3 As SqliteCommand = connection3.CreateCommand()

                                command3.CommandText = "SELECT * FROM user Where Username = @Username"
                                command3.Parameters.AddWithValue("@Username", SplitString(1))

                                Dim sqlDataReader2 = command3.ExecuteReader()

                                While sqlDataReader2.Read()
                                    FriendList2 = sqlDataReader2(3)

                                End While

                                command3.Dispose()
                                connection3.Close()


                                ' Example: bob with [~1]ann[+1] accepting carl whose list is empty
                                ' gives bob [~1]ann[+1][~1]carl[+1] and carl [~1]bob[+1].
                                If FriendList.Contains("[~1]" & SplitString(1) & "[+1]") = False Then
                                    If FriendList2.Contains("[~1]" & SplitString(2) & "[+1]") = False Then

                                        Dim FriendListToSend As String = FriendList
                                        FriendListToSend += "[~1]" & SplitString(1) & "[+1]"

                                        Dim connection2 As New SqliteConnection()
                                        connection2.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                        connection2.Open()
                                        Dim command2 As SqliteCommand = connection2.CreateCommand()

                                        command2.CommandText = "UPDATE user SET Friends=@Friends WHERE Username=@Username"
                                        command2.Parameters.AddWithValue("@Friends", FriendListToSend)
                                        command2.Parameters.AddWithValue("@Username", SplitString(2))
                                        command2.ExecuteNonQuery()

                                        command2.Dispose()
                                        connection2.Close()

                                        Dim FriendListToSend2 As String = FriendList2
                                        FriendListToSend2 += "[~1]" & SplitString(2) & "[+1]"

                                        Dim connection4 As New SqliteConnection()
                                        connection4.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                        connection4.Open()
                                        Dim command4 As SqliteCommand = connection4.CreateCommand()

                                        command4.CommandText = "UPDATE user SET Friends=@Friends WHERE Username=@Username"
                                        command4.Parameters.AddWithValue("@Friends", FriendListToSend2)
                                        command4.Parameters.AddWithValue("@Username", SplitString(1))
                                        command4.ExecuteNonQuery()

                                        command4.Dispose()
                                        connection4.Close()

                                        Dim clientconip As String = Nothing
                                        ' Searches the routing table for the target's endpoint;
                                        ' the loop runs downward without Exit For, so if several
                                        ' items match, the one nearest index 0 is the one kept.
                                        For x As Integer = LvUserWithIp.Items.Count - 1 To 0 Step -1
                                            Dim item As ListViewItem = LvUserWithIp.Items(x)
                                            If item.SubItems(0).Text = "[~1]" & SplitString(1) & "[+1]" Then
                                                clientconip = item.SubItems(1).Text
                                            End If
                                        Next
                                        ' The target is told its new list only when it appears in
                                        ' the routing table; the accepting connection always
                                        ' receives its own updated list.
                                        If Not String.IsNullOrEmpty(clientconip) Then
                                            SendPrivatePacket("/SendFriendListToClient " & SplitString(1) & " " & FriendListToSend2, clientconip)
                                        End If
                                        SendPrivatePacket("/SendFriendListToClient " & SplitString(2) & " " & FriendListToSend, con.EndPoint)
                                    End If
                                End If
                            End If
                            Log("--------------------------------------------------------------------")
                            Console.WriteLine("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- AcceptInvitePacket Handler --> END

                    ' -------------------- RequestFriendListPacket Handler ------------
                    If recv.Contains("/RequestFriendList") Then
                        ' Expected form: /RequestFriendList <name> <forName> <password>. Field 1
                        ' is verified with the password, then the list of field 2 is read with the
                        ' same password hash, so a list comes back only for an account holding
                        ' that password; otherwise the reply carries an empty list.
                        Console.WriteLine(ClientIP & ": " & "Recv RequestFriendListPacket")
                        Log(ClientIP & ": " & "Recv RequestFriendListPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            ' 1. RequestedUsername | 2. Requesting for | 3. PW
                            Console.WriteLine(ClientIP & ": " & "RequestedName:{0}  |  Username:{1}  |  Password:{2}", SplitString(1), SplitString(2), "***")
                            Log(ClientIP & ": " & "RequestedName:{0}  |  Username:{1}  |  Password:{2} " & SplitString(1) & " " & SplitString(2) & " " & "***")
                            'Validate that sender is Loggedin!
                            If CheckIfUserVerified(SplitString(1), SplitString(3)) = True Then

                                Dim connection As New SqliteConnection()

                                connection.ConnectionString = "Data Source=" & DataBaseFileName & ";"
                                connection.Open()
                                Dim command As SqliteCommand = connection.CreateCommand()

                                command.CommandText = "SELECT * FROM user Where Username = @Username AND Password = @Password"
                                command.Parameters.AddWithValue("@Username", SplitString(2))
                                command.Parameters.AddWithValue("@Password", Crypt.String2MD5(SplitString(3)))

                                Dim sqlDataReader = command.ExecuteReader()
                                Dim OutputFriendList As String = ""

                                While sqlDataReader.Read()
                                    OutputFriendList = sqlDataReader(3)

                                End While

                                command.Dispose()
                                connection.Close()

                                ' The reply goes only to the requesting connection and names field
                                ' 2, so the client can tell whose list it is.
                                SendPrivatePacket("/SendFriendListToClient " & SplitString(2) & " " & OutputFriendList, con.EndPoint)
                            End If
                            Console.WriteLine("--------------------------------------------------------------------")
                            Log("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- RequestFriendListPacket Handler --> END ----

                    ' -------------------- DeleteNickPacket Handle ------------
                    If recv.Contains("/DeleteNick") Then
                        ' Expected form: /DeleteNick <name>; removes the wrapped name from
                        ' UserList and rebroadcasts the rest, even when the name was not present.
                        Console.WriteLine(ClientIP & ": " & "Recv DeleteNickPacket")
                        Log(ClientIP & ": " & "Recv DeleteNickPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)
                            Console.WriteLine(ClientIP & ": " & "PacketID:{0} ", SplitString(1))
                            Log(ClientIP & ": " & "PacketID:{0} " & SplitString(1))
                            UserList.Remove("[~1]" & SplitString(1) & "[+1]")

                            ' With an empty list SaveString stays Nothing and the packet is just
                            ' "/SendNickList ".
                            Dim SaveString As String = Nothing
                            For Each User As String In UserList
                                SaveString += User
                            Next

                            SendPacket("/SendNickList" & " " & SaveString)
                        Next
                    End If
                    ' -------------------- DeleteNickPacket Handle --> END ------

                    ' -------------------- StartTypingPacket Handle ------------
                    If recv.Contains("/StartTyping") Then
                        ' Expected form: /StartTyping <name> <packetId> <password>; field 3 is the
                        ' password checked together with field 1.
                        Console.WriteLine(ClientIP & ": " & "Recv StartTypingPacket")
                        Log(ClientIP & ": " & "Recv StartTypingPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            Console.WriteLine(ClientIP & ": " & "RecvSender:{0}  |  PacketID:{1}  ", SplitString(1), SplitString(2))
                            Log(ClientIP & ": " & "RecvSender:{0}  |  PacketID:{1}  " & SplitString(1) & " " & SplitString(2))

                            If CheckIfUserVerified(SplitString(1), SplitString(3)) = True Then
                                If Not TypingUserList.Contains(SplitString(1)) Then
                                    ' Stored bare, without [~1]/[+1], unlike the nick and
                                    ' heartbeat lists.
                                    TypingUserList.Add(SplitString(1))
                                End If
                                If Not TypingUserList.Count = 0 Then
                                    Dim listBuilder As New StringBuilder()

                                    ' Names are joined with the ~nl= marker, including a trailing
                                    ' one; e.g. ann and bob give "/SendTypingList ann~nl=bob~nl=".
                                    For Each item As String In TypingUserList
                                        listBuilder.Append(item).Append("~nl=")
                                    Next

                                    SendPacket("/SendTypingList " & listBuilder.ToString)
                                End If
                            End If
                            Console.WriteLine("--------------------------------------------------------------------")
                            Log("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- StartTypingPacket Handle --> END  ------

                    ' -------------------- StopTypingPacket Handle ------------
                    If recv.Contains("/StopTyping") Then

                        ' Same fields as /StartTyping; the list is rebroadcast after every
                        ' verified stop, even when it is now empty.
                        Console.WriteLine(ClientIP & ": " & "Recv StopTypingPacket")
                        Log(ClientIP & ": " & "Recv StopTypingPacket")

                        Dim SplitString(), strArr() As String

                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            Console.WriteLine(ClientIP & ": " & "RecvSender:{0}  |  PacketID:{1}  ", SplitString(1), SplitString(2))
                            Log(ClientIP & ": " & "RecvSender:{0}  |  PacketID:{1}  " & SplitString(1) & " " & SplitString(2))

                            If CheckIfUserVerified(SplitString(1), SplitString(3)) = True Then


                                If TypingUserList.Contains(SplitString(1)) Then
                                    TypingUserList.Remove(SplitString(1))
                                End If

                                Dim listBuilder As New StringBuilder()
                                For Each item As String In TypingUserList
                                    listBuilder.Append(item).Append("~nl=")
                                Next
                                SendPacket("/SendTypingList " & listBuilder.ToString)


                            End If
                            Log("--------------------------------------------------------------------")
                            Console.WriteLine("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- StopTypingPacket Handle --> END  ------

                    ' -------------------- RequestChatPacket Handle ------------
                    If recv.Contains("/RequestChat") Then
                        ' Expected form: /RequestChat <name> <packetId>. The stored room history
                        ' goes back to this connection only, one packet per Room file, and the
                        ' address is then rate-limited.
                        Log(ClientIP & ": " & "Recv RequestChatPacket")
                        Console.WriteLine(ClientIP & ": " & "Recv RequestChatPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            If Not IpTimeOutList.Contains(ClientIP) Then
                                ' A missing Room folder makes GetFiles throw; the inner Catch
                                ' swallows it and the client receives nothing.
                                Dim d As New DirectoryInfo(My.Computer.FileSystem.CurrentDirectory & "\Room\")
                                Dim Files As FileInfo() = d.GetFiles() 'Getting all files
                                ' Files are ordered by the number in their name, so 10.txt follows
                                ' 9.txt rather than 1.txt; a file whose name is not an integer
                                ' makes CInt throw and ends the whole request with nothing sent.
                                Dim FileList As FileInfo() = Files.OrderBy(Function(fi) CInt(Path.GetFileNameWithoutExtension(fi.Name))).ToArray()

                                For Each FI As System.IO.FileInfo In FileList
                                    Dim rx As New Regex(" +")
                                    SplitString = rx.Split(Field)
                                    Console.WriteLine(ClientIP & ": " & "PacketID:{0} ", SplitString(1))
                                    Log(ClientIP & ": " & "PacketID:{0} " & SplitString(1))

                                    Dim PacketID As String = SplitString(2)
                                    Dim LoadChat As String = My.Computer.FileSystem.ReadAllText(My.Computer.FileSystem.CurrentDirectory() & "\Room\" & FI.Name)
                                    ' Newlines and spaces are swapped for the markers ~nl= and
                                    ' 'sp% so a whole file travels as one space-free field of a
                                    ' single line. Example: "a b", a newline, then "c" becomes
                                    ' a'sp%b~nl=c.
                                    LoadChat = LoadChat.Replace(System.Environment.NewLine, "~nl=")
                                    LoadChat = LoadChat.Replace(" ", "'sp%")
                                    If SendOfflineChatOnJoin = True Then
                                        ' This reply starts with the requester's name rather than
                                        ' a slash command: "<name> SendWholeChat <history>
                                        ' <packetId>".
                                        SendPrivatePacket(SplitString(1) & " SendWholeChat " & LoadChat & " " & PacketID, con.EndPoint)
                                    End If
                                Next

                                ' Added only after all files are sent, so a second /RequestChat
                                ' from this address is ignored until the next iptimeoutclearer
                                ' tick.
                                IpTimeOutList.Add(ClientIP)
                            End If
                            Log("--------------------------------------------------------------------")
                            Console.WriteLine("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- RequestChatPacket Handle --> END  ------

                    ' -------------------- SendImagePacket Handler ------------
                    If recv.Contains("/SendImage") Then
                        ' Expected form: /SendImage <name> <imageData>. The data is kept as text
                        ' in Images\<name>.txt, replacing any earlier image for that name.
                        Log(ClientIP & ": " & "Recv SendImagePacket")
                        Console.WriteLine(ClientIP & ": " & "Recv SendImagePacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}

                        For Each Field As String In strArr
                            ' '/SendImage[username][id][time][data]
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)
                            Dim RecvUsername As String = SplitString(1)
                            Dim RecvImage As String = SplitString(2)

                            Console.WriteLine(ClientIP & ": " & "Recvd Image")
                            Log(ClientIP & ": " & "Recvd Image")

                            If SplitString(2).Length < MaxImageSize Then 'only saves image on server if it is smaller than MaxImageSize, a too large image can crash the client
                                Dim ImagePath As String = GetPathInFolder("Images", RecvUsername & ".txt")
                                ' Stored only when the address is not rate-limited, the name stays
                                ' inside Images, and the name equals the one this connection
                                ' logged in with; every other case, like an oversized image, gets
                                ' no reply.
                                If Not IpTimeOutList.Contains(ClientIP) AndAlso ImagePath IsNot Nothing AndAlso RecvUsername = con.Username Then
                                    If My.Computer.FileSystem.FileExists(ImagePath) Then
                                        My.Computer.FileSystem.DeleteFile(ImagePath)
                                    End If
                                    Dim objWriter As New System.IO.StreamWriter(ImagePath)
                                    objWriter.Write(RecvImage)
                                    objWriter.Close()

                                    IpTimeOutList.Add(ClientIP)
                                End If
                            End If
                            Log("--------------------------------------------------------------------")
                            Console.WriteLine("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- SendImagePacket Handler --> END  -------

                    ' -------------------- ChatPacket Handler --------------
                    If recv.Contains("/Chat") Then
                        ' Fields used: /Chat <name> <message> <packetId> <extra> <password>, with
                        ' field 4 forwarded as is and field 5 the password. The message must
                        ' arrive without spaces, since any space would split it into further
                        ' fields.
                        Console.WriteLine(ClientIP & ": " & "Recv ChatPacket")
                        Log(ClientIP & ": " & "Recv ChatPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            '/Chat[Username][Message][PacketID]
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            Console.WriteLine(ClientIP & ": " & "RecvID:{0}  |  RecvMessage:{1}  |  PacketID:{2}", SplitString(1), SplitString(2), SplitString(3))
                            Log(ClientIP & ": " & "RecvID:{0}  |  RecvMessage:{1}  |  PacketID:{2} " & SplitString(1) & " " & SplitString(2) & " " & SplitString(3))

                            ' With fewer than six fields one of these lookups throws and the inner
                            ' Catch drops the whole message.
                            Dim ClientMessage As String = SplitString(4)
                            Dim ClientPassword As String = SplitString(5)

                            Console.WriteLine(ClientIP & ": " & "Account " & Chr(34) & SplitString(1) & Chr(34) & " " & " " & "has sent a Message.")
                            Log(ClientIP & ": " & "Account " & Chr(34) & SplitString(1) & Chr(34) & " " & " " & "has sent a Message.")

                            If Not String.IsNullOrEmpty(SplitString(2)) Then 'Check if message is not empty
                                If CheckIfUserVerified(SplitString(1), ClientPassword) = True Then
                                    ' A rate-limited sender and a message over 200 characters both
                                    ' cause "/TimeOutPacket: <name>" to be broadcast to every
                                    ' connection; a wrong password or an empty message produces
                                    ' nothing.
                                    If Not IpTimeOutList.Contains(ClientIP) Then
                                        If Not SplitString(2).Length > 200 Then

                                            ' The chat is broadcast before it is stored, so
                                            ' clients see it even if writing the room file fails
                                            ' afterwards.
                                            SendPacket("/ChatIncome: " & SplitString(1) & " " & SplitString(2) & " " & ClientMessage)

                                            'Get Number of Files in Room Directory
                                            Dim FileCount As Integer = System.IO.Directory.GetFiles(My.Computer.FileSystem.CurrentDirectory() & "\Room\", "*.txt").Count
                                            'Search FileSize of Last File in Directory
                                            Dim LastFile As String = Math.Max(FileCount, 1)
                                            Dim LastFileInfo As FileInfo
                                            LastFileInfo = New FileInfo(My.Computer.FileSystem.CurrentDirectory() & "\Room\" & LastFile & ".txt")
                                            Dim LastFileSize As Long = If(LastFileInfo.Exists, LastFileInfo.Length, 0)
                                            'If FileSize < 500kb save to file  or ELSE create a new File
                                            If LastFileSize < 500000 Then
                                                Using w As StreamWriter = File.AppendText(My.Computer.FileSystem.CurrentDirectory() & "\Room\" & LastFile & ".txt")
                                                    If StoreOfflineChat = True Then
                                                        ' The spaces around the dash are written as the 'sp%
                                                        ' marker already, the same marker /RequestChat uses
                                                        ' when sending history.
                                                        w.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "'sp%" & "-" & "'sp%" & SplitString(1) & ": " & SplitString(2))
                                                    End If
                                                End Using
                                            Else
                                                FileCount = FileCount + 1
                                                Using w As StreamWriter = File.AppendText(My.Computer.FileSystem.CurrentDirectory() & "\Room\" & FileCount & ".txt")
                                                    If StoreOfflineChat = True Then
                                                        w.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "'sp%" & "-" & "'sp%" & SplitString(1) & ": " & SplitString(2))
                                                    End If
                                                End Using
                                            End If

                                            ' Only a stored, broadcast chat sets the rate limit;
                                            ' rejected messages do not.
                                            IpTimeOutList.Add(ClientIP)
                                        Else
                                            SendPacket("/TimeOutPacket: " & SplitString(1))
                                        End If
                                    Else
                                        SendPacket("/TimeOutPacket: " & SplitString(1))
                                    End If
                                End If
                            End If ' End empty message check
                            Log("--------------------------------------------------------------------")
                            Console.WriteLine("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- ChatPacket Handler --> END  ---------

                    ' -------------------- PrivateChatPacket Handler ----------
                    If recv.Contains("/PChat") Then
                        ' Expected form: /PChat <target> <sender> <message> <password>; field 2 is
                        ' verified. The message goes only to the target's connection found in the
                        ' routing table; if the target is offline nothing is delivered, yet the
                        ' sender's address is still rate-limited.
                        Log(ClientIP & ": " & "Recv PrivateChatPacket")
                        Console.WriteLine(ClientIP & ": " & "Recv PrivateChatPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            '/PChat[Username][Message][PacketID][]
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)
                            Dim ClientPassword As String = SplitString(4)
                            If CheckIfUserVerified(SplitString(2), ClientPassword) = True Then
                                If Not IpTimeOutList.Contains(ClientIP) Then
                                    ' A message over 200 characters is dropped with no reply and
                                    ' no rate limit.
                                    If Not SplitString(3).Length > 200 Then

                                        Console.WriteLine(ClientIP & ": " & "RecvSender:{0}  |  RecvTarget:{1}  |  RecvMessage:{2}", SplitString(2), SplitString(1), SplitString(3))
                                        Log(ClientIP & ": " & "RecvSender:{0}  |  RecvTarget:{1}  |  RecvMessage:{2} " & SplitString(2) & " " & SplitString(1) & " " & SplitString(3))

                                        Console.WriteLine(ClientIP & ": " & "Account " & Chr(34) & SplitString(2) & Chr(34) & " " & " " & "has sent " & SplitString(1) & " " & "a PrivateMessage.")
                                        Log(ClientIP & ": " & "Account " & Chr(34) & SplitString(2) & Chr(34) & " " & " " & "has sent " & SplitString(1) & " " & "a PrivateMessage.")

                                        Dim clientconip As String = Nothing
                                        For x As Integer = LvUserWithIp.Items.Count - 1 To 0 Step -1
                                            Dim item As ListViewItem = LvUserWithIp.Items(x)
                                            If item.SubItems(0).Text = "[~1]" & SplitString(1) & "[+1]" Then
                                                clientconip = item.SubItems(1).Text
                                            End If
                                        Next
                                        If Not String.IsNullOrEmpty(clientconip) Then
                                            ' The target receives "/PChatInc <target> <sender>
                                            ' <message>", so it learns who wrote to it.
                                            SendPrivatePacket("/PChatInc " & SplitString(1) & " " & SplitString(2) & " " & SplitString(3), clientconip)
                                        End If

                                        Console.WriteLine("--------------------------------------------------------------------")
                                        Log("--------------------------------------------------------------------")

                                        IpTimeOutList.Add(ClientIP)
                                    Else
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' -------------------- PrivateChatPacket Handler --> END  ----

                    ' -------------------- SendFilePacket Handler ----------
                    If recv.Contains("/SendFile") Then
                        ' Fields used: /SendFile <user> <data> <fileName> <reqUser> <reqPassword>;
                        ' field 4 and 5 are the credentials checked, field 1 is only echoed back
                        ' in the file list reply.
                        Log(ClientIP & ": " & "Recv SendFilePacket")
                        Console.WriteLine(ClientIP & ": " & "Recv SendFilePacket by (see logfile)")

                        Dim SplitString() As String
                        Dim strArr() As String = {recv}
                        For Each Field As String In strArr
                            '/SendFile[username][id][time][FileData][username][FileName][time][data]
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)
                            Dim RecvUsername As String = SplitString(1)
                            Dim RecvFile As String = SplitString(2)
                            Dim RecvFileName As String = SplitString(3)
                            ' A real space would split the file name into separate fields, so
                            ' spaces arrive as [+1] and are restored here.
                            RecvFileName = RecvFileName.Replace("[+1]", " ")
                            Dim RecvReqUsername As String = SplitString(4)
                            Dim RecvReqPassword As String = SplitString(5)

                            Console.WriteLine(ClientIP & ": " & "Recvd File")
                            Log(ClientIP & ": " & "Recvd File")

                            ' An oversized file, failed credentials, a rate-limited address or a
                            ' name that leaves the Files folder all end without any reply.
                            If SplitString(2).Length < MaxFileSize Then 'only saves file on server if it is smaller than MaxFileSize, a too large file can crash the client

                                If CheckIfUserVerified(RecvReqUsername, RecvReqPassword) = True Then

                                    ' Stored as Files\<name>.txt; unlike images, an existing file
                                    ' is never overwritten, and the client gets /FileAlreadyExist
                                    ' instead.
                                    Dim FilePath As String = GetPathInFolder("Files", RecvFileName & ".txt")
                                    If Not IpTimeOutList.Contains(ClientIP) AndAlso FilePath IsNot Nothing Then
                                        If Not My.Computer.FileSystem.FileExists(FilePath) Then

                                            Dim objWriter As New System.IO.StreamWriter(FilePath)
                                            objWriter.Write(RecvFile)
                                            objWriter.Close()

                                            IpTimeOutList.Add(ClientIP)
                                            SendPrivatePacket("/FileAccepted " & RecvReqUsername, con.EndPoint)
                                            Log(ClientIP & ": " & "Recv SendFilePacket by " & RecvReqUsername)
                                            Console.WriteLine(ClientIP & ": " & "FileAccepted")


                                            Dim SaveString As String = ""

                                            ' The refreshed list wraps each stored file name,
                                            ' extension included, e.g. [~1]notes.txt[+1], and is
                                            ' sent only to the uploader.
                                            Dim d As New DirectoryInfo(My.Computer.FileSystem.CurrentDirectory & "\Files\")
                                            Dim Files As FileInfo() = d.GetFiles()
                                            For Each fi In Files
                                                SaveString += "[~1]" & fi.Name & "[+1]"
                                            Next
                                            SendPrivatePacket("/SendFileListToClient " & SplitString(1) & " " & SaveString, con.EndPoint)

                                        Else
                                            SendPrivatePacket("/FileAlreadyExist " & RecvReqUsername, con.EndPoint)
                                            Console.WriteLine(ClientIP & ": " & "File does already exist")
                                        End If
                                    End If
                                End If
                            End If
                            Log("--------------------------------------------------------------------")
                            Console.WriteLine("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- SendFilePacket Handler --> END  ----

                    ' -------------------- RequestUploadPacket Handler --------
                    If recv.Contains("/RequestUpload") Then
                        ' Expected form: /RequestUpload <fileName> <target>; the stored text of
                        ' Files\<fileName>.txt is sent back to the requester only.
                        Console.WriteLine(ClientIP & ": " & "Recv RequestUploadPacket")
                        Log(ClientIP & ": " & "Recv RequestUploadPacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            '/Upload[File][Target]
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            Console.WriteLine(ClientIP & ": " & "RecvFile:" & SplitString(1) & "  |  RecvTarget:" & SplitString(2))
                            Log(ClientIP & ": " & "RecvFile:" & SplitString(1) & "  |  RecvTarget:" & SplitString(2))

                            Try
                                Dim UploadPath As String = GetPathInFolder("Files", SplitString(1) & ".txt")
                                If UploadPath IsNot Nothing Then
                                    Dim ReadFileToUpload As String = My.Computer.FileSystem.ReadAllText(UploadPath)
                                    ' The packet has two spaces after the command; clients
                                    ' splitting on runs of spaces still see target as field 1 and
                                    ' the content as field 2. A missing file makes ReadAllText
                                    ' throw, the local Catch drops it and no reply is sent.
                                    SendPrivatePacket("/SendFileToClient " & " " & SplitString(2) & " " & ReadFileToUpload, con.EndPoint)
                                End If
                            Catch ex As Exception

                            End Try
                            Console.WriteLine("--------------------------------------------------------------------")
                            Log("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- RequestUploadPacket Handler --> END  ----

                    ' -------------------- RequestFileListPacket Handler --------
                    If recv.Contains("/RequestFileList") Then
                        ' Expected form: /RequestFileList <name>; the reply echoes field 1
                        ' followed by every file in the Files folder, wrapped the same way as
                        ' after an upload.
                        Console.WriteLine(ClientIP & ": " & "Recv RequestFileListPacket")
                        Log(ClientIP & ": " & "Recv RequestFileListPacket")
                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            Dim SaveString As String = ""

                            Dim d As New DirectoryInfo(My.Computer.FileSystem.CurrentDirectory & "\Files\")
                            Dim Files As FileInfo() = d.GetFiles()
                            For Each fi In Files
                                SaveString += "[~1]" & fi.Name & "[+1]"
                            Next
                            ' A missing Files folder makes GetFiles throw before this send, so the
                            ' client receives no list at all.
                            SendPrivatePacket("/SendFileListToClient " & SplitString(1) & " " & SaveString, con.EndPoint)
                        Next
                        Console.WriteLine("--------------------------------------------------------------------")
                        Log("--------------------------------------------------------------------")
                    End If
                    ' -------------------- RequestFileListPacket Handler --> END  ----

                    ' -------------------- RequestImagePacket Handler --------
                    If recv.Contains("/RequestImage") Then
                        ' Expected form: /RequestImage <name> <packetId>; the reply is
                        ' "/SendRequestedImage <packetId> <name> <data>" read from
                        ' Images\<name>.txt.
                        Console.WriteLine(ClientIP & ": " & "Recv RequestImagePacket")
                        Log(ClientIP & ": " & "Recv RequestImagePacket")

                        Dim SplitString(), strArr() As String
                        strArr = {recv}
                        For Each Field As String In strArr
                            '/RequestImage[Image][Packetid]
                            Dim rx As New Regex(" +")
                            SplitString = rx.Split(Field)

                            Console.WriteLine(ClientIP & ": " & "RecvTarget:" & SplitString(1) & "  |  PacketID:" & SplitString(2))
                            Log(ClientIP & ": " & "RecvTarget:" & SplitString(1) & "  |  PacketID:" & SplitString(2))

                            Console.WriteLine(ClientIP & ": " & "Requested " & Chr(34) & SplitString(1) & Chr(34) & " image.")
                            Log(ClientIP & ": " & "Requested " & Chr(34) & SplitString(1) & Chr(34) & " image.")

                            Try
                                Dim ImagePath As String = GetPathInFolder("Images", SplitString(1) & ".txt")
                                If ImagePath IsNot Nothing Then
                                    Dim ReadFileToUpload As String = My.Computer.FileSystem.ReadAllText(ImagePath)
                                    ' A user with no stored image makes ReadAllText throw; the
                                    ' local Catch drops it and the requester gets no reply.
                                    SendPrivatePacket("/SendRequestedImage" & " " & SplitString(2) & " " & SplitString(1) & " " & ReadFileToUpload, con.EndPoint)
                                End If
                            Catch ex As Exception

                            End Try
                            Console.WriteLine("--------------------------------------------------------------------")
                            Log("--------------------------------------------------------------------")
                        Next
                    End If
                    ' -------------------- RequestImagePacket Handler --> END  ----

                Catch ex As Exception
                End Try

            Catch ex As Exception
                Try
                    ' Cleanup after a failed read; it runs once per connection and ends the thread
                    ' through Exit Do. Removing the connection from list first keeps later
                    ' broadcasts from reaching it.
                    Dim clientIP As String = con.IP
                    SyncLock list
                        list.Remove(con)
                    End SyncLock
                    con.stream.Close()
                    con.stream.Dispose()
                    con.streamw.Close()
                    con.streamw.Dispose()
                    con.streamr.Close()
                    con.streamr.Dispose()

                    ' Walks backwards so removing an item does not shift the indexes still to
                    ' visit; items are matched by this connection's endpoint, so a name bound to
                    ' another connection stays.
                    For x As Integer = LvUserWithIp.Items.Count - 1 To 0 Step -1
                        Dim item As ListViewItem = LvUserWithIp.Items(x)
                        If item.SubItems(1).Text = con.EndPoint Then
                            LvUserWithIp.Items.Remove(item)
                        End If
                    Next

                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(clientIP & ": " & "lost connection.")
                    Log(clientIP & ": " & "lost connection.")
                    Console.WriteLine("--------------------------------------------------------------------")
                    Log("--------------------------------------------------------------------")


                    ' UserList, HeartBeatList and TypingUserList are left alone here; the
                    ' heartbeat entry lapses at the next 10 second clear and the typing entry at
                    ' the next iptimeoutclearer tick.
                    ConnectedUsers -= 1
                    SendPacket("/OnlineUsers " & ConnectedUsers)
                    'Reset Textcolor
                    Console.ResetColor()
                    Users -= 1
                Catch ex2 As Exception
                End Try
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Per-connection state shared by the accept loop, the listener thread and the send helpers;
    ''' Username stays Nothing until a successful /login on this connection.
    ''' </summary>
    Private Class Connection
        Public stream As NetworkStream
        Public streamw As StreamWriter
        Public streamr As StreamReader
        Public IP As String
        ''' <summary>
        ''' The address:port text that SendPrivatePacket and the routing table use to pick out this
        ''' one connection.
        ''' </summary>
        Public EndPoint As String
        ''' <summary>
        ''' Session key from RandomString; sent once under the fixed key, then used to encrypt and
        ''' decrypt every line in both directions.
        ''' </summary>
        Public Key As String
        Public Username As String
    End Class
End Class
