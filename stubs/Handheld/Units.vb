' Handheld: a plain stand-in for the instrument, a device that is not rebuilt. It plays units on
' loopback, each given on the command line as one argument
'     address;model name;model code;board ID reply;package version number;name;storage folder
' where the address "usb" marks the unit attached by USB, served on 127.0.0.1. The board ID reply
' is what GetBoardID returns ("cpu,clock,decode,boardid"). Network units answer REQUEST_ID on UDP
' 10777; every unit serves the ConnectionDLL stand-in over TCP, and its storage folder stands for
' its cards (/card0/... is made under it, the OS image is kept there as vxWorks.bin).
Public Class Units
    Implements IDisposable

    Private ReadOnly Sockets As New List(Of Socket)
    Private ReadOnly OSLoaded As New Dictionary(Of String(), Date)

    Public Shared Sub Main(ByVal Args() As String)
        Using New Units(Args)
            Console.WriteLine("Handheld stand-in: " & Args.Length & " unit(s) running; stop with Ctrl+C.")
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

    Public Sub New(ByVal Args() As String)
        For Each Arg As String In Args
            Dim Unit() As String = Arg.Split(";"c)
            Dim Listener As TcpListener
            If Unit(0) = "usb" Then
                Listener = New TcpListener(IPAddress.Loopback, 10780)
            Else
                Listener = New TcpListener(IPAddress.Parse(Unit(0)), 10779)
            End If
            Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            Listener.Start()
            Sockets.Add(Listener.Server)
            Run(Sub() Accept(Listener, Unit))
        Next
        Dim Udp As New UdpClient(New IPEndPoint(IPAddress.Any, 10777))
        Sockets.Add(Udp.Client)
        Run(Sub() Discover(Udp, Args))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s As Socket In Sockets
            s.Close()
        Next
    End Sub

    Private Shared Sub Run(ByVal Work As ThreadStart)
        Dim Worker As New Thread(Work)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    ' Each network unit answers a REQUEST_ID from this machine with "address,model,package,name";
    ' an ACK is taken and needs no answer.
    Private Sub Discover(ByVal Udp As UdpClient, ByVal Args() As String)
        Try
            Do
                Dim From As New IPEndPoint(IPAddress.Any, 0)
                Dim Request As String = Text.Encoding.ASCII.GetString(Udp.Receive(From))
                If Request.StartsWith("REQUEST_ID") AndAlso IPAddress.IsLoopback(From.Address) Then
                    For Each Arg As String In Args
                        Dim Unit() As String = Arg.Split(";"c)
                        If Unit(0) = "usb" Then Continue For
                        Dim Reply() As Byte = Text.Encoding.ASCII.GetBytes(Unit(0) & "," & Unit(1) & "," & Unit(4) & "," & Unit(5) & Chr(0))
                        Udp.Send(Reply, Reply.Length, New IPEndPoint(From.Address, 10778))
                    Next
                End If
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Accept(ByVal Listener As TcpListener, ByVal Unit() As String)
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                Run(Sub() Serve(Client, Unit))
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ' A request is a command, an argument and data; the answer is one string, "-1" on failure.
    Private Sub Serve(ByVal Client As TcpClient, ByVal Unit() As String)
        Dim Reader As New BinaryReader(Client.GetStream())
        Dim Writer As New BinaryWriter(Client.GetStream())
        Try
            Do
                Dim Command As String = Reader.ReadString()
                Dim Argument As String = Reader.ReadString()
                Dim Data() As Byte = Reader.ReadBytes(Reader.ReadInt32())
                Dim Local As String = Path.Combine(Unit(6), Argument.TrimStart("/"c))
                Dim Answer As String = "0"
                Try
                    Select Case Command
                        Case "KEY"
                            Answer = "1"
                        Case "CMD"
                            Select Case Argument.Split(","c)(0)
                                Case "54" : Answer = Unit(2)
                                Case "61" : Answer = Unit(4)
                                Case Else : Answer = "-1"
                            End Select
                        Case "BOARDID"
                            Answer = Unit(3)
                        Case "RMDIR"
                            If Directory.Exists(Local) Then Directory.Delete(Local, True)
                        Case "MKDIR"
                            Directory.CreateDirectory(Local)
                        Case "CD"
                            If Not Directory.Exists(Local) Then Answer = "-1"
                        Case "SEND"
                            File.WriteAllBytes(Local, Data)
                        Case "OSREADY"
                            Answer = Argument
                        Case "LOADOS"
                            File.WriteAllBytes(Path.Combine(Unit(6), "vxWorks.bin"), Data)
                            OSLoaded(Unit) = Now
                        Case "OSPROGRESS"
                            ' The stored image is taken in at half its size a second.
                            Answer = If(OSLoaded.ContainsKey(Unit), CStr(Math.Min(100, CInt((Now - OSLoaded(Unit)).TotalSeconds * 50))), "-1")
                    End Select
                Catch ex As IOException
                    Answer = "-1"
                End Try
                Writer.Write(Answer)
                Writer.Flush()
            Loop
        Catch ex As Exception
        End Try
        Client.Close()
    End Sub
End Class
