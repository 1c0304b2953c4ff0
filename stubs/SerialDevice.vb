''' <summary>
''' Stand-in for the device at the other end of the serial line: a bootloader that answers
''' FM_One's probe and takes a firmware image. It opens a pseudo-terminal, lists its port in
''' the device map HKLM\HARDWARE\DEVICEMAP\SERIALCOMM as Windows does for a plugged-in device,
''' and takes it out again when its input ends (Enter) or on Ctrl+C.
''' Usage: SerialDevice.exe IMAGE_FILE [silent|nak|busy]. silent never answers; nak answers
''' everything with 0x45; busy is a port held by another program, which cannot be opened.
''' </summary>
Module SerialDevice
    <Runtime.InteropServices.DllImport("libc")> Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("libc")> Function read(ByVal fd As Integer, <Runtime.InteropServices.Out()> ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("libc")> Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    Const O_RDWR_NOCTTY As Integer = &H102
    Dim Master As Integer
    Dim PortName As String
    Dim ImageFile As String
    Dim Mode As String = ""
    Dim State As String = "idle"
    Dim Received As New List(Of Byte)
    Dim Length As Int32
    Dim BlocksDone As Int32
    Dim Block As Int32

    Sub Main(ByVal Args() As String)
        ImageFile = Args(0)
        If Args.Length > 1 Then Mode = Args(1)
        Master = posix_openpt(O_RDWR_NOCTTY)
        grantpt(Master)
        If Mode <> "busy" Then unlockpt(Master)
        PortName = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(Master))
        ' Each process keeps the device map as it read it, and writes all of it back on Close.
        Dim DeviceMap = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        DeviceMap.SetValue(PortName, PortName)
        DeviceMap.Close()
        AddHandler Console.CancelKeyPress, AddressOf Unplug
        Dim th As New Threading.Thread(AddressOf Serve)
        th.IsBackground = True
        th.Start()
        Console.WriteLine("port " & PortName)
        Console.ReadLine()
        Unplug(Nothing, Nothing)
    End Sub

    Sub Unplug(ByVal sender As Object, ByVal e As ConsoleCancelEventArgs)
        Dim DeviceMap = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        DeviceMap.DeleteValue(PortName, False)
        Dim Left = DeviceMap.ValueCount
        DeviceMap.Close()
        ' As on Windows, the key is absent while no serial port is present.
        If Left = 0 Then Microsoft.Win32.Registry.LocalMachine.DeleteSubKey("HARDWARE\DEVICEMAP\SERIALCOMM", False)
    End Sub

    ''' <summary>
    ''' Reading the master side fails while no program has the port open.
    ''' </summary>
    Sub Serve()
        Dim Buffer(4095) As Byte
        Dim Count As Int32
        Dim PortOpen As Boolean = False
        Do
            Count = read(Master, Buffer, New IntPtr(Buffer.Length)).ToInt32()
            If Count <= 0 Then
                If PortOpen Then Console.WriteLine("closed")
                PortOpen = False
                Threading.Thread.Sleep(20)
            Else
                PortOpen = True
                For i As Int32 = 0 To Count - 1
                    Take(Buffer(i))
                Next
            End If
        Loop
    End Sub

    Sub Answer(ByVal Value As Byte)
        If Mode = "nak" Then Value = &H45
        If Mode <> "silent" Then write(Master, {Value}, New IntPtr(1))
    End Sub

    Sub Take(ByVal Value As Byte)
        Select Case State
            Case "header"
                Received.Add(Value)
                If Received.Count = 8 Then
                    Console.WriteLine("header " & BitConverter.ToString(Received.ToArray()).Replace("-", " "))
                    Length = Received(5) + Received(6) * 256
                    Received.Clear()
                    State = "image"
                    TakeBlock()
                End If
            Case "image"
                Received.Add(Value)
                Block += 1
                TakeBlock()
            Case Else
                Console.WriteLine(Hex(Value))
                If Value = &H33 Or Value = &H30 Then Answer(&H42)
                If Value = &H31 Then
                    Answer(&H42)
                    Received.Clear()
                    BlocksDone = 0
                    Block = 0
                    State = "header"
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Blocks are 1024 bytes, then one of the remainder, which is empty for a multiple of 1024.
    ''' The last block is answered once the image is written, after a pause as for a flash write.
    ''' </summary>
    Sub TakeBlock()
        If Block < If(BlocksDone < Length \ 1024, 1024, Length Mod 1024) Then Return
        Console.WriteLine("block " & Block)
        Block = 0
        If Mode = "nak" Then
            State = "idle"
            Answer(&H45)
        ElseIf BlocksDone = Length \ 1024 Then
            IO.File.WriteAllBytes(ImageFile, Received.ToArray())
            Threading.Thread.Sleep(200)
            State = "idle"
            Answer(&H41)
        Else
            BlocksDone += 1
            Answer(&H41)
            TakeBlock()
        End If
    End Sub
End Module
