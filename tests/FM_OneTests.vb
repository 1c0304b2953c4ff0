''' <summary>
''' Drives the real program under Mono and X, with the stand-in device on the other end of the
''' serial line, as the README starts them.
''' </summary>
Public Class FM_OneTests
    Implements IDisposable

    <Runtime.InteropServices.DllImport("libX11.so.6")> Private Shared Function XOpenDisplay(ByVal Name As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("libX11.so.6")> Private Shared Function XInternAtom(ByVal Display As IntPtr, ByVal Name As String, ByVal OnlyIfExists As Boolean) As Long
    End Function
    <Runtime.InteropServices.DllImport("libX11.so.6")> Private Shared Function XSendEvent(ByVal Display As IntPtr, ByVal Window As Long, ByVal Propagate As Boolean, ByVal Mask As Long, ByVal XEvent() As Long) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libX11.so.6")> Private Shared Function XCloseDisplay(ByVal Display As IntPtr) As Integer
    End Function

    Private ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly Devices As New List(Of Process)
    Private ReadOnly ProgramOutput As New List(Of String)
    Private Program As Process
    Private Shared ReadOnly FirmwareFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "firmware.bin")

    ''' <summary>
    ''' Starts a stand-in device, which writes the image it takes to ImageFile, and collects the
    ''' lines it prints of what it received. Returns its port name.
    ''' </summary>
    Private Function StartDevice(ByVal Lines As List(Of String), ByVal ImageFile As String, Optional ByVal Mode As String = "") As String
        Dim Device = Start("stubs/bin/Debug/net48/SerialDevice.exe " & ImageFile & " " & Mode, Lines)
        Devices.Add(Device)
        WaitUntil(Function() Lines.Count > 0)
        Return Lines(0).Substring("port ".Length)
    End Function

    Private Sub StartProgram()
        Program = Start("src/bin/Debug/net48/airBootloader.exe", ProgramOutput)
        Assert.NotNull(WaitFor("Ralvorio MsCOM"))
        Threading.Thread.Sleep(1000)
    End Sub

    Private Function Start(ByVal Arguments As String, ByVal Lines As List(Of String)) As Process
        Dim Info As New ProcessStartInfo("mono", Arguments)
        Info.WorkingDirectory = Root
        Info.RedirectStandardInput = True
        Info.RedirectStandardOutput = True
        Info.RedirectStandardError = True
        Info.Environment("LD_PRELOAD") = IO.Path.Combine(Root, "stubs/bin/Debug/net48/modemlines.so")
        Dim Started = Process.Start(Info)
        Dim Collect As DataReceivedEventHandler = Sub(sender, e)
                                                      If e.Data IsNot Nothing Then SyncLock Lines : Lines.Add(e.Data) : End SyncLock
                                                  End Sub
        AddHandler Started.OutputDataReceived, Collect
        AddHandler Started.ErrorDataReceived, Collect
        Started.BeginOutputReadLine()
        Started.BeginErrorReadLine()
        Return Started
    End Function

    Private Shared Function WaitUntil(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 10) As Boolean
        Dim Deadline = DateTime.Now.AddSeconds(Seconds)
        Do Until Condition()
            If DateTime.Now > Deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' xdotool matches a window's name as Latin-1 text, and Mono writes the names as UTF-8.
    ''' </summary>
    Private Shared Function Find(ByVal Name As String) As String
        Dim Pattern = "^" & Text.Encoding.Latin1.GetString(Text.Encoding.UTF8.GetBytes(Name)) & "$"
        Dim Search = Process.Start(New ProcessStartInfo("xdotool", {"search", "--name", Pattern}) With {.RedirectStandardOutput = True})
        Dim Window = Search.StandardOutput.ReadLine()
        Search.WaitForExit()
        Return Window
    End Function

    Private Shared Function WaitFor(ByVal Name As String, Optional ByVal Seconds As Integer = 10) As String
        Dim Deadline = DateTime.Now.AddSeconds(Seconds)
        Dim Window = Find(Name)
        Do While Window Is Nothing And DateTime.Now < Deadline
            Threading.Thread.Sleep(200)
            Window = Find(Name)
        Loop
        Return Window
    End Function

    ''' <summary>
    ''' Clicks at X, Y inside the named window, or below it for a Y past its height.
    ''' </summary>
    Private Shared Sub Click(ByVal Name As String, Optional ByVal X As Integer = 10, Optional ByVal Y As Integer = 10)
        Dim Window = WaitFor(Name)
        Assert.NotNull(Window)
        Process.Start("xdotool", {"mousemove", "--window", Window, X, Y, "click", "1"}).WaitForExit()
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Asks the window to close, as a window manager's close button does: the XEvent carries a
    ''' ClientMessage of WM_PROTOCOLS with WM_DELETE_WINDOW.
    ''' </summary>
    Private Shared Sub CloseWindow(ByVal Name As String)
        Dim Display = XOpenDisplay(IntPtr.Zero)
        Dim XEvent(23) As Long
        XEvent(0) = 33
        XEvent(4) = CLng(Find(Name))
        XEvent(5) = XInternAtom(Display, "WM_PROTOCOLS", False)
        XEvent(6) = 32
        XEvent(7) = XInternAtom(Display, "WM_DELETE_WINDOW", False)
        XSendEvent(Display, XEvent(4), False, 0, XEvent)
        XCloseDisplay(Display)
    End Sub

    ''' <summary>
    ''' A device leaves the device map when its input ends.
    ''' </summary>
    Private Shared Sub Unplug(ByVal Device As Process)
        Device.StandardInput.Close()
        Device.WaitForExit()
    End Sub

    ''' <summary>
    ''' A key press in the list (Shift) reloads it, and Down then chooses its first port.
    ''' </summary>
    Private Shared Sub ChooseFirstPort()
        Click("查找设备", 20, 58)
        Process.Start("xdotool", {"key", "shift", "Down"}).WaitForExit()
    End Sub

    Private Shared Sub OpenFile(ByVal FileName As String)
        Click("打开文件")
        Assert.NotNull(WaitFor("MsCOM_MainForm"))
        Process.Start("xdotool", {"type", FileName}).WaitForExit()
        Process.Start("xdotool", {"key", "Return"}).WaitForExit()
        Threading.Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Writes a 33000-byte image to FirmwareFile.
    ''' </summary>
    Private Shared Function WriteFirmware() As Byte()
        Dim Firmware(32999) As Byte
        Call New Random(33000).NextBytes(Firmware)
        IO.File.WriteAllBytes(FirmwareFile, Firmware)
        Return Firmware
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
        Devices.ForEach(AddressOf Unplug)
    End Sub

    <Fact>
    Public Sub StartsWithThePortListedAndEndsWhenClosed()
        Dim Lines As New List(Of String)
        Dim Port = StartDevice(Lines, IO.Path.GetTempFileName())
        StartProgram()
        ChooseFirstPort()
        Assert.NotNull(WaitFor(Port))
        CloseWindow("Ralvorio MsCOM")
        Assert.True(Program.WaitForExit(10000))
        Assert.DoesNotContain(ProgramOutput, Function(Line) Line.Contains("Exception"))
    End Sub

    <Fact>
    Public Sub FindDeviceKeepsTheAnsweringPortOpen()
        Dim Lines As New List(Of String)
        StartDevice(Lines, IO.Path.GetTempFileName())
        StartProgram()
        Click("查找设备")
        Assert.NotNull(WaitFor("airBootloader", 40))
        Click("OK")
        Click("打开文件")
        Assert.NotNull(WaitFor("MsCOM_MainForm"))
        Assert.Equal({"33"}, Lines.Skip(1))
    End Sub

    ''' <summary>
    ''' A port that cannot be opened, one that never answers and one that answers wrongly: each
    ''' is given up in turn, and no device is found.
    ''' </summary>
    <Fact>
    Public Sub FindDeviceClosesEachPortThatDoesNotAnswer()
        Dim Silent As New List(Of String), Refusing As New List(Of String), Busy As New List(Of String)
        StartDevice(Busy, IO.Path.GetTempFileName(), "busy")
        StartDevice(Silent, IO.Path.GetTempFileName(), "silent")
        StartDevice(Refusing, IO.Path.GetTempFileName(), "nak")
        StartProgram()
        Click("查找设备")
        Assert.NotNull(WaitFor("airBootloader", 80))
        Click("OK")
        Click("打开文件")
        Assert.Null(WaitFor("MsCOM_MainForm", 3))
        Assert.Equal({"33"}.Concat(Enumerable.Repeat("30", 100)).Append("closed"), Silent.Skip(1))
        Assert.Equal({"33", "closed"}, Refusing.Skip(1))
        Assert.Empty(Busy.Skip(1))
    End Sub

    ''' <summary>
    ''' The program starts with no port, a device is plugged in and chosen, then replaced by
    ''' another, which the download reaches.
    ''' </summary>
    <Fact>
    Public Sub KeyPressReloadsThePortList()
        StartProgram()
        StartDevice(New List(Of String), IO.Path.GetTempFileName())
        ChooseFirstPort()
        Dim Lines As New List(Of String)
        Dim Port = StartDevice(Lines, IO.Path.GetTempFileName())
        Unplug(Devices(0))
        ChooseFirstPort()
        Assert.NotNull(WaitFor(Port))
        Click("下载")
        Assert.True(WaitUntil(Function() Lines.Contains("closed")))
        Assert.Equal({"31", "header 55 00 00 00 00 00 00 AA", "block 0", "32", "closed"}, Lines.Skip(1))
    End Sub

    <Fact>
    Public Sub DownloadSendsTheChosenFileInBlocks()
        Dim Lines As New List(Of String)
        Dim ImageFile = IO.Path.GetTempFileName()
        Dim Firmware = WriteFirmware()
        StartDevice(Lines, ImageFile)
        StartProgram()
        Click("打开文件")
        Assert.Null(WaitFor("MsCOM_MainForm", 3))
        ChooseFirstPort()
        OpenFile(FirmwareFile)
        Click("下载")
        Click("下载")
        Assert.NotNull(WaitFor("airBootloader", 180))
        Assert.True(WaitUntil(Function() Lines.Contains("closed")))
        Assert.Equal({"31", "header 55 00 00 00 00 E8 80 AA"}.Concat(Enumerable.Repeat("block 1024", 32)).Concat({"block 232", "32", "closed"}), Lines.Skip(1))
        Assert.Equal(Firmware, IO.File.ReadAllBytes(ImageFile))
    End Sub

    <Fact>
    Public Sub RefusedBlockEndsTheDownload()
        Dim Lines As New List(Of String)
        WriteFirmware()
        StartDevice(Lines, IO.Path.GetTempFileName(), "nak")
        StartProgram()
        ChooseFirstPort()
        OpenFile(FirmwareFile)
        Click("下载")
        Assert.NotNull(WaitFor("airBootloader", 30))
        Click("OK")
        Click("打开文件")
        Assert.Null(WaitFor("MsCOM_MainForm", 3))
        Assert.Equal({"31", "header 55 00 00 00 00 E8 80 AA", "block 1024", "closed"}, Lines.Skip(1))
    End Sub
End Class
