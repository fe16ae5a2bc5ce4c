' Stand-in for the vendor's connection library (ConnectionDLL.MConnectionDLL), which can't be had.
' It holds only the members Form1 calls and does their work by asking the Handheld stand-in
' (stubs/Handheld) over TCP on loopback: every answer comes from that unit.
Public Class MConnectionDLL
    ' The Handheld stand-in serves a network unit on its own address at EthernetPort and the
    ' USB-attached unit on 127.0.0.1 at USBPort.
    Private Const EthernetPort As Integer = 10779
    Private Const USBPort As Integer = 10780

    Private Link As TcpClient
    Private OSLink As TcpClient
    Private TimeOut As Integer = 3
    Private LastMode As Integer = 2

    Public Sub SetConnectionTimeOut(ByVal Seconds As Integer)
        TimeOut = Seconds
        If Link IsNot Nothing Then Link.ReceiveTimeout = Seconds * 1000
    End Sub

    ' Mode 1 is USB, 2 Ethernet; for USB the address is ignored. Returns 0 when connected, -1 when
    ' no unit answers.
    Public Function ConnectTo(ByVal Address As String, ByVal Mode As Integer) As Integer
        Disconnect()
        LastMode = Mode
        Link = Open(Address)
        Return If(Link Is Nothing, -1, 0)
    End Function

    Public Sub Disconnect()
        If Link IsNot Nothing Then Link.Close()
        Link = Nothing
    End Sub

    Public Function CheckConnStatus() As Integer
        Return CInt(Ask(Link, "STATUS"))
    End Function

    Public Function SendKey2Unit(ByVal Key As Integer) As Integer
        Return CInt(Ask(Link, "KEY", Key))
    End Function

    Public Function GetConnectionStatus() As Boolean
        Return Link IsNot Nothing AndAlso Link.Connected
    End Function

    Public Function GetCommandResponse(ByVal Command As Integer, ByVal Parameter As Integer) As Integer
        Return CInt(Ask(Link, "CMD", Command & "," & Parameter))
    End Function

    Public Function GetBoardID() As String
        Return Ask(Link, "BOARDID")
    End Function

    Public Function RemoveFolder(ByVal UnitPath As String) As Integer
        Return CInt(Ask(Link, "RMDIR", UnitPath))
    End Function

    Public Function MakeDirectory(ByVal UnitPath As String) As Integer
        Return CInt(Ask(Link, "MKDIR", UnitPath))
    End Function

    Public Function ChangeDirectory(ByVal UnitPath As String) As Integer
        Return CInt(Ask(Link, "CD", UnitPath))
    End Function

    Public Function SendFile(ByVal LocalFile As String, ByVal UnitPath As String) As Integer
        Return CInt(Ask(Link, "SEND", UnitPath, File.ReadAllBytes(LocalFile)))
    End Function

    ' Returns Mode when the unit is ready to take a new OS.
    Public Function SetOSLoadReady(ByVal Mode As Integer) As Integer
        Return CInt(Ask(Link, "OSREADY", Mode))
    End Function

    ' Opens its own session to the unit of the last ConnectTo's mode and sends the image; 0 when
    ' the load has started.
    Public Function LoadOS(ByVal Image As String, ByVal Address As String) As Integer
        If OSLink IsNot Nothing Then OSLink.Close()
        OSLink = Open(Address)
        If OSLink Is Nothing Then Return -1
        Return CInt(Ask(OSLink, "LOADOS", "", File.ReadAllBytes(Image)))
    End Function

    ' 0 to 100; negative when the load failed or the unit is gone.
    Public Function OSLoadProgress() As Integer
        Try
            Return CInt(Ask(OSLink, "OSPROGRESS"))
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ' The Handheld stand-in lives on loopback only, so no other address is tried.
    Private Function Open(ByVal Address As String) As TcpClient
        Dim Target As IPAddress = IPAddress.Loopback
        Dim Port As Integer = USBPort
        If LastMode <> 1 Then
            Port = EthernetPort
            If Not IPAddress.TryParse(Address, Target) OrElse Not IPAddress.IsLoopback(Target) Then Return Nothing
        End If
        Dim Client As New TcpClient
        Try
            If Client.ConnectAsync(Target, Port).Wait(TimeOut * 1000) Then
                Client.ReceiveTimeout = TimeOut * 1000
                Return Client
            End If
        Catch ex As AggregateException
        End Try
        Client.Close()
        Return Nothing
    End Function

    ' One request: command, argument and data; the unit answers with one string.
    Private Function Ask(ByVal Client As TcpClient, ByVal Command As String, Optional ByVal Argument As String = "", Optional ByVal Data() As Byte = Nothing) As String
        If Client Is Nothing Then Throw New IOException("Not connected.")
        If Data Is Nothing Then Data = New Byte() {}
        Dim Writer As New BinaryWriter(Client.GetStream())
        Writer.Write(Command)
        Writer.Write(Argument)
        Writer.Write(Data.Length)
        Writer.Write(Data)
        Writer.Flush()
        Return New BinaryReader(Client.GetStream()).ReadString()
    End Function
End Class
