''' <summary>
''' Lets the user pick a serial port, load a binary file into memory and stream it to a device over
''' that port at 115200 baud, 8 data bits, no parity, one stop bit. Port names come from the values
''' under HARDWARE\DEVICEMAP\SERIALCOMM. A port is either chosen in the combo box and opened
''' directly, or found by the seek button, which probes each port with a one-byte handshake.
''' CorrectPortExit is the shared gate: the file button does nothing until a port is marked usable.
''' The download button runs SerialCommDmodem on a worker thread, which reads byteBuff and
''' File_Length as filled by the file button and sends a header followed by the file in 1024-byte
''' blocks, waiting for an acknowledgment byte after each block.
''' </summary>
Public Class FM_One
    ''' <summary>
    ''' Handle on the serial device map key; the seek button and the combo box key handler close it
    ''' before reopening it.
    ''' </summary>
    Private kHardware As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' Port names copied from the key. It is resized to ValueCount on each reopen and filled one
    ''' slot per value, with ValueNameCnt as the next free index.
    ''' </summary>
    Private SubkValue() As String
    Private SubkValueTmp As String
    Private ValueNameCnt As Int16
    Dim CorrectPort As String = ""
    Dim CorrectPortExit As Boolean = False
    Dim th2 As Threading.Thread
    Dim strFileName As String
    Dim File_Max_Index As Int16
    Dim Index_Cnt As Int32
    Public byteBuff() As Byte
    ''' <summary>
    ''' Range 0 to 65535; the same value sizes the buffer, the progress bar and the length field of
    ''' the header.
    ''' </summary>
    Dim File_Length As UInt16
    ''' <summary>
    ''' The kernel32 Sleep takes milliseconds; the parameterless Sleep below calls it with 1000, a
    ''' one-second pause of the calling thread.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)

    Private Sub FM_One_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Closing on form close releases the port for other programs.
        If Me.SP_COM.IsOpen Then
            Me.SP_COM.Close()
        End If
    End Sub

    Public Sub Sleep()
        Sleep(1000)
    End Sub

    Private Sub BT_OPENFILE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OPENFILE.Click
        OFD_OPENFILE = New OpenFileDialog
        Dim FS As System.IO.FileStream
        ' The dialog is shown only while a port is marked usable; otherwise the click has no
        ' effect.
        If CorrectPortExit Then
            With OFD_OPENFILE
                .Filter = "All Files （*.*）|*.*|（*.bin）|*.bin"
                .FilterIndex = 1
                .Title = "MsCOM_MainForm"
            End With
            Try
                If OFD_OPENFILE.ShowDialog = DialogResult.OK Then
                    strFileName = OFD_OPENFILE.FileName
                    FS = New IO.FileStream(strFileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
                    ' File_Length is UInt16, as the header carries the length in two bytes.
                    File_Length = FS.Length
                    ' ReDim takes an upper bound, so a 3000-byte file gives 3001 elements; Read
                    ' fills indexes 0 to 2999 and the last element stays zero.
                    ReDim byteBuff(File_Length)
                    FS.Read(byteBuff, 0, File_Length)
                    Debug.Print(FS.Length)
                    FS.Close()
                End If

            Catch ex As System.IO.FileNotFoundException
            Finally
                ' The Finally block closes the stream as well when the read throws.
                If FS IsNot Nothing Then FS.Close()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Adds File_Length to Index_Cnt one step at a time; Index_Cnt is never reset here, so repeated
    ''' calls accumulate.
    ''' </summary>
    Public Sub ReadBinDisplay()
        Dim Loopcnt As Int32

        For Loopcnt = 0 To (File_Length - 1)
            Index_Cnt += 1
        Next
    End Sub
    ''' <summary>
    ''' Copies each value of the key into SubkValue starting at the current ValueNameCnt, not at
    ''' zero, and returns True in every case.
    ''' </summary>
    Private Function free_CheckDevice() As Boolean
        Dim ValueName As String
        For Each ValueName In kHardware.GetValueNames
            SubkValueTmp = kHardware.GetValue(ValueName)
            SubkValue(ValueNameCnt) = SubkValueTmp
            ValueNameCnt += 1
        Next
        Return True
    End Function
    ''' <summary>
    ''' Probes the listed ports in registry order. For each one it opens the port, writes 0x33,
    ''' waits 10 s, raises RTS and DTR, waits another 10 s, then polls up to 100 times, writing 0x30
    ''' on each empty poll. The first port whose reply starts with 0x42 becomes CorrectPort, stays
    ''' open, and the function returns True. Each port probed costs at least 20 s.
    ''' </summary>
    Private Function CheckDevice() As Boolean
        Dim ValueName As String
        Dim loopcnt As Int16
        Dim SendArray() As Byte
        Dim ReadBuffer() As Byte
        Dim ReadInputString As String
        Dim ReturnArray() As Byte
        Dim CheckClearAck() As Byte
        ' GetBytes of an Integer literal yields four bytes, low byte first; only index 0 is
        ' compared.
        CheckClearAck = BitConverter.GetBytes(&H42)
        CorrectPort = ""
        ' Clearing the gate first means a failed search leaves file opening blocked.
        CorrectPortExit = False
        ValueNameCnt = 0
        For Each ValueName In kHardware.GetValueNames
            SubkValueTmp = kHardware.GetValue(ValueName)
            SubkValue(ValueNameCnt) = SubkValueTmp
            Debug.Print(SubkValueTmp)
            ValueNameCnt += 1
            ' From here on, any exception moves on to the next statement, so a port that cannot be
            ' opened or written does not stop the scan of the remaining names.
            On Error Resume Next
            SP_COM.PortName = SubkValueTmp
            ' While SP_COM is already open, setting PortName fails and IsOpen stays True, so every
            ' port is skipped and the search returns False.
            If SP_COM.IsOpen = False Then
                SP_COM.BaudRate = 115200
                SP_COM.DataBits = 8
                SP_COM.StopBits = IO.Ports.StopBits.One
                SP_COM.Parity = IO.Ports.Parity.None
                SP_COM.Open()
                SendArray = BitConverter.GetBytes(&H33)
                ReturnArray = BitConverter.GetBytes(&H30)
                Debug.Print(ReturnArray(0))
                If SP_COM.IsOpen = False Then
                    SP_COM.Open()
                End If
                SP_COM.Write(SendArray, 0, 1)
                System.Threading.Thread.Sleep(10000)
                SP_COM.RtsEnable = True
                SP_COM.DtrEnable = True
                System.Threading.Thread.Sleep(10000)
                For loopcnt = 0 To 99
                    ' Each empty poll resends 0x30 after 10 ms.
                    If SP_COM.BytesToRead = 0 Then
                        System.Threading.Thread.Sleep(10)
                        SP_COM.Write(ReturnArray, 0, 1)
                    Else
                        Exit For
                    End If
                Next loopcnt
                ' A For loop that runs to the end leaves loopcnt at 100, while Exit For leaves it
                ' lower. If data arrives on the fourth poll, loopcnt is 3 and the reply is read.
                If loopcnt < 100 Then
                    Debug.Print("SP_COM.BytesToRead：" & SP_COM.BytesToRead)
                    ReadInputString = SP_COM.ReadExisting()
                    ReadBuffer = System.Text.Encoding.ASCII.GetBytes(ReadInputString)
                    ' Only the first byte decides. ASCII decoding keeps 0x42 intact, but it turns
                    ' bytes above 0x7F into '?'.
                    If ReadBuffer(0) = CheckClearAck(0) Then
                        CorrectPort = SubkValueTmp
                        CorrectPortExit = True
                        Return True
                    End If
                    ' The port is closed on a wrong or missing reply so that the same SerialPort
                    ' can take the next name.
                    SP_COM.Close()
                Else
                    SP_COM.Close()
                End If
            End If
        Next
        Return False
    End Function

    Private Function CheckPort(ByRef form_Port As System.IO.Ports.SerialPort, ByVal form_Port_Number As String) As Boolean
        form_Port.PortName = form_Port_Number
        Debug.Print(form_Port.PortName)
        If form_Port.IsOpen Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Works on SP_COM with a 2000 ms read timeout. It returns 0 when the first two bytes read are
    ''' 0x1E 0x1F, and 1 on a timeout or an empty buffer. When the port is closed, it returns
    ''' StatesIncoming exactly as it was passed in.
    ''' </summary>
    Private Function CheckReturnValue(ByVal form_Port As System.IO.Ports.SerialPort, ByRef CompareString As String, ByVal StatesIncoming As Int16) As Int16
        Dim loop_cnt As Int16
        Dim Buffer() As Byte

        If (SP_COM.IsOpen) Then
            SP_COM.ReadTimeout = 2000
            ReDim Buffer(SP_COM.BytesToRead)

            Try
                Do While 1
                    ReDim Buffer(-1)
                    SP_COM.Read(Buffer, 0, SP_COM.BytesToRead)
                    For loop_cnt = 0 To SP_COM.BytesToRead
                        Debug.Print(Buffer(loop_cnt))
                    Next
                    If (Buffer Is Nothing) Then
                        StatesIncoming = 1
                        Exit Do
                    End If

                    If ((Buffer(0) = &H1E) And (Buffer(1) = &H1F)) Then
                        StatesIncoming = 0
                        MsgBox("Yeh")
                        Exit Do
                    End If
                Loop
            Catch ex As System.TimeoutException
                StatesIncoming = 1
                Err.Clear()
            End Try

        End If
        Return StatesIncoming
    End Function

    Private Sub BT_LoadAPP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_LoadAPP.Click
        ' The transfer runs off the UI thread. It hands each change of PB_Download to the UI
        ' thread with Invoke.
        If th2 Is Nothing OrElse Not th2.IsAlive Then
            ' A click while a transfer thread is still alive is ignored, so only one transfer runs
            ' at a time.
            th2 = New Threading.Thread(AddressOf SerialCommDmodem)
            th2.Start()
        End If
    End Sub
    Dim Tm_SerialComm = New Object
    Dim goon As Boolean = False
    Dim TimerGeton As Boolean = False
    Dim Incoming As String
    ''' <summary>
    ''' Number of 50 ms polls allowed for each block acknowledgment, which is 50 s. The first reply
    ''' may take WaitCnt * 5 = 5000 polls, or 250 s.
    ''' </summary>
    Dim WaitCnt As Int16 = 1000
    Dim SleppCnt As Int16 = 0
    ''' <summary>
    ''' Sends 0x31 and waits for any reply, then sends an 8-byte header and the file in 1024-byte
    ''' blocks, each followed by a wait for 0x41, and finishes with 0x32. Every failure path lowers
    ''' RTS and DTR, closes the port, clears CorrectPortExit and aborts the thread.
    ''' </summary>
    Private Sub SerialCommDmodem()
        Dim LoopCntDownload As Int16
        Dim LoopCntDownload2 As Int16
        Dim LoopCntDownload3 As Int16
        Dim SendArray As Byte()
        Dim SendArrayDownloadStr As Byte()
        Dim ReadInputString As String
        Dim StartFormat As Byte()
        Dim DownLoadLength As Byte()
        Dim DownLoadFull As Byte()
        Dim DownLoadDone As Byte()
        Dim DownloadAckReturn As Byte()
        Dim ReadBuffer As Byte()
        Dim ExitFormat As Byte()
        Dim Package1K As Int16
        Dim Package1KRemainder As Int32
        Dim SendDataCnt As Int32
        Dim DownloadAckArray As Byte()
        ' With the port closed, nothing is sent and the thread ends at the final Abort.
        If (SP_COM.IsOpen) Then
            ' Each byte sent adds one to the bar, so it reaches Maximum exactly when the whole
            ' file has gone out.
            PB_Download.Invoke(Sub() PB_Download.Maximum = File_Length)
            PB_Download.Invoke(Sub() PB_Download.Minimum = 0)
            PB_Download.Invoke(Sub() PB_Download.Value = 0)
            ' These four bytes stay zero; they fill header positions 1 to 4.
            SendArrayDownloadStr = New Byte(3) {}
            LoopCntDownload = 0
            ' Only index 0 of each array is used, which is the low byte of the literal.
            StartFormat = BitConverter.GetBytes(&H55)
            ExitFormat = BitConverter.GetBytes(&HAA)
            SendArray = BitConverter.GetBytes(&H31)
            DownLoadDone = BitConverter.GetBytes(&H33)
            DownloadAckArray = BitConverter.GetBytes(&H32)
            DownloadAckReturn = BitConverter.GetBytes(&H41)
            DownLoadLength = New Byte(1) {}
            DownLoadFull = New Byte(7) {}
            ' File_Length is UInt16, so GetBytes yields exactly two bytes in machine order, low
            ' byte first on Windows.
            DownLoadLength = BitConverter.GetBytes(File_Length)

            Debug.Print("PackageInstructionArray(1)" & DownLoadLength(1))
            Debug.Print("SP_COM.BytesToRead" & SP_COM.BytesToRead)
            SP_COM.Write(SendArray, 0, 1)
            LoopCntDownload = 0
            Do While (SP_COM.BytesToRead = 0 And LoopCntDownload < (WaitCnt * 5))
                System.Threading.Thread.Sleep(50)
                LoopCntDownload += 1
            Loop
            If (LoopCntDownload < (WaitCnt * 5)) Then
                ' The content of the first reply is read only to empty the input buffer; it is not
                ' checked.
                ReadInputString = SP_COM.ReadExisting()
                LoopCntDownload = 0
                ' Header layout: 0x55, four zero bytes, length low byte, length high byte, 0xAA. A
                ' 3000-byte file (0x0BB8) puts 0xB8 at position 5 and 0x0B at position 6.
                DownLoadFull(0) = StartFormat(0)
                For LoopCntDownload2 = 1 To 4
                    DownLoadFull(LoopCntDownload2) = SendArrayDownloadStr(LoopCntDownload2 - 1)
                Next LoopCntDownload2
                DownLoadFull(5) = DownLoadLength(0)
                DownLoadFull(6) = DownLoadLength(1)
                DownLoadFull(7) = ExitFormat(0)
                ' The header goes out one byte per Write, with a 1 ms pause between bytes.
                For LoopCntDownload2 = 0 To 7
                    SP_COM.Write(DownLoadFull, LoopCntDownload2, 1)
                    System.Threading.Thread.Sleep(1)
                Next
                System.Threading.Thread.Sleep(100)
                ' The outer loop runs Package1K + 1 times and the last pass sends the remainder.
                ' With 3000 bytes, Package1K is 2, so 1024, 1024 and then 952 bytes are sent. With
                ' exactly 2048 bytes, the last pass sends nothing but still waits for an
                ' acknowledgment.
                Package1K = File_Length \ 1024
                Debug.Print("Package1K" & Package1K)
                Package1KRemainder = File_Length Mod 1024
                SendDataCnt = 0
                For LoopCntDownload2 = 0 To Package1K
                    If LoopCntDownload2 = Package1K Then
                        For LoopCntDownload = 0 To ((File_Length - (Package1K * 1024)) - 1)
                            SP_COM.Write(byteBuff, SendDataCnt + LoopCntDownload, 1)
                            ' Invoke blocks the worker until the UI thread has applied the
                            ' increment.
                            PB_Download.Invoke(Sub() PB_Download.Value += 1)
                            System.Threading.Thread.Sleep(1)
                        Next
                        SendDataCnt += (File_Length - (Package1K * 1024))
                    Else
                        For LoopCntDownload = 0 To (1023)
                            SP_COM.Write(byteBuff, SendDataCnt + LoopCntDownload, 1)
                            PB_Download.Invoke(Sub() PB_Download.Value += 1)
                            System.Threading.Thread.Sleep(1)
                        Next
                        SendDataCnt += 1024
                    End If

                    Debug.Print("j" & LoopCntDownload2 * 1024)
                    Debug.Print("SendDataCnt" & SendDataCnt)
                    LoopCntDownload3 = 0
                    Do While (SP_COM.BytesToRead = 0 And LoopCntDownload3 < WaitCnt)
                        System.Threading.Thread.Sleep(50)
                        LoopCntDownload3 += 1
                    Loop
                    If (LoopCntDownload3 < WaitCnt) Then
                        Debug.Print("SP_COM.BytesToRead" & SP_COM.BytesToRead)
                        ReadInputString = SP_COM.ReadExisting()
                        ReadBuffer = System.Text.Encoding.ASCII.GetBytes(ReadInputString)
                        ' Only the first byte of the reply is checked against 0x41; any other
                        ' first byte ends the transfer.
                        If (ReadBuffer(0) = DownloadAckReturn(0)) Then
                            Debug.Print("ReadInputString" & ReadInputString)
                        Else
                            MsgBox("下载失败" & ReadBuffer(0))
                            SP_COM.RtsEnable = False
                            SP_COM.DtrEnable = False
                            SP_COM.Close()
                            ' Clearing the gate blocks file opening until a port is chosen or
                            ' found again.
                            CorrectPortExit = False
                            th2.Abort()
                            Exit Sub
                        End If
                    Else
                        MsgBox("下载失败 等待超时")
                        SP_COM.RtsEnable = False
                        SP_COM.DtrEnable = False
                        SP_COM.Close()
                        CorrectPortExit = False
                        th2.Abort()
                        Exit Sub
                    End If
                Next LoopCntDownload2
            Else
                MsgBox("请连接设备")
                SP_COM.RtsEnable = False
                SP_COM.DtrEnable = False
                SP_COM.Close()
                CorrectPortExit = False
                th2.Abort()
                Exit Sub
            End If
            ' Reached only after every block has been acknowledged.
            SP_COM.Write(DownloadAckArray, 0, 1)
            SP_COM.RtsEnable = False
            SP_COM.DtrEnable = False
            SP_COM.Close()
            MsgBox("下载完成")
        End If
        th2.Abort()
    End Sub

    Private Sub FM_One_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Turns off the WinForms check that throws when a control is touched from a thread other
        ' than the one that created it, as the worker does with MsgBox.
        Control.CheckForIllegalCrossThreadCalls = False
        ' A one-element array keeps SubkValue non-null when the key is absent.
        SubkValue = {""}
        ValueNameCnt = 0
        ' Each value under this key is one serial port name.
        ' The key is absent while the machine has no serial port.
        kHardware = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        If kHardware Is Nothing Then Exit Sub
        ' One slot per registry value; with no values, ReDim to -1 gives an empty array.
        ReDim SubkValue(kHardware.ValueCount - 1)
        Dim ValueName As String
        For Each ValueName In kHardware.GetValueNames
            CBox_SerialPort.Items.Add(kHardware.GetValue(ValueName))
        Next
    End Sub

    Private Sub Btn_SeekDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_SeekDevice.Click
        ' Closing the key first makes the reopened one read the device map anew.
        If kHardware IsNot Nothing Then kHardware.Close()
        kHardware = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        ' Resized before CheckDevice because it writes one slot per value and the set of ports may
        ' have changed.
        If kHardware IsNot Nothing Then ReDim SubkValue(kHardware.ValueCount - 1)
        If kHardware IsNot Nothing AndAlso CheckDevice() Then
            MsgBox("找到设备")
        Else
            MsgBox("未找到设备")
            SP_COM.RtsEnable = False
            SP_COM.DtrEnable = False

        End If
    End Sub

    Private Sub CBox_SerialPort_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CBox_SerialPort.KeyDown
        ' Any key press in the combo box rebuilds the list from the registry, which picks up ports
        ' added since the form loaded.
        CBox_SerialPort.Items.Clear()
        If kHardware IsNot Nothing Then kHardware.Close()
        kHardware = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        If kHardware Is Nothing Then Exit Sub
        ReDim SubkValue(kHardware.ValueCount - 1)
        Dim ValueName As String
        For Each ValueName In kHardware.GetValueNames
            CBox_SerialPort.Items.Add(kHardware.GetValue(ValueName))
        Next
    End Sub

    ''' <summary>
    ''' Choosing a port closes the one open before, opens the chosen one with RTS and DTR raised,
    ''' and marks it usable without the handshake once it is open.
    ''' </summary>
    Private Sub CBox_SerialPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBox_SerialPort.SelectedIndexChanged
        CorrectPort = CBox_SerialPort.SelectedItem
        CorrectPortExit = True
        ' The previous port is closed first because SerialPort does not allow PortName to change
        ' while it is open.
        If SP_COM.IsOpen Then SP_COM.Close()
        SP_COM.PortName = CorrectPort
        ' Errors are skipped from here on; a port that fails to open leaves IsOpen False, so the
        ' last line clears the gate again.
        On Error Resume Next
        If SP_COM.IsOpen = False Then
            SP_COM.BaudRate = 115200
            SP_COM.DataBits = 8
            SP_COM.StopBits = IO.Ports.StopBits.One
            SP_COM.Parity = IO.Ports.Parity.None
            SP_COM.RtsEnable = True
            SP_COM.DtrEnable = True
            SP_COM.Open()
        End If
        CorrectPortExit = SP_COM.IsOpen
    End Sub
End Class
