' A chat client over TCP from a loopback address of its own, speaking through the server's own Crypt
Public Class ChatClient
    Implements IDisposable

    Public ReadOnly Address As String
    Public ReadOnly Reader As StreamReader
    Private ReadOnly Tcp As TcpClient
    Private ReadOnly Writer As StreamWriter
    Private ReadOnly Key As String

    Public Sub New(Address As String)
        Me.Address = Address
        Tcp = New TcpClient(New IPEndPoint(IPAddress.Parse(Address), 0))
        Tcp.Connect(IPAddress.Loopback, 8000)
        Tcp.ReceiveTimeout = 5000
        Reader = New StreamReader(Tcp.GetStream())
        Writer = New StreamWriter(Tcp.GetStream())
        Key = Crypt.Decrypt(Reader.ReadLine(), "xored").Substring("/Key ".Length)
    End Sub

    Public Sub Send(Packet As String)
        Writer.WriteLine(Crypt.Encrypt(Packet, Key))
        Writer.Flush()
    End Sub

    ' every packet read until one starts with Start, that one last; the timer's packets keep coming, so it gives up after 5 s
    Public Function ReadUntil(Start As String) As List(Of String)
        Dim Packets As New List(Of String)
        Dim Waited As Stopwatch = Stopwatch.StartNew()
        Do
            Assert.True(Waited.ElapsedMilliseconds < 5000, "No packet " & Start)
            Packets.Add(Crypt.Decrypt(Reader.ReadLine(), Key))
        Loop Until Packets.Last().StartsWith(Start)
        Return Packets
    End Function

    Public Function Receive(Start As String) As String
        Return ReadUntil(Start).Last()
    End Function

    ' every packet sent before an answer that goes to this client alone
    Public Function Sync() As List(Of String)
        Send("/RequestFileList sync")
        Return ReadUntil("/SendFileListToClient sync")
    End Function

    ' the 1 s timer has just cleared the timeout list, and sends the emptied typing list to all
    Public Sub WaitTick()
        Receive("/SendTypingList ")
    End Sub

    ' closes the connection, and waits for the server to close its side
    Public Sub Dispose() Implements IDisposable.Dispose
        Tcp.Client.Shutdown(SocketShutdown.Send)
        Dim Waited As Stopwatch = Stopwatch.StartNew()
        Do While Reader.ReadLine() IsNot Nothing AndAlso Waited.ElapsedMilliseconds < 5000
        Loop
        Tcp.Close()
    End Sub

End Class
