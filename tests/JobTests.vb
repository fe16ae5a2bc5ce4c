' The jobs, through Form1 as the program joins it, with the Handheld stand-in playing the units.
' Form1's UDP ports are fixed, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, named with a fresh GUID, so unit storage
    ''' folders and Uploader.ins from one test never meet another; Dispose deletes the whole folder.
    ''' </summary>
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "uploader-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Every Handheld.Units started by Play is kept here and disposed at teardown, which closes its
    ''' listening sockets so the fixed ports 10777, 10779 and 10780 are free for the next test.
    ''' </summary>
    Private ReadOnly Units As New List(Of IDisposable)
    ''' <summary>
    ''' Captions of every dialog the Answerer closed, in the order it met them; tests compare the
    ''' whole list, so any unexpected dialog fails them.
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)
    Private Answer As String = ""
    ''' <summary>
    ''' A WinForms timer raises Tick through the UI message loop, and a modal dialog runs that loop
    ''' too, so it fires while Form1 waits on a dialog; that is how dialogs get answered without the
    ''' test blocking.
    ''' </summary>
    Private WithEvents Answerer As New Timer With {.Interval = 100}
    Private Window As Uploader.Form1

    Public Sub New()
        Directory.CreateDirectory(Work)
        ' The model line MS2721B is what the tests treat as matching; the MS2024A units they play
        ' are the ones refused with Model Mismatch or left out of the list.
        File.WriteAllLines(Path.Combine(Work, "Uploader.ins"), {"MS2721B", "2.15"})
        Environment.CurrentDirectory = Work
        Answerer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answerer.Stop()
        If Window IsNot Nothing Then Window.Dispose()
        For Each Handheld As IDisposable In Units
            Handheld.Dispose()
        Next
        ' The working folder is moved off Work first, because Windows will not delete a folder
        ' that is the process's current directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Work, True)
        For Each Folder As String In {"SH3", "SH4"}
            ' Firmware folders laid by Lay sit beside the program, outside Work, so they are
            ' removed here; otherwise a later test such as MissingFirmwareFolderSendsNothing would
            ' find them.
            If Directory.Exists(Path.Combine(Application.StartupPath, Folder)) Then Directory.Delete(Path.Combine(Application.StartupPath, Folder), True)
        Next
    End Sub

    ' The Handheld stand-in playing units given as "address;model;code;board ID reply"; each gets
    ' package 2.15, a name and a storage folder of its own.
    Private Sub Play(ParamArray Given() As String)
        Units.Add(New Handheld.Units(Given.Select(Function(u) u & ";2150000;Bench " & u.Split(";"c)(0) & ";" & Card(u.Split(";"c)(0))).ToArray()))
    End Sub

    Private Function Card(ByVal Address As String) As String
        ' The storage folder starts empty, which lets tests prove with Assert.Empty that nothing
        ' was sent to a unit.
        Directory.CreateDirectory(Path.Combine(Work, Address))
        Return Path.Combine(Work, Address)
    End Function

    ' A firmware folder beside the program: base with a subfolder, a component named after the
    ' folder, and the OS image.
    Private Sub Lay(ByVal Folder As String)
        Dim Root As String = Path.Combine(Application.StartupPath, Folder)
        Directory.CreateDirectory(Path.Combine(Root, "base", "lib"))
        Directory.CreateDirectory(Path.Combine(Root, "comp" & Folder.ToLower()))
        Directory.CreateDirectory(Path.Combine(Root, "OS"))
        File.WriteAllText(Path.Combine(Root, "base", "boot.cfg"), "boot")
        File.WriteAllText(Path.Combine(Root, "base", "lib", "a.so"), "lib")
        File.WriteAllText(Path.Combine(Root, "comp" & Folder.ToLower(), "app.bin"), "app")
        ' The image text names its folder, so reading vxWorks.bin on a unit shows whether SH3 or
        ' SH4 was sent.
        File.WriteAllText(Path.Combine(Root, "OS", "vxWorks.bin"), "os image " & Folder)
    End Sub

    Private Function Start() As Uploader.Form1
        Window = New Uploader.Form1
        Window.Show()
        Return Window
    End Function

    Private Function Find(Of T As Control)(ByVal Name As String) As T
        ' Controls(Name) searches only the form's direct children and gives Nothing when no
        ' control has that name.
        Return CType(Window.Controls(Name), T)
    End Function

    Private Sub Click(ByVal Name As String, Optional ByVal Typed As String = "")
        ' Answer must be set before the click, since the click may open a modal dialog at once and
        ' the next tick types Answer into it.
        Answer = Typed
        Find(Of Button)(Name).PerformClick()
    End Sub

    ' Answers each dialog: its caption is noted, Answer typed where it asks for text, then OK.
    Private Sub Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        ' OpenForms is copied first because clicking OK closes the dialog and would change the
        ' collection mid-loop.
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf Dialog Is Uploader.Form1 Then Continue For
            Seen.Add(Dialog.Text)
            For Each Box As TextBox In Dialog.Controls.OfType(Of TextBox)()
                Box.Text = Answer
            Next
            ' First throws when a dialog has no button captioned OK.
            Dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
        Next
    End Sub

    <Fact>
    Public Sub StartFindsTheUSBUnit()
        Play("usb;MS2721B;11;1,2,3,100")
        Start()
        Assert.StartsWith("Firmware will be uploaded via USB to: MS2721B" & vbCrLf, Find(Of Label)("lblStatus").Text)
        Assert.True(Find(Of Button)("bttnUpload").Enabled)
    End Sub

    <Fact>
    Public Sub InstallFirmwareOverUSB()
        Play("usb;MS2721B;11;1,2,3,100")
        ' Folders placed on the card beforehand, so the asserts below can show that the upload
        ' clears sys\old and removes usr entirely.
        Directory.CreateDirectory(Path.Combine(Work, "usb", "card0", "sys", "old"))
        Directory.CreateDirectory(Path.Combine(Work, "usb", "card0", "usr", "old"))
        Lay("SH3")
        Start()
        Click("bttnUpload")
        Dim Unit As String = Path.Combine(Work, "usb")
        Assert.Equal("boot", File.ReadAllText(Path.Combine(Unit, "card0", "boot.cfg")))
        Assert.Equal("lib", File.ReadAllText(Path.Combine(Unit, "card0", "lib", "a.so")))
        Assert.Equal("app", File.ReadAllText(Path.Combine(Unit, "card0", "sys", "app", "compsh3", "app.bin")))
        Assert.False(Directory.Exists(Path.Combine(Unit, "card0", "sys", "old")))
        Assert.False(Directory.Exists(Path.Combine(Unit, "card0", "usr")))
        Assert.Equal("os image SH3", File.ReadAllText(Path.Combine(Unit, "vxWorks.bin")))
        Assert.Equal(100, Find(Of ProgressBar)("FileProgress").Maximum)
        ' Handheld reports OS progress at 50 per second from the LOADOS request, capped at 100; a
        ' Value above zero shows the progress was polled and shown.
        Assert.True(Find(Of ProgressBar)("FileProgress").Value > 0)
        Assert.Equal("Update compete.  Unit will now reboot.", Find(Of Label)("lblStatus").Text)
        Assert.Equal({"Firmware Upgrade Status"}, Seen)
    End Sub

    <Fact>
    Public Sub CloseClosesTheWindow()
        Start()
        Click("bttnClose")
        Assert.True(Window.IsDisposed)
    End Sub

    <Fact>
    Public Sub BoardIDOver127PicksSH4()
        ' The fourth field of the board ID reply is 200 here, against 100 in the SH3 tests; with
        ' both folders laid, only SH4 content reaches the card.
        Play("usb;MS2721B;11;1,2,3,200")
        Lay("SH3")
        Lay("SH4")
        Start()
        Click("bttnUpload")
        Assert.True(Directory.Exists(Path.Combine(Work, "usb", "card0", "sys", "app", "compsh4")))
        Assert.False(Directory.Exists(Path.Combine(Work, "usb", "card0", "sys", "app", "compsh3")))
        Assert.Equal("os image SH4", File.ReadAllText(Path.Combine(Work, "usb", "vxWorks.bin")))
    End Sub

    <Fact>
    Public Sub MissingFirmwareFolderSendsNothing()
        Play("usb;MS2721B;11;1,2,3,100")
        Start()
        Click("bttnUpload")
        Assert.Equal({"Firmware Archive Error"}, Seen)
        ' With no firmware folder laid, only the error dialog appears and the unit's storage
        ' folder stays empty.
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Work, "usb")))
    End Sub

    <Fact>
    Public Sub FormatVersionForms()
        Dim Form As New Uploader.Form1
        Assert.Equal("T23.45.6789", Form.FormatVersion(123456789))
        Assert.Equal("2.15", Form.FormatVersion(2150000))
        Assert.Equal("100.00", Form.FormatVersion(100000000))
    End Sub

    <Fact>
    Public Sub ConnectionAndBoardID()
        ' In "5,0,2,200" the asserted Versions text shows cpu field 5 reported as 1.05 and clock
        ' field 0 as 1.00, while BoardID returns the fourth field, 200.
        Play("usb;MS2721B;11;5,0,2,200")
        Dim Form As New Uploader.Form1
        Dim Versions As String = "none"
        Assert.True(Form.Connect2Device())
        Assert.True(Form.TestConnection())
        Assert.Equal("200", Form.BoardID(Versions))
        Assert.StartsWith("  CPU FPGA Version: " & vbTab & "1.05" & vbCrLf & "  Clock PLD Version: " & vbTab & "1.00", Versions)
        Assert.True(Form.DisconnectDevice())
        Assert.False(Form.TestConnection())
        ' A reply without its four fields gives no board ID and leaves Versions as it was.
        Units(0).Dispose()
        ' A new unit binds the same USB port just freed; the listener sets ReuseAddress before it
        ' starts.
        Play("usb;MS2721B;11;200")
        Versions = "none"
        Assert.True(Form.Connect2Device())
        Assert.Equal("", Form.BoardID(Versions))
        Assert.Equal("none", Versions)
    End Sub

    <Fact>
    Public Sub SearchChecksTheOneMatchingUnit()
        ' Only the MS2721B unit matches Uploader.ins, so the list holds that one entry and it
        ' arrives already checked.
        Play("127.0.0.2;MS2721B;11;1,2,3,100", "127.0.0.3;MS2024A;3;1,2,3,100")
        Start()
        Assert.Equal({"Bench 127.0.0.2 (MS2721B) @ 127.0.0.2"}, Find(Of CheckedListBox)("lstUnits").Items.Cast(Of String)())
        Assert.True(Find(Of CheckedListBox)("lstUnits").GetItemChecked(0))
        Assert.True(Find(Of Button)("bttnUpload").Enabled)
    End Sub

    <Fact>
    Public Sub InstrumentSearchSearchesAgain()
        Start()
        Assert.StartsWith("Could not find any instruments for upgrade.", Find(Of Label)("lblStatus").Text)
        Assert.False(Find(Of Button)("bttnUpload").Enabled)
        ' Nothing played at Start, so the first search failed; the refresh has to search again to
        ' find the unit started now.
        Play("127.0.0.2;MS2721B;11;1,2,3,100")
        Click("bttnRefresh")
        Assert.StartsWith("Firmware will be uploaded via Ethernet to: Bench 127.0.0.2 (MS2721B) @ 127.0.0.2" & vbCrLf, Find(Of Label)("lblStatus").Text)
        Assert.True(Find(Of Button)("bttnUpload").Enabled)
    End Sub

    <Fact>
    Public Sub InstallFirmwareOverEthernetOnTheCheckedUnit()
        Play("127.0.0.2;MS2721B;11;1,2,3,100", "127.0.0.3;MS2721B;11;1,2,3,100")
        Lay("SH3")
        Start()
        Dim List As CheckedListBox = Find(Of CheckedListBox)("lstUnits")
        Assert.True(List.Visible)
        Assert.Equal(2, List.Items.Count)
        ' With two matching units, none is checked at first and Upload stays disabled until one is
        ' checked.
        Assert.False(Find(Of Button)("bttnUpload").Enabled)
        List.SetItemChecked(1, True)
        List.SelectedIndex = 1
        Assert.True(Find(Of Button)("bttnUpload").Enabled)
        Click("bttnUpload")
        Assert.Equal("app", File.ReadAllText(Path.Combine(Work, "127.0.0.3", "card0", "sys", "app", "compsh3", "app.bin")))
        Assert.Equal("os image SH3", File.ReadAllText(Path.Combine(Work, "127.0.0.3", "vxWorks.bin")))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Work, "127.0.0.2")))
        Assert.Equal("Update compete.  Unit will now reboot.", Find(Of Label)("lblStatus").Text)
    End Sub

    <Fact>
    Public Sub EnterIPAddress()
        Play("127.0.0.2;MS2721B;11;1,2,3,100", "127.0.0.3;MS2721B;11;1,2,3,100", "127.0.0.4;MS2024A;3;1,2,3,100")
        Start()
        ' The four typed answers give, in turn, text that is no address, an octet over 255, an
        ' address where no unit plays, and an MS2024A unit; each click opens Enter IP Address
        ' before its error dialog.
        Click("bttnEnterIP", "not an address")
        Click("bttnEnterIP", "127.0.0.256")
        Click("bttnEnterIP", "127.0.0.9")
        Click("bttnEnterIP", "127.0.0.4")
        Assert.Equal({"Enter IP Address", "Invalid IP Address", "Enter IP Address", "Invalid IP Address",
                      "Enter IP Address", "IP Address Not Found", "Enter IP Address", "Model Mismatch"}, Seen)
        Assert.False(Find(Of Button)("bttnUpload").Enabled)
        Click("bttnEnterIP", "127.0.0.3")
        ' An entered address is shown by model and address, where a searched unit is shown by its
        ' name.
        Assert.StartsWith("Firmware will be uploaded via Ethernet to: MS2721B @ 127.0.0.3" & vbCrLf, Find(Of Label)("lblStatus").Text)
        Assert.True(Find(Of Button)("bttnUpload").Enabled)
    End Sub

    <Fact>
    Public Sub EnterIPAddressAfterAUSBFindGoesOverEthernet()
        Play("usb;MS2721B;11;1,2,3,100", "127.0.0.4;MS2024A;3;1,2,3,100")
        Lay("SH3")
        Start()
        Click("bttnEnterIP", "127.0.0.4")
        Click("bttnUpload")
        Assert.Equal({"Enter IP Address", "Model Mismatch", "Firmware Upgrade Status"}, Seen)
        ' The refused address leaves the earlier USB choice in place: the image lands in the USB
        ' unit's folder and the MS2024A unit receives nothing.
        Assert.Equal("os image SH3", File.ReadAllText(Path.Combine(Work, "usb", "vxWorks.bin")))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Work, "127.0.0.4")))
    End Sub
End Class
