' Finds one instrument over USB or by a UDP broadcast on the local network and uploads a firmware
' folder tree and an OS image to it through MConnectionDLL. On load the expected model and package
' are read from Uploader.ins. GetDevices then tries USB first and falls back to a network search
' whose matching replies fill a checked list. The chosen target lives in the shared fields
' ConnectionMode and sCurrentIP, which Connect2Device, TestConnection and UploadFirmware all read,
' so both must be set before connecting. An upload connects, reads model and board data (the board
' ID picks the SH3 or SH4 folder), copies the application folders, then hands the OS image to the
' library and polls its progress.
Imports ConnectionDLL
Imports System.Net
Imports System.Net.Sockets

Public Class Form1
    ''' <summary>
    ''' Command codes passed as the first argument to MyConnection.GetCommandResponse; GetModelInfo
    ''' sends the model and package codes.
    ''' </summary>
    Public Const CMD_GET_MODEL As Integer = 54
    Public Const CMD_GET_BASE_VERSION As Integer = 58
    Public Const CMD_GET_APP_VERSION As Integer = 59
    Public Const CMD_GET_OS_VERSION As Integer = 60
    Public Const CMD_GET_PKG_VERSION As Integer = 61

    ''' <summary>
    ''' Connect2Device maps USB to library mode 1 and every other mode to 2, so RS232 is handled
    ''' like Ethernet there; UploadFirmware instead uses 1 for USB and 0 otherwise.
    ''' </summary>
    Enum ConnectionModes
        ConnectViaUSB
        ConnectViaEthernet
        ConnectRS232
    End Enum

    ''' <summary>
    ''' GetModelInfo maps the unit's numeric model reply to a name by position, so a reply of 2
    ''' selects the third entry. The order must follow the unit's numbering, and a reply outside 0
    ''' to the last index leaves UnitModel empty.
    ''' </summary>
    Public ModelNames() As String = { _
        "MS2721A", _
        "MS8911A", _
        "DEBUG", _
        "MS2024A", _
        "MS2026A", _
        "MT8220A", _
        "MT8222A", _
        "MS2034A", _
        "MS2036A", _
        "MS2717A", _
        "MP1026A", _
        "MS2721B", _
        "MS8911B", _
        "MS2723B", _
        "MS2724B", _
        "MS2718A", _
        "MS2719A", _
        "MS2717A"}

    ''' <summary>
    ''' Expected model from the first line of Uploader.ins; it is compared with UnitModel when an IP
    ''' is typed in and with the model field of each broadcast reply.
    ''' </summary>
    Private FileModel As String = ""
    Private UnitModel As String = ""
    Private FilePackage As String = ""
    Private UnitPackage As String = ""
    ''' <summary>
    ''' Counts files sent across every recursive UpLoadFiles call and drives FileProgress;
    ''' UploadFirmware resets it before each upload.
    ''' </summary>
    Private FileCounter As Integer = 0
    ''' <summary>
    ''' "SH3" or "SH4", chosen from the board ID in GetModelInfo; it names the subfolder under
    ''' BasePath that UploadFirmware reads.
    ''' </summary>
    Private SHVersion As String = ""
    Private MyConnection As New MConnectionDLL
    Private BasePath As String = Application.StartupPath
    Private ConnectionMode As ConnectionModes
    ''' <summary>
    ''' Holds either a bare address or a whole list entry of the form "Name (Model) @ address";
    ''' Connect2Device and UploadFirmware keep only the trimmed text after "@".
    ''' </summary>
    Private sCurrentIP As String

#Region "User Interface"

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FileModel = ""
        FilePackage = ""
        ' The path is relative to the current working directory, not to BasePath. A missing file,
        ' or one with fewer lines, leaves the matching field empty.
        If System.IO.File.Exists(".\Uploader.ins") Then
            Dim ContentLines() As String = System.IO.File.ReadAllLines(".\Uploader.ins")
            If ContentLines.Length > 0 Then FileModel = ContentLines(0)
            If ContentLines.Length > 1 Then FilePackage = ContentLines(1)
        End If
        ' The form is shown before the search so the status label is visible while GetDevices
        ' blocks on the USB probe and the one-second network replies.
        Show()
        GetDevices()
    End Sub

    Private Sub bttnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bttnRefresh.Click
        GetDevices()
    End Sub

    Private Sub bttnEnterIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bttnEnterIP.Click
        Dim TargetIP As String = InputBox("Enter target IP address:", "Enter IP Address", "")
        Dim IsValid As Boolean
        Dim QuadParts() As String
        ' Input must split into exactly four dot-separated parts, each numeric and from 0 to 255.
        ' A three-part entry fails the count and a part of 300 fails the range. A cancelled
        ' InputBox returns an empty string, which gives one part and the invalid-address message.
        QuadParts = TargetIP.Split(".")
        IsValid = (QuadParts.Length = 4)
        If IsValid Then IsValid = IsNumeric(QuadParts(0)) And IsNumeric(QuadParts(1)) And IsNumeric(QuadParts(2)) And IsNumeric(QuadParts(3))
        If IsValid Then IsValid = (Val(QuadParts(0)) < 256) And (Val(QuadParts(1)) < 256) And (Val(QuadParts(2)) < 256) And (Val(QuadParts(3)) < 256)
        If IsValid Then IsValid = (Val(QuadParts(0)) > -1) And (Val(QuadParts(1)) > -1) And (Val(QuadParts(2)) > -1) And (Val(QuadParts(3)) > -1)
        If IsValid Then
            ' Connect2Device reaches sCurrentIP over Ethernet, even after a USB find; the earlier
            ' target and mode come back unless this unit matches.
            Dim PreviousIP As String = sCurrentIP
            Dim PreviousMode As ConnectionModes = ConnectionMode
            sCurrentIP = TargetIP
            ConnectionMode = ConnectionModes.ConnectViaEthernet
            ' The connection opened here stays open; the upload button reconnects anyway before
            ' sending.
            If Connect2Device() Then
                GetModelInfo()
                If Not Equals(FileModel, UnitModel) Then
                    sCurrentIP = PreviousIP
                    ConnectionMode = PreviousMode
                    MsgBox("The unit specified was found, but the model does not match the firmware in this installer.", vbCritical, "Model Mismatch")
                Else
                    sCurrentIP = TargetIP
                    lblStatus.Text = "Firmware will be uploaded via Ethernet to: " & UnitModel & " @ " & TargetIP & vbCrLf & vbCrLf
                    lblStatus.Text &= "Press 'Upload Firmware' to begin the transfer." & vbCrLf & vbCrLf
                    lblStatus.Text &= "If this is not the intended unit, make sure that unit is ready and press the 'Refresh List' button."
                    bttnUpload.Enabled = True
                End If
            Else
                sCurrentIP = PreviousIP
                ConnectionMode = PreviousMode
                MsgBox("Could not locate the unit specified.  Please verify the IP address and re-enter.", vbCritical, "IP Address Not Found")
            End If
        Else
            MsgBox("The IP address entered was not a valid address in standard form.", vbCritical, "Invalid IP Address")
        End If
    End Sub

    Private Sub bttnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bttnUpload.Click
        ' A reconnect is needed because FindUSB disconnects after probing and the list path never
        ' connects. GetModelInfo must run before UploadFirmware because it sets SHVersion, which
        ' picks the source folder. If the connection fails nothing more happens.
        If Connect2Device() Then
            GetModelInfo()
            UploadFirmware()
        End If
    End Sub

    Private Sub bttnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bttnClose.Click
        Me.Close()
    End Sub

#End Region

#Region "Device Connections"

    ''' <summary>
    ''' Close and Upload stay disabled during the search so neither can fire while DoEvents lets the
    ''' form repaint.
    ''' </summary>
    Private Sub GetDevices()

        bttnUpload.Enabled = False
        bttnClose.Enabled = False
        Me.Show()

        ' FindUSB sets ConnectionMode to USB itself and fills UnitModel and SHVersion when a unit
        ' answers.
        If Not FindUSB() Then

            ConnectionMode = ConnectionModes.ConnectViaEthernet
            lblStatus.Text = "Searching for an " & FileModel & " ..."
            Application.DoEvents()
            GetNetworkList()
            bttnRefresh.Visible = True

            ' A single reply is checked and taken automatically. Both UnitModel and sCurrentIP get
            ' the whole entry text, and the address part is pulled out later from after "@".
            If lstUnits.Items.Count = 1 Then
                UnitModel = lstUnits.Items.Item(0)
                lstUnits.SetItemChecked(0, True)
                sCurrentIP = lstUnits.Items.Item(0)
                lblStatus.Text = "Firmware will be uploaded via Ethernet to: " & UnitModel & vbCrLf & vbCrLf
                lblStatus.Text &= "Press 'Upload Firmware' to begin the transfer." & vbCrLf & vbCrLf
                lblStatus.Text &= "If this is not the intended unit, make sure that unit is ready and press the 'Refresh List' button."
                bttnUpload.Enabled = True
            ElseIf lstUnits.Items.Count = 0 Then
                lblStatus.Text = "Could not find any instruments for upgrade." & vbCrLf & vbCrLf
                lblStatus.Text &= "Press 'Refresh List' to search again."
            Else
                lblStatus.Text = "Select the instrument to upgrade from the list below."
                lstUnits.Visible = True
            End If

            bttnClose.Enabled = True

        Else

            ConnectionMode = ConnectionModes.ConnectViaUSB

            lstUnits.Visible = False
            bttnRefresh.Visible = False

            lblStatus.Text = "Firmware will be uploaded via USB to: " & UnitModel & vbCrLf & vbCrLf
            lblStatus.Text &= "Press 'Upload Firmware' to begin the transfer."
            bttnUpload.Enabled = True
            bttnClose.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' FillEthernetList runs under a wait cursor. Its CR-LF separated result is split, the empty
    ''' piece after the last line is dropped, and duplicates are skipped with FindStringExact
    ''' because a unit may answer more than once.
    ''' </summary>
    Private Sub GetNetworkList()

        Me.Cursor = Cursors.WaitCursor

        Dim MyEthernetList As String = FillEthernetList()
        Dim TempList() As String
        Dim N As Integer

        TempList = Split(MyEthernetList, vbCrLf)
        Me.Cursor = Cursors.Default

        lstUnits.Items.Clear()
        Application.DoEvents()
        lstUnits.SuspendLayout()
        For N = 0 To TempList.Length - 1
            If TempList(N) > "" AndAlso (lstUnits.FindStringExact(TempList(N)) = -1) Then lstUnits.Items.Add(TempList(N))
        Next
        lstUnits.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Broadcasts a null-terminated REQUEST_ID to the address held in the BroadcastIP app setting
    ''' on the device port and collects replies on the application port. Each reply is read as
    ''' "address,model,third,name" up to its first null byte, and every sender with an IPv4 address
    ''' gets an ACK. The result is one "Name (Model) @ address" line per sender whose model equals
    ''' FileModel, or "" when the sockets fail.
    ''' </summary>
    Function FillEthernetList() As String

        Dim BroadCastIP As String = System.Configuration.ConfigurationManager.AppSettings("BroadcastIP")
        Dim sData As String = "REQUEST_ID" & Chr(0)
        Dim sAck As String = "ACK" & Chr(0)
        Dim bAck() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(sAck)
        ' Holds 101 bytes (indices 0 to 100) per reply datagram.
        Dim DataBuffer(100) As Byte
        Dim portOut As Integer = 10777      '--- Port used by the device
        Dim portIn As Integer = 10778    '--- Port used by the application
        Dim UnitName As String
        Dim Accumulator As String = "", UnitIP As String, ReplyModel As String, ThirdField As String
        Dim udpModelRequest As UdpClient
        Dim udp As UdpClient
        Dim ipepReceiveData As System.Net.IPEndPoint
        Dim ReceiveSocket As Socket
        Dim Received As Integer

        Try
            udpModelRequest = New System.Net.Sockets.UdpClient
        Catch ex As Exception
            MsgBox("Failed to initialize network communication." & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return ""
        End Try

        ReceiveSocket = New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)

        ipepReceiveData = New IPEndPoint(IPAddress.Any, portIn)
        ' The receive socket is bound before the request goes out, so replies that arrive right
        ' after the broadcast are not dropped.
        ReceiveSocket.Bind(ipepReceiveData)
        ' A Receive call waits at most 1000 ms, which sets how long the search runs after the last
        ' reply.
        ReceiveSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1000)

        Dim bData As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(sData)
        Try
            udpModelRequest.Connect(BroadCastIP, portOut)
            udpModelRequest.Send(bData, bData.Length)
        Catch ex As Exception
            udpModelRequest.Close()
            ReceiveSocket.Close()
            ipepReceiveData = Nothing
            MsgBox("Failed to initialize network communication." & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return ""
        End Try

        ' Replies come in on ReceiveSocket, so the sending client can be closed as soon as the
        ' request is sent.
        udpModelRequest.Close()

        ' Primed to 1 so the loop runs at least once; a zero-length datagram also ends it.
        Received = 1

        While Received > 0
            Try
                Received = ReceiveSocket.Receive(DataBuffer)
            Catch err As SocketException
                ' 10060 is the Winsock receive timeout and 10035 Mono's, so the loop ends once a full
                ' second passes with no reply.
                If err.ErrorCode = 10060 Or err.ErrorCode = 10035 Then Exit While
            End Try

            ' Received is clamped to the buffer size and to no less than 0 before decoding, so
            ' GetString never reads past DataBuffer.
            sData = System.Text.ASCIIEncoding.ASCII.GetString(DataBuffer, 0, Math.Max(0, Math.Min(Received, DataBuffer.Length)))
            If sData.IndexOf(Chr(0)) > -1 Then sData = sData.Substring(0, sData.IndexOf(Chr(0)))
            ' A reply of "addr,M,x,Bench" gives name Bench. With only two fields the name becomes
            ' "[Unnamed]", and a reply with no model field gets "", which only matches an empty
            ' FileModel.
            Dim SplitList() As String = Split(sData, ",")
            UnitIP = SplitList(0)
            If UBound(SplitList) > 0 Then
                ReplyModel = SplitList(1)
            Else
                ReplyModel = ""
            End If
            If UBound(SplitList) > 1 Then
                ThirdField = SplitList(2)
            Else
                ThirdField = ""
            End If
            If UBound(SplitList) > 2 Then
                UnitName = SplitList(3)
            Else
                UnitName = "[Unnamed]"
            End If
            Dim UnitAddress As IPAddress = Nothing
            ' Replies whose first field is not an IPv4 address are neither listed nor
            ' acknowledged.
            If IPAddress.TryParse(UnitIP, UnitAddress) AndAlso UnitAddress.AddressFamily = AddressFamily.InterNetwork Then
                ' Every valid sender is acknowledged, but only senders whose model matches
                ' FileModel are added to the list.
                If ReplyModel.Equals(FileModel) Then Accumulator &= UnitName & " (" & ReplyModel & ") @ " & UnitIP & vbCrLf
                udp = New UdpClient
                Try
                    udp.Connect(UnitAddress, portOut)
                    udp.Send(bAck, bAck.Length)
                Catch ex As SocketException
                Finally
                    udp.Close()
                End Try
            End If
        End While

        ReceiveSocket.Shutdown(SocketShutdown.Both)
        ReceiveSocket.Close()

        Return Accumulator

    End Function

#End Region

#Region "Firmware Update"

    ''' <summary>
    ''' Probes USB and records the model and board data on success or "Not found" on failure.
    ''' DisconnectDevice always runs afterwards, so only the fields survive and the upload has to
    ''' reconnect.
    ''' </summary>
    Private Function FindUSB() As Boolean
    ConnectionMode = ConnectionModes.ConnectViaUSB
        If Connect2Device() Then
            FindUSB = True
        GetModelInfo()
        Else
            FindUSB = False
            UnitModel = "Not found"
        End If
        DisconnectDevice()
    End Function

    ''' <summary>
    ''' Returns True only when ConnectTo gives a non-negative status and TestConnection then
    ''' confirms the link. USB passes the initial TargetIP with mode 1. Other modes take the target
    ''' from sCurrentIP with mode 2.
    ''' </summary>
    Public Function Connect2Device() As Boolean

    Dim LibraryMode As Integer
    Dim TargetIP As String = "172.26.202.34"

    If ConnectionMode = ConnectionModes.ConnectViaUSB Then
            LibraryMode = 1
        Else
            LibraryMode = 2
        ' For "Bench (M) @ addr" the text after "@" is " addr", which Trim then cleans; a bare
        ' address is used as is.
        If InStr(sCurrentIP, "@") > 0 Then
            TargetIP = Mid(sCurrentIP, InStr(sCurrentIP, "@") + 1)
        Else
            TargetIP = sCurrentIP
        End If
        End If
        TargetIP = Trim(TargetIP)

        Connect2Device = False

        Try
            ' A short timeout limits how long a missing unit stalls the attempt; after a
            ' successful connect it is raised to 60 for transfers.
            MyConnection.SetConnectionTimeOut(3)

            Dim iStatus As Integer = MyConnection.ConnectTo(TargetIP, LibraryMode)

            If iStatus >= 0 Then
                MyConnection.SetConnectionTimeOut(60)
                Connect2Device = TestConnection()
                Exit Function  '--- Connection sucessfull
            End If

            ' After a failed attempt the session is closed and any error from that is ignored, so
            ' the function returns False. Only SocketException shows a message; any other
            ' exception goes to the caller.
            Try
                MyConnection.Disconnect()
            Catch ex As Exception
            End Try

            Application.DoEvents()

        Catch ex As Net.Sockets.SocketException
            MsgBox("Communication Error:" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the link no longer tests alive after the disconnect.
    ''' </summary>
    Public Function DisconnectDevice() As Boolean
        If TestConnection() Then MyConnection.Disconnect()
        Return Not TestConnection()
    End Function

    ''' <summary>
    ''' USB is checked by sending a key code and expecting a reply of 1. Ethernet is checked by
    ''' expecting CheckConnStatus to return 0. Any exception counts as no connection.
    ''' </summary>
    Public Function TestConnection() As Boolean
        TestConnection = (Not MyConnection Is Nothing)
        If TestConnection Then
            Try
                Application.DoEvents()
                If ConnectionMode = ConnectionModes.ConnectViaUSB Then
                    TestConnection = (MyConnection.SendKey2Unit(127) = 1)
                    Exit Try
                Else
                    TestConnection = (MyConnection.CheckConnStatus() = 0)
                End If
            Catch
                TestConnection = False
            End Try
        End If
        Application.DoEvents()
    End Function

    ''' <summary>
    ''' Needs an open connection and runs in a fixed order: the model number, then the board ID
    ''' (which sets SHVersion), then the package version.
    ''' </summary>
    Private Sub GetModelInfo()
        Dim ipModel As Long
        ipModel = MyConnection.GetCommandResponse(CMD_GET_MODEL, 0)
        If ipModel >= 0 And ipModel <= UBound(ModelNames) Then
            UnitModel = ModelNames(ipModel)
        Else
            UnitModel = ""
        End If
        Dim sVersions As String = ""
        Dim sBoardID As String = BoardID(sVersions)
        ' BoardID returns "" when not connected or when the ID does not have four fields, and
        ' Val("") is 0, so those cases choose SH3. An ID ending in 200 chooses SH4.
        If Val(sBoardID) > 127 Then
            SHVersion = "SH4"
        Else
            SHVersion = "SH3"
        End If
        ' The package version is read only while the library reports an open connection; otherwise
        ' UnitPackage is cleared.
        If MyConnection.GetConnectionStatus Then
            ipModel = MyConnection.GetCommandResponse(CMD_GET_PKG_VERSION, 0)
            UnitPackage = FormatVersion(ipModel)
        Else
            UnitPackage = ""
        End If
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' For p = 3020015: p \ 1000000 is 3 and (p \ 10000) Mod 100 is 2, giving "3.02". Above
    ''' 100000000, for example 102050123, the result is "T2.05.0123", with the last four digits from
    ''' p Mod 10000. Exactly 100000000 takes the plain branch and gives "100.00".
    ''' </summary>
    Public Function FormatVersion(ByVal p As Long) As String
        If p > 100000000 Then
            FormatVersion = "T" + Format((p - 100000000) \ 1000000, "#0") + "."
            FormatVersion = FormatVersion + Format((p \ 10000) Mod 100, "#00") + "."
            FormatVersion = FormatVersion + Format(p Mod 10000, "#0000")
        Else
            FormatVersion = Format(p \ 1000000, "#0") + "." + Format((p \ 10000) Mod 100, "#00")
        End If
    End Function

    ''' <summary>
    ''' GetBoardID must return exactly four comma-separated fields; the fourth is returned. The
    ''' first three are shown as (100 + n) / 100, so "5" gives 1.05. In any other case Versions is
    ''' left unchanged and "" is returned.
    ''' </summary>
    Public Function BoardID(ByRef Versions As String) As String
        BoardID = ""
        If MyConnection.GetConnectionStatus Then
            Dim FullID() As String
            FullID = Split(MyConnection.GetBoardID, ",")
            If UBound(FullID) = 3 Then
                BoardID = FullID(3)
                Versions = "  CPU FPGA Version: " & vbTab & Format((100 + Val(FullID(0))) / 100, "#.00") & vbCrLf
                Versions = Versions & "  Clock PLD Version: " & vbTab & Format((100 + Val(FullID(1))) / 100, "#.00") & vbCrLf
                Versions = Versions & "  Decode PLD Version: " & vbTab & Format((100 + Val(FullID(2))) / 100, "#.00") & vbCrLf
                Versions = Versions & "  Board ID: " & vbTab & BoardID
            End If
        End If
    End Function

    Private Sub lstUnits_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstUnits.SelectedIndexChanged
        ' Upload is enabled only when exactly one entry is checked, and that entry's text becomes
        ' the target.
        bttnUpload.Enabled = (lstUnits.CheckedItems.Count = 1)
        If bttnUpload.Enabled Then
            sCurrentIP = lstUnits.CheckedItems.Item(0)
        Else
            sCurrentIP = ""
        End If
    End Sub

    ''' <summary>
    ''' Removes /card0/sys and /card0/usr on the unit. It then copies the base folder to /card0 and
    ''' each other top-level entry of the SH folder to /card0/sys/app/&lt;name&gt;. Last, it loads
    ''' OS\vxWorks.bin through the library and reports the result. SHVersion and ConnectionMode must
    ''' already be set and the connection must be open.
    ''' </summary>
    Private Sub UploadFirmware()

        Dim BasePath_temp As String, TargetIP As String = sCurrentIP
        Dim iStatus As Integer
        If InStr(TargetIP, "@") > 0 Then
            TargetIP = Mid(sCurrentIP, InStr(sCurrentIP, "@") + 1).Trim
        Else
            TargetIP = (sCurrentIP & "").Trim
        End If
        Dim LibraryMode As Integer = 0
        If ConnectionMode = ConnectionModes.ConnectViaUSB Then
            LibraryMode = 1
        End If

        BasePath_temp = BasePath & "\" & SHVersion & "\"

        Dim Components() As String = {""}
        Dim Filename As String
        Dim Counter As Integer
        Dim Message As String

        FileCounter = 0

        ' Dir with the Directory attribute returns both files and folders. An empty first result
        ' means the SH folder is missing or empty, so nothing is removed from the unit.
        Filename = Dir(BasePath_temp, FileAttribute.Directory)
        If Filename = "" Then
            MsgBox("The necessary firmware files were not found in this archive.  Process aborted.", _
                MsgBoxStyle.Critical, "Firmware Archive Error")
            Exit Sub
        End If

        Do
            ' Counter starts at 0, and each name grows the array by one with ReDim Preserve.
            ReDim Preserve Components(Counter)
            Components(Counter) = Filename
            Counter += 1
            Filename = Dir()
        Loop While Filename > ""

        ' CountFiles counts the files in the whole tree, so 40 files give a maximum of 39; the
        ' floor of 1 keeps the bar valid for an empty tree.
        Counter = CountFiles(BasePath_temp) - 1
        If Counter < 1 Then Counter = 1
        FileProgress.Minimum = 0
        FileProgress.Maximum = Counter
        FileProgress.Value = 0

        FileCounter = 0
        ' The old folders are cleared first so files missing from the archive do not stay on the
        ' unit. Their status results are ignored.
        MyConnection.RemoveFolder("/card0/sys")
        MyConnection.RemoveFolder("/card0/usr")

        Filename = Dir(BasePath_temp & "base", FileAttribute.Directory)

        If Filename > "" Then
            UpdateLabel("Uploading base files ...")
            iStatus = MyConnection.ChangeDirectory("/card0")
            UpLoadFiles(BasePath_temp & "base", "/card0")
        End If

        ' Names are compared in lower case. "os" is handled after this loop and "base" was already
        ' sent, so both are skipped here.
        For Counter = 0 To UBound(Components)
            Filename = LCase(Components(Counter))
            Select Case Filename
                Case "os"
                Case "base"
                Case Else
                    UpdateLabel("Uploading " & UCase(Filename) & " files ...")
                    iStatus = MyConnection.ChangeDirectory("/card0")
                    UpLoadFiles(BasePath_temp & Filename, "/card0/sys/app/" & Filename)
            End Select
        Next

        BasePath_temp &= "OS\"

        Filename = Dir(BasePath_temp & "vxWorks.bin", FileAttribute.Normal)

        If Filename > "" Then
            FileProgress.Value = 0
            FileProgress.Maximum = 100
            Dim OkToUpdate As Boolean = True
            Dim CurrentUpdate As Single = 0
            UpdateLabel("Uploading OS ... ")
            ' The library must return LibraryMode to signal the unit is waiting for an OS.
            ' Otherwise the user is told how to prepare it, and Cancel skips the OS step.
            iStatus = MyConnection.SetOSLoadReady(LibraryMode)
            If iStatus <> LibraryMode Then
                Message = "The instrument must be set properly to receive the new OS files." & vbCrLf
                Message &= "Please follow these steps to continue." & vbCrLf & vbCrLf
                Message &= "On the unit:" & vbCrLf
                Message &= "   1.  Select 'System Options' from the System menu." & vbCrLf
                Message &= "   2.  Select 'Reset' from the System Options menu." & vbCrLf
                Message &= "   3.  Select 'Update OS Via ...' for your connection mode." & vbCrLf
                Message &= "   4.  Press 'Enter'." & vbCrLf
                Message &= "   5.  A Dialog Box will appear waiting for OS download." & vbCrLf & vbCrLf
                Message &= "With the instrument waiting, press 'OK' to begin."
                OkToUpdate = (MsgBox(Message, vbOKCancel, "OS Update") <> vbCancel)
            End If
            If OkToUpdate Then
                Dim Accumulate As String = ""
                Dim Style As MsgBoxStyle = vbOKOnly
                ' The transfer session is closed and a 3-second pause follows, because LoadOS
                ' takes the image path and target address rather than the open connection.
                MyConnection.Disconnect()
                Threading.Thread.Sleep(3000)
                iStatus = MyConnection.LoadOS(BasePath_temp & Filename, TargetIP)
                If iStatus = 0 Then
                    ' Polls once a second. iStatus is reused to count polls that read 0%, so 60
                    ' such readings end the wait as a failure. A reading of 100 means success and
                    ' a negative one means failure.
                    Do
                        Threading.Thread.Sleep(1000)
                        Application.DoEvents()
                        UpdateLabel("Uploading OS ... (" & Format(CurrentUpdate, "#0") & "%)")
                        ' The bar shows the reading from the previous poll, and the check keeps it
                        ' within Maximum, which is 100.
                        If CurrentUpdate <= FileProgress.Maximum Then FileProgress.Value = CurrentUpdate
                        CurrentUpdate = MyConnection.OSLoadProgress
                        If CurrentUpdate = 0 Then iStatus += 1
                    Loop Until (CurrentUpdate = 100) Or (CurrentUpdate < 0) Or (iStatus >= 60)
                    If (iStatus >= 60) Or (CurrentUpdate < 0) Then
                        UpdateLabel("Failed to update instrument OS.")
                        ' The last progress reading is shown in the message so a negative status
                        ' code is visible.
                        Accumulate = "Failed to update instrument OS. (" + Format(CurrentUpdate, "") + ")" + vbCrLf + vbCrLf
                        Accumulate = Accumulate + "Don't panic.  When there is a problem upgrading your unit, the firmware" + vbCrLf
                        Accumulate = Accumulate + "becomes corrupt and the unit will no longer boot properly." + vbCrLf + vbCrLf
                        Accumulate = Accumulate + "First, roboot your instrument and verify its current state." + vbCrLf + vbCrLf
                        Accumulate = Accumulate + "If it does not boot properly, you will need to follow the" + vbCrLf
                        Accumulate = Accumulate + "Emergency Repair proceedure in Master Software Tools." + vbCrLf + vbCrLf
                        Accumulate = Accumulate + "If necessary, please follow the Emergency Repair instructions carefully." & vbCrLf & vbCrLf
                        Accumulate = Accumulate + "If you cannot recover your instrument using the Emergency Repair function," + vbCrLf
                        Accumulate = Accumulate + "contact Rendalor Customer Support."
                        Style = Style Or vbCritical
                    Else
                        UpdateLabel("Update compete.  Unit will now reboot.")
                        Accumulate = "Update competed successfully!    Unit will now reboot." + vbCrLf + vbCrLf
                        Accumulate = Accumulate + "¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯¯" & vbCrLf
                        Accumulate = Accumulate + "If your unit does not reboot correctly, don't panic." + vbCrLf
                        Accumulate = Accumulate + "When a problem occurrs while upgrading, the firmware may become corrupt." & vbCrLf & vbCrLf
                        Accumulate = Accumulate + "If it does not boot properly, you will need to follow the" + vbCrLf
                        Accumulate = Accumulate + "Emergency Repair proceedure in Master Software Tools." + vbCrLf + vbCrLf
                        Accumulate = Accumulate + "If necessary, please follow the Emergency Repair instructions carefully." & vbCrLf & vbCrLf
                        Accumulate = Accumulate + "If you cannot recover your instrument using the Emergency Repair function," + vbCrLf
                        Accumulate = Accumulate + "contact Rendalor Customer Support."
                        Style = Style Or vbInformation
                    End If
                Else
                    UpdateLabel("Failed to initiate OS upload.")
                    Accumulate = "Failed to initiate OS upload." + vbCrLf + vbCrLf
                    Accumulate = Accumulate + "Don't panic.  When there is a problem upgrading your unit, the firmware" + vbCrLf
                    Accumulate = Accumulate + "becomes corrupt and the unit will no longer boot properly." + vbCrLf + vbCrLf
                    Accumulate = Accumulate + "First, roboot your instrument and verify its current state." + vbCrLf + vbCrLf
                    Accumulate = Accumulate + "If it does not boot properly, you will need to follow the" + vbCrLf
                    Accumulate = Accumulate + "Emergency Repair proceedure in Master Software Tools." + vbCrLf + vbCrLf
                    Accumulate = Accumulate + "If necessary, please follow the Emergency Repair instructions carefully." & vbCrLf & vbCrLf
                    Accumulate = Accumulate + "If you cannot recover your instrument using the Emergency Repair function," + vbCrLf
                    Accumulate = Accumulate + "contact Rendalor Customer Support."
                    Style = Style Or vbCritical
                End If
                MsgBox(Accumulate, Style, "Firmware Upgrade Status")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Makes DestPath on the unit, sends each normal file in SourcePath, then recurses into each
    ''' subfolder. FileCounter moves the bar once per file. Any exception stops work in this folder
    ''' and shows the step stored in File; the caller then goes on with its next folder.
    ''' </summary>
    Private Sub UpLoadFiles(ByVal SourcePath As String, ByVal DestPath As String)
        Dim iStatus As Integer = -1
        Dim File As String = ""
        Dim Filename As String = ""
        Dim Dirs() As String
        Dim Counter As Short

        Try
            File = "Make folder: " + DestPath
            IncrementProgress()
            Application.DoEvents()
            MyConnection.MakeDirectory(DestPath)
            Application.DoEvents()

            ' 1 Or (iStatus = 0) is nonzero for either value, so the block runs whether or not
            ' MakeDirectory succeeded.
            If (1 Or (iStatus = 0)) Then
                Filename = Dir(SourcePath + "\*.*", FileAttribute.Normal)
                Do While Filename > ""
                    IncrementProgress()

                    File = "SendFile: " & Filename
                    iStatus = MyConnection.SendFile(SourcePath & "\" & Filename, DestPath & "/" & Filename)
                    FileCounter += 1
                    If FileCounter <= FileProgress.Maximum Then FileProgress.Value = FileCounter
                    Filename = Dir()
                Loop
                ' Folder names are collected before recursing because Dir keeps one shared
                ' enumeration, and a nested Dir call would restart it.
                ReDim Dirs(0)
                Dirs(0) = ""
                Counter = 0
                Filename = Dir(SourcePath & "\*.*", FileAttribute.Directory)
                Do While Filename > ""
                    ' The Directory attribute also returns files, so GetAttr keeps only entries
                    ' that are folders.
                    If GetAttr(SourcePath & "\" & Filename) And vbDirectory Then
                        ReDim Preserve Dirs(Counter)
                        Dirs(Counter) = Filename
                        Counter += 1
                    End If
                    Filename = Dir()
                Loop
                ' The end bound is evaluated once before the loop starts, so with 3 folders
                ' Counter is 3 and the loop runs from 0 to 2.
                For Counter = 0 To Counter - 1
                    File = "Upload file: " & Dirs(Counter)
                    UpLoadFiles(SourcePath & "\" & Dirs(Counter), DestPath & "/" & Dirs(Counter))
                Next
            End If
        Catch e As System.Exception
            MsgBox(File + vbCrLf + e.Message)
        End Try
    End Sub

#End Region

#Region "Misc Functions"

    ''' <summary>
    ''' Refresh and DoEvents repaint the label while the calling code blocks the UI thread.
    ''' </summary>
    Private Sub UpdateLabel(ByVal NewCaption As String)
        lblStatus.Text = NewCaption
        lblStatus.Refresh()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Drops everything from the first "(" and appends "..", so "Uploading OS ... (40%)" becomes
    ''' "Uploading OS ....." and each later call adds two more dots. InStr is 1-based, so InStr - 1
    ''' is the 0-based Substring length.
    ''' </summary>
    Private Sub IncrementProgress(Optional ByVal Filename As String = "")
        Dim CurrentMessage As String = lblStatus.Text
        If InStr(CurrentMessage, "(") > 0 Then
            CurrentMessage = Trim(CurrentMessage.Substring(0, InStr(CurrentMessage, "(") - 1))
        End If
        CurrentMessage &= ".."
        If Filename > "" Then CurrentMessage &= " (" & Filename & ")"
        lblStatus.Text = CurrentMessage
        lblStatus.Refresh()
        Application.DoEvents()
    End Sub

    Private Function CountFiles(ByVal Directory As String) As Integer
        If System.IO.Directory.Exists(Directory) Then
            Dim dirs As System.IO.DirectoryInfo
            Dim ChildDir As System.IO.DirectoryInfo
            dirs = New System.IO.DirectoryInfo(Directory)
            ' GetFiles counts only this folder's files; each subfolder's files are added by the
            ' recursive call, and a missing folder counts as 0.
            CountFiles = (dirs.GetFiles("*.*").Length)
            For Each ChildDir In dirs.GetDirectories()
                CountFiles += CountFiles(ChildDir.FullName)
            Next
        Else
            CountFiles = 0
        End If
    End Function

#End Region

End Class
