Option Explicit On
Imports System.Windows.Forms

Module coconet
    Private WithEvents Ser As New IO.Ports.SerialPort()
    Public AppPath As String 'path to coconet.exe
    Public SectorBuffer(256) As Byte    'fixed, 256 byte sector buffer
    Public FileForCoCo As String   'full name (w/path) of file for CoCo 
    'to save/load to/from. Use each request 
    Private DrivePath(4) As String 'full name (w/path) of virtual disks (max 4)
    Private DefaultDrive As UInteger    'default virtual drive number is nothing is specified by CoCo
    Private drivenum As UInteger        'recieved drive number for sector request
    Private tracknum As UInteger        'recieved track number for sector request
    Private sectornum As UInteger       'recieved sector number for sector request
    Private sTmp As String      'continuation buffer for reading lines from data connection
    Private CRC As Integer      'crc used by CoCo to check data consistency over network
    Private CRCm As Byte        'High byte of CRC
    Private CRCl As Byte        'Low byte of CRC
    Private soff As UInteger    'seek offset when x-fering data from virtual disk
    Private sp As Integer       'fseek param for file handling
    Private lsn As UInteger     'logical sector number
    Private uDrive As Boolean   'user drive flag
    Private LineSize As Integer 'number of chars per line (CoCo requests this data)
    Private TcpPort As Integer = 23  'Default TCP port
    Private TcpSvr As Net.Sockets.Socket    'Server socket (listens for connections)
    Private TcpClt As Net.Sockets.Socket    'Client socket (host that connects)
    Private TcpMsg As Net.Sockets.Socket    'Client socket for BUSY messages
    Private RcvBuf() As Byte    'Bytes received from internet host
    Private XmtBuf() As Byte    'Bytes received from RS-232 port (from CoCo)
    Private RcvKept As Integer  'Bytes of a telnet command cut off at the end of a chunk, kept at the start of RcvBuf
    Private SerByt As Integer   'Number of bytes actually read from RS-232 port
    Private Throttle As Integer 'This number of millisecondsbetween bytes sent to
    '                            slow down talkative modems and text file transfers
    Private msg() As Byte = Text.Encoding.ASCII.GetBytes("The line is busy. Please try again later.")
    'Message to send to callers when connected to a busy host.
    Private swGuardTimer As New Timers.Timer 'timer for guard timeout
    '=============================================
    ' Hayes Compatibility Modem Statics
    '=============================================
    Private MdmErr As Integer 'current error code
    'Descriptions for the error codes
    Private MdmErrorCode() As String = {"OK", "CONNECT", "RING", "NO CARRIER", "ERROR", "", "NO DIAL TONE", "BUSY", "NO ANSWER"}
    Private MdmCmdMode As Boolean = True 'flag for cmd mode; true = cmd mode
    Private MdmCmdStr As String 'all chars typed at the '-->' prompt
    Private MdmResultCodeFormat As ModemResultCodeFormat = ModemResultCodeFormat.Numeric
    Private MdmEcho As ModemEcho = ModemEcho.EchoOff
    Private MdmResultCodes As ModemResultCodes = ModemResultCodes.Enabled
    Private MdmRingMode As ModemRingMode = ModemRingMode.SendConnect
    Private MdmHookState As ModemHookState = ModemHookState.OnHook
    Private MdmBaud As String
    Private logFile, iniFile As String
    Private keepLog As Boolean = False
    Private ver As String = "6.7.29.1"

    Public Enum ModemEcho
        EchoOff = 0
        EchoOn = 1
    End Enum
    Public Enum ModemRingMode
        SendRing = 0
        SendConnect = 1
    End Enum
    Public Enum ModemResultCodes
        Enabled = 0
        Disabled = 1
    End Enum
    Public Enum ModemHookState
        OnHook = 0
        OffHook = 1
    End Enum
    Public Enum ModemResultCodeFormat
        Numeric = 0
        Text = 1
    End Enum
    Private Const OK As Integer = 0 'Command executed
    Private Const CONNECT As Integer = 1 'Modem connection established
    Private Const RING As Integer = 2 'A ring signal has been detected
    Private Const NO_CARRIER As Integer = 3 'Loss of the data carrier
    Private Const MDM_ERROR As Integer = 4 'Invalid command or command line too long
    'the ERROR constants is a reserved Visual Basic word and cannot be used
    Private Const NO_DIAL_TONE As Integer = 6 'No dial tone detected
    Private Const BUSY As Integer = 7 ' Busy signal detected
    Private Const NO_ANSWER As Integer = 8 'Silence detected
    '=========================================================
    '  Telnet Codes
    '=========================================================
    Private Const TN_IAC As Integer = 255   'Telnet interpret as command code
    Private Const TN_DONT As Integer = 254  'Telnet don't
    Private Const TN_DO As Integer = 253    'Telnet do
    Private Const TN_WONT As Integer = 252  'Telnet won't
    Private Const TN_WILL As Integer = 251  'Telnet will
    Private Const TN_SB As Integer = 250    'Telnet subnegotiate
    Private Const TN_GA As Integer = 249    'Telnet go ahead
    Private Const TN_EL As Integer = 248    'Telnet erase line
    Private Const TN_EC As Integer = 247    'Telnet erase character
    Private Const TN_AYT As Integer = 246   'Telnet are you there
    Private Const TN_AO As Integer = 245    'Telnet abort output
    Private Const TN_IP As Integer = 244    'Telnet interrupt process
    Private Const TN_BRK As Integer = 243   'Telnet Break
    Private Const TN_DM As Integer = 242    'Telnet Data mark
    Private Const TN_NOP As Integer = 241   'Telnet No operation
    Private Const TN_SE As Integer = 240    'Telnet end of option negotiation
    Private Const TN_EOR As Integer = 239   'Telnet end of record
    Private Const TN_ABORT As Integer = 238 'Telnet Abort
    Private Const TN_SUSP As Integer = 237  'Telnet Suspend
    Private Const TO_EOF As Integer = 236   'Telnet End of file
    Private Const TN_BIN As Integer = 0     'Telnet Binary
    Private Const TN_ECHO As Integer = 1    'Telnet Echo
    Private Const TN_RECN As Integer = 2    'Telnet Recconect
    Private Const TN_SUPP As Integer = 3    'Telnet Suppress GA
    Private Const TN_APRX As Integer = 4    'Telnet Approx mess size
    Private Const TN_STAT As Integer = 5    'Telnet Status
    Private Const TN_TIM As Integer = 6     'Telnet Timing mark
    Private Const TN_REM As Integer = 7     'Telnet Remote trans
    Private Const TN_OLW As Integer = 8     'Telnet Output line width
    Private Const TN_OPS As Integer = 9     'Telnet Output page size
    Private Const TN_OCRD As Integer = 10   'Telnet Output CR disposition
    Private Const TN_OHT As Integer = 11    'Telnet Output htab stops
    Private Const TN_OHTD As Integer = 12   'Telnet Output htab disp
    Private Const TN_OFD As Integer = 13    'Telnet Output formfeed disp
    Private Const TN_OVT As Integer = 14    'Telnet Output vtab stops
    Private Const TN_OVTD As Integer = 15   'Telnet Output vtab disp
    Private Const TN_OLD As Integer = 16    'Telnet Output LF disp
    Private Const TN_EXT As Integer = 17    'Telnet Extended ascii
    Private Const TN_LOGO As Integer = 18   'Telnet Logout
    Private Const TN_BYTE As Integer = 19   'Telnet Byte mark
    Private Const TN_DATA As Integer = 20   'Telnet Data term
    Private Const TN_SUP As Integer = 21    'Telnet Supdup
    Private Const TN_SUPO As Integer = 22   'Telnet Supdup output
    Private Const TN_SNDL As Integer = 23   'Telnet Send location
    Private Const TN_TERM As Integer = 24   'Telnet Terminal
    Private Const TO_EOR As Integer = 25    'Telnet End of record
    Private Const TN_TACACS As Integer = 26 'Telnet TACACS
    Private Const TN_OM As Integer = 27     'Telnet Output mark
    Private Const TN_TLN As Integer = 28    'Telnet Term loc num
    Private Const TN_3270 As Integer = 29   'Telnet 3270 regime
    Private Const TN_X3 As Integer = 30     'Telnet X3 pad
    Private Const TN_NAWS As Integer = 31   'Telnet Window size
    Private Const TN_TS As Integer = 32     'Telnet Term speed
    Private Const TN_RFC As Integer = 33    'Telnet Remote flow cont
    Private Const TN_LINE As Integer = 34   'Telnet Linemode
    Private Const TN_XDL As Integer = 35    'Telnet X dislocations
    Private Const TN_ENVIR As Integer = 36  'Telnet Environment
    Private Const TN_AUTH As Integer = 37   'Telnet Autentication
    Private Const TN_NENVIR As Integer = 39 'Telnet New environment
    Private Const TN_EXTOP As Integer = 25  'Telnet Extended options list

    Public Sub ShellandWait(ByVal ProcessPath As String)
        Try
            Dim myProcess As New Process
            myProcess.StartInfo.FileName = ProcessPath
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            myProcess.Start()
            myProcess.WaitForExit()
            myProcess.Close()
        Catch
            MessageBox.Show("Could not start process " & ProcessPath, "Error")
        End Try
    End Sub
    Public Function HTTPGet(ByVal myURL As String)
        Dim sMyWS As String = ""
        Try
            Dim myUri As New Uri(myURL)
            Dim myWebRequest As Net.WebRequest = Net.WebRequest.Create(myUri)
            myWebRequest.Credentials = Net.CredentialCache.DefaultCredentials
            Dim myWebResponse As Net.HttpWebResponse = myWebRequest.GetResponse
            Dim ReceiveStream As IO.Stream = myWebResponse.GetResponseStream
            Dim sr As New IO.StreamReader(ReceiveStream)
            Dim sWebSiteString As String = sr.ReadToEnd
            Return sWebSiteString
        Catch
        End Try
        Return sMyWS
    End Function
    Public Sub Main(ByVal sArgs() As String)
        Dim sVal As String
        Dim sParam() As String
        Dim i As Short
        Dim BaudOK As Boolean
        Dim comPortOK As Boolean
        Dim tcpPortOK As Boolean
        Dim dataBitsOK As Boolean
        Dim stopOK As Boolean
        Dim kvp As String
        Dim strHdr As String = "COCONET SERVER 1.28 BETA - WWW.MODEMSERVER.EXAMPLE"
        Console.Title = strHdr
        Console.BackgroundColor = ConsoleColor.DarkGreen
        Console.ForegroundColor = ConsoleColor.White
        Console.SetWindowSize(Console.WindowWidth, Console.LargestWindowHeight - 5)
        Console.Clear()
        Console.WriteLine(vbCrLf + strHdr)
        Console.WriteLine("Based on Internet Modem Emulator v" + ver + " by Jordan Miles" + vbCrLf)
        Console.WriteLine("Try lowering your COM port's buffers " + _
        "to help correct any problems." + vbCrLf)
        uDrive = False
        BaudOK = False
        tcpPortOK = False
        comPortOK = False
        dataBitsOK = False
        stopOK = False
        AppPath = My.Application.Info.DirectoryPath
        If Not AppPath.EndsWith("\") Then
            AppPath += "\"
        End If
        Ser.ReceivedBytesThreshold = 1
        'If serial port has this many bytes in buffer,
        '  trigger a receive event

        'now read coconet.ini to acquire the prefered default values
        iniFile = AppPath & "coconet.ini"
        logFile = AppPath & "coconet.log"
        Console.WriteLine("Reading " + iniFile + vbCrLf)


        Dim sr As IO.StreamReader = New IO.StreamReader(iniFile)
        While sr.Peek > 0
            Dim strBuf As String = sr.ReadLine
            sParam = Split(strBuf, "=")
            Select Case sParam(0).ToUpper
                Case "DRIVEPAK"
                    uDrive = CBool(sParam(1))
                Case "TCPPORT"
                    TcpPort = CInt(sParam(1))
                Case "COMPORT"
                    Ser.PortName = "COM" & Trim(sParam(1))
                Case "BAUD"
                    Ser.BaudRate = CInt(sParam(1))
                    MdmBaud = Trim(sParam(1))
                Case "DATABITS"
                    Ser.DataBits = CInt(sParam(1))
                Case "PARITY"
                    If (sParam(1) = "None") Then Ser.Parity = IO.Ports.Parity.None
                    If (sParam(1) = "Odd") Then Ser.Parity = IO.Ports.Parity.Odd
                    If (sParam(1) = "Even") Then Ser.Parity = IO.Ports.Parity.Even
                    If (sParam(1) = "Mark") Then Ser.Parity = IO.Ports.Parity.Mark
                    If (sParam(1) = "Space") Then Ser.Parity = IO.Ports.Parity.Space
                Case "STOPBUTS", "STOPBITS"
                    If sParam(1) = 1 Then Ser.StopBits = IO.Ports.StopBits.One
                    If sParam(1) = 1.5 Then Ser.StopBits = IO.Ports.StopBits.OnePointFive
                    If sParam(1) = 2 Then Ser.StopBits = IO.Ports.StopBits.Two
                Case "HANDSHAKE"
                    If (sParam(1) = "None") Then Ser.Handshake = IO.Ports.Handshake.None
                    If (sParam(1) = "RTS") Then Ser.Handshake = IO.Ports.Handshake.RequestToSend
                    If (sParam(1) = "RTS/XonXoff") Then Ser.Handshake = IO.Ports.Handshake.RequestToSendXOnXOff
                    If (sParam(1) = "XonXoff") Then Ser.Handshake = IO.Ports.Handshake.XOnXOff
                Case "RVCBUF", "RCVBUF"
                    Ser.WriteBufferSize = (CInt(sParam(1)))
                    ReDim RcvBuf(CInt(sParam(1)))
                Case "XMTBUF"
                    Ser.ReadBufferSize = (CInt(sParam(1)))
                    ReDim XmtBuf(CInt(sParam(1)))
                Case "KEEPLOG"
                    keepLog = CBool(sParam(1))
                Case "BBSNAME"
                    msg = Text.Encoding.ASCII.GetBytes(sParam(1) + " is currently in use." + vbCrLf + vbCrLf + "Please try again soon!" + vbCrLf + vbCrLf + "While you're waiting...give The Sample BBS a call..." + vbCrLf + "telnet://sample-bbs.example:9999")
                Case "THROTTLE"
                    Throttle = CInt(sParam(1))
                Case "LINESIZE"
                    LineSize = CInt(sParam(1))
                Case "DRIVE0"
                    MountDisk(0, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
                Case "DRIVE1"
                    MountDisk(1, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
                Case "DRIVE2"
                    MountDisk(2, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
                Case "DRIVE3"
                    MountDisk(3, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
            End Select
        End While
        sr.Close()

        If sArgs.Length = 0 Then
            Console.WriteLine("Use BAUD=##### COMPORT=## STOPBITS=# TCPPORT=#### PARITY=### DRIVE#=filename DATABITS=#")
        Else
            For i = 0 To sArgs.Length - 1
                sParam = Split(sArgs(i), "=")
                kvp = sParam(0).ToUpper
                Select Case kvp
                    Case "DRIVEPAK"
                        uDrive = CBool(sParam(1))
                    Case "TCPPORT"
                        TcpPort = CInt(sParam(1))
                        tcpPortOK = True
                    Case "COMPORT"
                        Ser.PortName = "COM" & Trim(sParam(1))
                        comPortOK = True
                    Case "BAUD"
                        Ser.BaudRate = CInt(sParam(1))
                        MdmBaud = Trim(sParam(1))
                        BaudOK = True
                    Case "DATABITS"
                        Ser.DataBits = CInt(sParam(1))
                        dataBitsOK = True
                    Case "PARITY"
                        If (sParam(1) = "None") Then Ser.Parity = IO.Ports.Parity.None
                        If (sParam(1) = "Odd") Then Ser.Parity = IO.Ports.Parity.Odd
                        If (sParam(1) = "Even") Then Ser.Parity = IO.Ports.Parity.Even
                        If (sParam(1) = "Mark") Then Ser.Parity = IO.Ports.Parity.Mark
                        If (sParam(1) = "Space") Then Ser.Parity = IO.Ports.Parity.Space
                    Case "STOPBITS"
                        If sParam(1) = 1 Then Ser.StopBits = IO.Ports.StopBits.One
                        If sParam(1) = 1.5 Then Ser.StopBits = IO.Ports.StopBits.OnePointFive
                        If sParam(1) = 2 Then Ser.StopBits = IO.Ports.StopBits.Two
                        stopOK = True
                    Case "HANDSHAKE"
                        If (sParam(1) = "None") Then Ser.Handshake = IO.Ports.Handshake.None
                        If (sParam(1) = "RTS") Then Ser.Handshake = IO.Ports.Handshake.RequestToSend
                        If (sParam(1) = "RTS/XonXoff") Then Ser.Handshake = IO.Ports.Handshake.RequestToSendXOnXOff
                        If (sParam(1) = "XonXoff") Then Ser.Handshake = IO.Ports.Handshake.XOnXOff
                    Case "RCVBUF"
                        Ser.WriteBufferSize = CInt(sParam(1))
                        ReDim RcvBuf(CInt(sParam(1)))
                    Case "XMTBUF"
                        Ser.ReadBufferSize = CInt(sParam(1))
                        ReDim XmtBuf(CInt(sParam(1)))
                    Case "KEEPLOG"
                        keepLog = CBool(sParam(1))
                    Case "BSSNAME", "BBSNAME"
                        msg = Text.Encoding.ASCII.GetBytes(sParam(1) + " is currently in use." + vbCrLf + vbCrLf + "Please try again soon!" + vbCrLf + vbCrLf + "While you're waiting...give The Sample BBS a call..." + vbCrLf + "telnet://sample-bbs.example:9999")
                    Case "THROTTLE"
                        Throttle = CInt(sParam(1))
                    Case "LINESIZE"
                        LineSize = CInt(sParam(1))
                    Case "DRIVE0"
                        MountDisk(0, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
                    Case "DRIVE1"
                        MountDisk(1, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
                    Case "DRIVE2"
                        MountDisk(2, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
                    Case "DRIVE3"
                        MountDisk(3, sParam(1).Replace("$", My.Application.Info.DirectoryPath), False)
                End Select
            Next i
        End If
        If Not tcpPortOK Then
            Console.Write("TCP Port (" & TcpPort & ")= ")
            sVal = Console.ReadLine()
            If sVal.Length <> 0 Then TcpPort = CInt(sVal)
        End If
        If Not comPortOK Then
            Console.Write("COM Port (" & Ser.PortName & ")= ")
            sVal = Console.ReadLine()
            If sVal.Length <> 0 Then
                If Not sVal.StartsWith("COM") Then sVal = "COM" & sVal
                Ser.PortName = sVal
            End If
        End If
        If Not BaudOK Then
            Console.Write("Baud Rate (" & Ser.BaudRate & ")= ")
            sVal = Console.ReadLine()
            If sVal.Length <> 0 Then
                Ser.BaudRate = CInt(Val(sVal))
            End If
        End If
        If Not stopOK Then
            Console.Write("CoCoNet-SIO uses 2 stop bits" & vbCrLf)
            Console.Write("CoCoNet-6551 uses 1 stop bit" & vbCrLf)
            Console.Write("Stop Bits (" & CInt(Ser.StopBits) & ")= ")
            sVal = Console.ReadLine()
            If sVal.Length <> 0 Then
                Ser.StopBits = If(Val(sVal) = 1.5, IO.Ports.StopBits.OnePointFive, CInt(Val(sVal)))
            End If
        End If
        Console.WriteLine("")
        WriteStatus("Opening " & Ser.PortName & "," & _
        Ser.BaudRate & "," & Ser.DataBits & "," & _
        (Ser.Parity).ToString & "," & CInt(Ser.StopBits) & "," & _
        (Ser.Handshake).ToString)
        Try
            Ser.Open()
            Ser.DtrEnable = True
            Ser.RtsEnable = True
        Catch ex As Exception
            WriteStatus(ex.Message)
            WriteStatus("Failed!")
            Console.WriteLine("Press ENTER to exit.")
            Console.ReadLine()
            Exit Sub
        End Try
        StartTCPServer()
        'Create hang up timer Setup and Enable (but stop) the Timer
        AddHandler swGuardTimer.Elapsed, AddressOf swGuardTimerFired
        swGuardTimer.Interval = 1000
        swGuardTimer.Enabled = True
        swGuardTimer.Stop()
        Application.Run()

    End Sub
    Private Function HexBytetoString(ByRef b As Byte) As String
        Return Right("0" & Hex(b), 2)
    End Function

    Private Sub StartTCPServer()
        Dim ipA As Net.IPAddress = Net.IPAddress.Parse("0.0.0.0")
        Dim localEndPoint As Net.IPEndPoint = New Net.IPEndPoint(ipA, TcpPort)
        TcpSvr = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, _
                                            Net.Sockets.SocketType.Stream, _
                                            Net.Sockets.ProtocolType.Tcp)
        TcpSvr.Bind(localEndPoint)
        TcpSvr.Listen(2) 'say, 2 clients are allowed to connect
        TcpSvr.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), TcpSvr)
        WriteStatus("Listening for calls on TCP Port " & TcpPort)
    End Sub
    Private Sub AcceptCallback(ByVal ar As System.IAsyncResult)
        If System.Threading.Thread.CurrentThread.Name Is Nothing Then System.Threading.Thread.CurrentThread.Name = "AcceptCallback"
        If TcpClt Is Nothing And MdmHookState = ModemHookState.OnHook Then
            TcpClt = TcpSvr.EndAccept(ar)
            WriteStatus("Connected to " & TcpClt.RemoteEndPoint.ToString)
            TcpClt.BeginReceive(RcvBuf, 0, RcvBuf.Length, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), RcvBuf)
            MdmCmdMode = False 'we host connected
            MdmHookState = ModemHookState.OffHook
            ModemError(CONNECT)
        Else
            'We already have a connection
            TcpMsg = TcpSvr.EndAccept(ar)
            TcpMsg.Send(msg)
            WriteStatus("Sent busy message to " & TcpMsg.RemoteEndPoint.ToString)
            TcpMsg.Shutdown(Net.Sockets.SocketShutdown.Both)
            TcpMsg.Close()
            TcpMsg = Nothing
        End If
        TcpSvr.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), TcpSvr)
        WriteStatus("Listening for calls on TCP Port " & TcpPort)
    End Sub

    Private Sub ReceiveCallback(ByVal ar As System.IAsyncResult)
        If System.Threading.Thread.CurrentThread.Name Is Nothing Then System.Threading.Thread.CurrentThread.Name = "ReceiveCallback"

        Dim recvByt As Integer
        RcvBuf = CType(ar.AsyncState, Byte())
        Try
            recvByt = TcpClt.EndReceive(ar)
        Catch ex As Net.Sockets.SocketException When ex.SocketErrorCode = Net.Sockets.SocketError.ConnectionReset
            recvByt = 0 'the host reset the connection: hang up as on a close
        Catch
            Exit Sub 'might occur if another site tries to connect why
        End Try                     '(busy signal) we do not already have a connection
        If recvByt = 0 Then
            Ser.DtrEnable = False
            Ser.RtsEnable = False
            HangUp(False)
            MdmHookState = ModemHookState.OnHook
            Ser.DtrEnable = True
            Ser.RtsEnable = True
            ModemError(NO_CARRIER)
            Exit Sub
        Else
            If Not MdmCmdMode Then
                ProcessIncoming(RcvKept + recvByt)
            End If
        End If
        TcpClt.BeginReceive(RcvBuf, RcvKept, RcvBuf.Length - RcvKept, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), RcvBuf)
    End Sub
    Public Sub ProcessIncoming(ByVal numbytes As Integer)
        RcvKept = 0
        For zz As Integer = 0 To numbytes - 1
            Select Case RcvBuf(zz)
                Case TN_IAC 'process inhibition command
                    'a command cut off at the end of the chunk is kept at the start of RcvBuf, for the next chunk to finish
                    If zz + 2 >= numbytes OrElse (RcvBuf(zz + 1) = TN_SB AndAlso Array.IndexOf(RcvBuf, CByte(TN_SE), zz + 2, numbytes - zz - 2) < 0) Then
                        RcvKept = numbytes - zz
                        Array.Copy(RcvBuf, zz, RcvBuf, 0, RcvKept)
                        Exit For
                    End If
                    Dim byt(2) As Byte
                    byt(0) = TN_IAC
                    zz += 1
                    Select Case RcvBuf(zz)
                        Case TN_SB
                            WriteStatus("TN_SB Received! Subnegotiate Incomplete.")
                            Do
                                zz += 1
                            Loop Until RcvBuf(zz) = TN_SE Or zz = numbytes - 1
                        Case TN_DO
                            zz += 1
                            Select Case RcvBuf(zz)
                                Case TN_NAWS
                                    byt(1) = TN_WILL
                                    byt(2) = RcvBuf(zz)
                                    SendBytesToHost(byt)
                                    SetLineSize()
                                Case Else
                                    byt(1) = TN_WONT
                                    byt(2) = RcvBuf(zz)
                                    SendBytesToHost(byt)
                            End Select
                        Case TN_DONT
                            byt(1) = TN_WONT
                            zz += 1
                            byt(2) = RcvBuf(zz)
                            SendBytesToHost(byt)
                        Case TN_WILL
                            byt(1) = TN_DONT
                            zz += 1
                            byt(2) = RcvBuf(zz)
                            SendBytesToHost(byt)
                        Case TN_WONT
                            byt(1) = TN_DONT
                            zz += 1
                            byt(2) = RcvBuf(zz)
                            SendBytesToHost(byt)
                    End Select
                Case Else
                    Try
                        'Slow modem down so it can keep up with TCP/IP lag
                        System.Threading.Thread.Sleep(Throttle)
                        Ser.Write(RcvBuf, zz, 1)
                    Catch ex As Exception
                        WriteStatus("----------------------------")
                        WriteStatus("Routine: ReceiveCallBack")
                        WriteStatus("Exception: " & ex.Message)
                        WriteStatus("Chat Msg: " & Chr(RcvBuf(zz)))
                    End Try
            End Select

        Next zz
    End Sub
    Private Sub SetLineSize()
        'Called to setup the line width (number of data bytes per line)
        Dim byTelnetCmds() As Byte = {TN_IAC, TN_SB, TN_NAWS, _
                (LineSize \ 256), (LineSize Mod 256), 0, TN_TERM, _
                TN_IAC, TN_SE}
        SendBytesToHost(byTelnetCmds)
    End Sub
    Private Sub SendBytesToHost(ByVal byt() As Byte)
        TcpClt.Send(byt, byt.Length, Net.Sockets.SocketFlags.None)
    End Sub
    Private Sub HangUp(ByVal local As Boolean)
        MdmErr = OK
        If TcpClt IsNot Nothing Then
            Try
                TcpClt.Shutdown(Net.Sockets.SocketShutdown.Both)
                TcpClt.Close()
                TcpClt = Nothing
                MdmErr = NO_CARRIER
                If local Then
                    WriteStatus("Locally initiated disconnect")
                Else
                    WriteStatus("Remote initiated disconnect")
                End If
            Catch ex As Exception
                TcpClt.Close()
                TcpClt = Nothing
                WriteStatus("Locally initiated disconnect, already offline")
            End Try
        Else
            WriteStatus("Locally initiated disconnect, already offline")
        End If
        RcvKept = 0
        MdmCmdMode = True 'data carrier lost hence cmd mode
    End Sub
    'status writer
    Private Sub WriteStatus(ByVal msg As String)
        msg = Date.Now.ToShortDateString & " " & _
            Date.Now.ToLongTimeString & " - " & msg
        Console.WriteLine(msg)
        If keepLog Then
            Dim sw As New IO.StreamWriter(logFile, True)
            sw.WriteLine(msg)
            sw.Close()
        End If
    End Sub
    'Code for Serial Events
    Private Sub SerClosedEvent(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles Ser.ErrorReceived
        WriteStatus("SerClosedEvent error ")
    End Sub
    Private Sub SerRcvEvent(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles Ser.DataReceived
        SerByt = Ser.BytesToRead
        Ser.Read(XmtBuf, 0, SerByt)
        Dim rcvStr As String = Text.Encoding.ASCII.GetString(XmtBuf, 0, SerByt)
        Console.Write(rcvStr)
        If InStr(rcvStr, "+++") Then swGuardTimer.Start() Else swGuardTimer.Stop() 'data within the guard time: no escape
        If MdmCmdMode Then
            ProcessMdmCmd(rcvStr)
        Else
            If Not TcpClt Is Nothing Then
                Try
                    TcpClt.Send(XmtBuf, SerByt, Net.Sockets.SocketFlags.None)
                Catch
                End Try
            End If
        End If

    End Sub

    Private Sub ProcessMdmCmd(ByVal CmdStr As String)
        MdmErr = OK 'assume it's okay
        MdmCmdStr += CmdStr
        If MdmEcho = ModemEcho.EchoOn Then Ser.Write(CmdStr) 'echo'em back if required
        If Right(MdmCmdStr, 1) <> vbCr Then Exit Sub 'wait for a full AT*
        'option to return to service directly from coconet server
        If MdmCmdStr.Equals(vbCr) Then
            MdmCmdStr = ""
            Exit Sub
        End If
        MdmCmdStr = MdmCmdStr.Trim(Chr(13))
        'handle command sets beginning with '!' (example: !STATUS)
        If MdmCmdStr.StartsWith("!") Then 'it's a command
            CoCoNetSpaceDelimited(MdmCmdStr)
            MdmCmdStr = ""
            Exit Sub
        End If
        'handle command sets beginning with '@' (example: @DRIVE::0::file.dsk)
        If MdmCmdStr.StartsWith("@") Then 'it's a command
            CoCoNetColonDelimited(MdmCmdStr)
            MdmCmdStr = ""
            Exit Sub
        End If
        'handle commands to mount disk images bypassing '@'-symbol
        If MdmCmdStr.StartsWith("DRIVE") Then
            MdmCmdStr = "@" & MdmCmdStr
            CoCoNetColonDelimited(MdmCmdStr)
            MdmCmdStr = ""
            Exit Sub
        End If
        MdmCmdStr = MdmCmdStr.Replace("+", "")
        'now, above filtration does not affect standard AT command set
        'in following if clauses which take into account the '+' accordingly
        'this is taken cared of by the following statement
        MdmCmdStr = MdmCmdStr.Trim(Chr(13))
        ' data received is totally unknown to this server
        ' hence, discarding it to 
        ' prevent AT*garbage-commmand...* catastrophe
        If Not MdmCmdStr.StartsWith("AT") Then
            'Potentials: incorrect/missing AT command
            'catch: trailing CR character discarded,
            '       but I doubt it adds any complexity to code
            MdmCmdStr = ""
            ModemError(MDM_ERROR)
            Exit Sub
        End If
        If MdmCmdStr = "AT" Then
            MdmCmdStr = ""
            ModemError(OK)
            Exit Sub
        End If
        If InStr(MdmCmdStr, "ATD ") Or InStr(MdmCmdStr, "ATDT ") Then
            ' not raw CoCoNet-commands, just standard AT ones(pg.22)
            ' Go and dial out, leave the mess handling to sub itself
            GoDialOut(MdmCmdStr)
            MdmCmdStr = ""
            Exit Sub
        End If

        If InStr(MdmCmdStr, "ATI") Then
            Ser.Write("Internet Modem Emulator v" + ver + " by Jordan Miles" + vbCr)
            Ser.Write("with CoCoNet v1.00 by Casey Reed" + vbCr)
            MdmErr = OK
            MdmCmdStr = ""
        End If

        If InStr(MdmCmdStr, "AT&V") Then
            Ser.Write("This will be our &V display page." + vbCr)
            MdmErr = OK
            MdmCmdStr = ""
        End If

        'handle resets
        If InStr(MdmCmdStr, "ATZ") Then
            HangUp(True)
            MdmCmdMode = True
            MdmHookState = ModemHookState.OnHook
            MdmCmdStr = ""
        End If


        'Handle following variable switches
        Dim strTmp As String
        'Echo off/on
        If InStr(MdmCmdStr, "E") Then
            strTmp = Mid(MdmCmdStr, InStr(MdmCmdStr, "E") + 1, 1)
            If Val(strTmp) > 1 Then
                'invlaid choice, return error
                MdmErr = MDM_ERROR
            Else
                ' choice is 0 / 1 so, switch accordingly
                MdmEcho = Val(strTmp)
            End If
            MdmCmdStr = ""
        End If

        'GoOffHook
        If InStr(MdmCmdStr, "H") Then
            strTmp = Mid(MdmCmdStr, InStr(MdmCmdStr, "H") + 1, 1)
            If Val(strTmp) > 1 Then
                MdmErr = MDM_ERROR
            Else
                MdmHookState = Val(strTmp)
                HangUp(True)

            End If
            MdmCmdStr = ""
        End If

        'Set result codes on/off (quiet) switch
        If InStr(MdmCmdStr, "Q") Then
            strTmp = Mid(MdmCmdStr, InStr(MdmCmdStr, "Q") + 1, 1)
            If Val(strTmp) > 1 Then
                MdmErr = MDM_ERROR
            Else
                MdmResultCodes = Val(strTmp)
            End If
            MdmCmdStr = ""
        End If

        'Set automatic ring answer switch
        If InStr(MdmCmdStr, "S0") Then
            strTmp = Mid(MdmCmdStr, InStr(MdmCmdStr, "S0=") + 3, 1)
            If Val(strTmp) > 1 Then
                MdmErr = MDM_ERROR
            Else
                MdmRingMode = Val(strTmp)
            End If
            MdmCmdStr = ""
        End If
        'Set Result code format switch
        If InStr(MdmCmdStr, "V") Then
            strTmp = Mid(MdmCmdStr, InStr(MdmCmdStr, "V") + 1, 1)
            If Val(strTmp) > 1 Then
                MdmErr = MDM_ERROR
            Else
                MdmResultCodeFormat = Val(strTmp)
            End If
            MdmCmdStr = ""
        End If

        ModemError(MdmErr)

    End Sub
    Private Sub ModemError(ByVal code As Integer)
        If MdmResultCodes = ModemResultCodes.Enabled Then
            If MdmResultCodeFormat = ModemResultCodeFormat.Text Then
                Ser.Write(vbCr & MdmErrorCode(code))
                If code = CONNECT Then Ser.Write(" " & MdmBaud)
                Ser.Write(vbCr)
            Else
                Ser.Write(vbCr & code & vbCr)
            End If
        End If
    End Sub
    Private Sub GoDialOut(ByVal cmd As String)
        'remove extraneous stuff
        cmd = cmd.Replace("ATDT ", "").Trim
        cmd = cmd.Replace("ATD ", "").Trim
        cmd = cmd.Trim(Chr(13))
        'the following replace is for emulated ports like 2000-2055 in format
        '                                               hostaddress:port#
        '                                               or
        '                                               hostaddress,port#
        'following if-block handles the condition when no port number is specified
        Dim dialHost As String, port As Integer ' host/port we dial
        cmd = cmd.Replace(",", ":")
        cmd = cmd.Replace(" ", ":")
        If cmd.Contains(":") Then
            port = Val(Mid(cmd, InStr(cmd, ":") + 1))
            cmd = cmd.Remove(cmd.IndexOf(":"))
        Else
            port = 23
        End If
        'handle CoCoNet's AT commands to accept host in IP address form
        Dim allDigits As Boolean = True
        Dim chkValidIpCharPtr As Integer
        'START: determine whether hostname/ip address is given or not?
        If cmd.Contains(".") Then GoTo SkipIPformatting
        If Not cmd.Length = 12 Then GoTo SkipIPformatting

        chkValidIpCharPtr = 1
        Do While chkValidIpCharPtr <= 12
            If Not (Mid(cmd, chkValidIpCharPtr, 1) >= "0" And Mid(cmd, chkValidIpCharPtr, 1) <= "9") Then
                ' invalid character in incoming data was found
                allDigits = False
                Exit Do
            End If
            chkValidIpCharPtr += 1
        Loop
        'check if above loop was terminated not by above break statement but by Do while loop condition

        'STOP  : showing host's ip address is given instead of hostname
        If allDigits Then
            cmd = cmd.Insert(9, ".")
            cmd = cmd.Insert(6, ".")
            cmd = cmd.Insert(3, ".")
        End If
SkipIPformatting: 'label
        'END: now host's ip address is in following format
        '     nnn.nnn.nnn.nnn
        '   or the original hostname before this if statement
        'this leads the code to work for both the forms of host's address
        Dim hostIP As System.Net.IPAddress
        Try
            '///////////////////////////////////////////////////////////////////////////
            'attempt to make a DNS name/IP address resovle to cross check that host exists
            hostIP = System.Net.Dns.GetHostEntry(cmd).AddressList(0)
            'resolved DNS address is this hostIP
            'try to get hostname to show
            'this is the first step before making a normal socket connecttion
            Try
                dialHost = System.Net.Dns.GetHostEntry(hostIP).HostName
            Catch
                'could not resolve host name reversely from given ip address, you have got another fault
                dialHost = cmd
            End Try
            WriteStatus("Dialing: " + dialHost + " (" + hostIP.ToString + ") on port " + port.ToString)
        Catch sx As Net.Sockets.SocketException
            WriteStatus("Error dialing " + cmd + ":" + port.ToString)
            WriteStatus("Error message:" + sx.Message)
            ModemError(NO_DIAL_TONE)
            Exit Sub
        End Try
        MdmCmdMode = False
        'code should undergo some if statements to direct relevance of path
        '(one of the following)
        'NO CARRIER - dial tone but no connection (network unreachable)
        'NO DIAL TONE - no network connection (pull out cable)
        'BUSY  - far end site not listening on specified port

        'DNS lookup / socket make attempt / path failure
        'check all other error codes of ModemErrorCode array
        Dim lClientEndPoint As New Net.IPEndPoint(hostIP, port)
        Try
            TcpClt = New Net.Sockets.Socket(hostIP.AddressFamily, _
                                                                    Net.Sockets.SocketType.Stream, _
                                                                    Net.Sockets.ProtocolType.Tcp)
            TcpClt.BeginConnect(lClientEndPoint, New AsyncCallback(AddressOf DialOutConnected), TcpClt)
        Catch snx As Net.Sockets.SocketException
            ModemError(NO_DIAL_TONE)
            WriteStatus(snx.Message)
        End Try
    End Sub
    Private Sub DialOutConnected(ByVal ar As System.IAsyncResult)
        If ar.AsyncState IsNot TcpClt Then Exit Sub 'hung up before the call was answered
        Try
            TcpClt.EndConnect(ar)
        Catch ex As Net.Sockets.SocketException
            WriteStatus(ex.Message)
            TcpClt.Close()
            TcpClt = Nothing
            MdmCmdMode = True
            ModemError(NO_ANSWER)
            Exit Sub
        End Try

        WriteStatus("Connection established.")
        ModemError(CONNECT)
        TcpClt.BeginReceive(RcvBuf, 0, RcvBuf.Length, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), RcvBuf)
    End Sub

    Private Sub swGuardTimerFired(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        swGuardTimer.Stop()
        If Ser.BytesToRead < 1 Then
            MdmCmdMode = True
            ModemError(OK)
        Else
            MdmCmdMode = False
            If Not TcpClt Is Nothing Then
                TcpClt.Send(XmtBuf, SerByt, Net.Sockets.SocketFlags.None)
            End If
        End If
    End Sub
    Private Sub MountDisk(ByVal drivenum As Integer, ByVal dskpath As String, ByVal ErrorReport As Boolean)
        Dim Reply As Boolean = False
        'this helper sub mounts disks
        dskpath = dskpath.Replace(Chr(34), " ")
        dskpath = dskpath.Trim()
        If dskpath.ToLower.StartsWith("http://") Then
            ' file is to be read from internet client
            Dim tmpDriveFile As String = System.IO.Path.GetTempFileName
            SaveHTTPFile(dskpath, tmpDriveFile)
            If System.IO.File.Exists(tmpDriveFile) Then
                DrivePath(drivenum) = tmpDriveFile
                Reply = True
                WriteStatus("Mounted internet-hosted virtual disk: " & tmpDriveFile)
            Else
                WriteStatus("File doesn't exist: " & dskpath)
            End If
        ElseIf dskpath.ToLower.StartsWith("ftp://") Then
            Dim tmpDriveFile As String = System.IO.Path.GetTempFileName
            SaveFTPFile(dskpath, tmpDriveFile)
            If System.IO.File.Exists(tmpDriveFile) Then
                DrivePath(drivenum) = tmpDriveFile
                Reply = True
                WriteStatus("Mounted internet-hosted virtual disk: " & tmpDriveFile)
            Else
                WriteStatus("File doesn't exist: " & dskpath)
            End If
        Else ' file is to be read from the local hard disk (coconetserver files only)
            If Not dskpath.Contains(":\") Then
                dskpath = AppPath + dskpath
            End If
            If System.IO.File.Exists(dskpath) Then
                DrivePath(drivenum) = dskpath
                WriteStatus("Mounted PC-hosted virtual disk: " + dskpath)
                Reply = True
            Else
                WriteStatus("File doesn't exist: " & dskpath)
            End If
        End If
        If Ser.IsOpen Then
            If ErrorReport Then
                If Reply = True Then
                    Ser.Write("0")
                Else
                    Ser.Write("E")
                End If
            End If
        End If
    End Sub
    Private Sub CoCoNetColonDelimited(ByVal sCmd As String)
        WriteStatus(sCmd)
        Dim iPtr As Integer
        Dim sArray() As String = Split(sCmd, "::")
        iPtr = -1
        For i As Integer = 0 To sArray.Length - 1
            If sArray(i) <> "" Then
                iPtr += 1
                sArray(iPtr) = sArray(i)
            End If
        Next i
        ReDim Preserve sArray(iPtr)

        Select Case sArray(0)
            Case "@DRIVE"
                Try
                    Dim drivenum As Double = Val(sArray(1))
                    Dim dskpath As String = sArray(2)
                    MountDisk(drivenum, dskpath, True)
                Catch ex As Exception
                    Ser.Write("E") 'no such drive, or no path
                End Try
            Case "@OPENFILE"
                'alphanumerically tokenise standard virtual file
                Dim sizeBytes() As Byte = {0, 0, 0, 0}
                'file format to transfer file size in bytes - simply an unsigned long
                Try
                    Dim filePath As String = sArray(1)
                    Dim tempFile As String
                    filePath = filePath.Replace(Chr(34), " ")
                    filePath = filePath.Trim()
                    If filePath.ToLower.StartsWith("http://") Then
                        tempFile = System.IO.Path.GetTempFileName
                        SaveHTTPFile(filePath, tempFile)
                    ElseIf filePath.ToLower.StartsWith("ftp://") Then
                        tempFile = System.IO.Path.GetTempFileName
                        SaveFTPFile(filePath, tempFile)
                    Else
                        tempFile = filePath
                    End If
                    FileForCoCo = tempFile
                    Dim fi As New System.IO.FileInfo(tempFile)
                    If System.IO.File.Exists(tempFile) Then
                        Dim fileSize As UInt32 = fi.Length
                        sizeBytes = System.BitConverter.GetBytes(fileSize)
                    End If
                Catch ex As Exception
                    'no file named: it has no bytes
                End Try
                For byI As Integer = 3 To 0 Step -1
                    Ser.Write(CStr(sizeBytes(byI)))
                Next
            Case "@SAVER"
                Try
                    Console.WriteLine(sArray)
                    Dim drivenum As Integer = CInt(Val(sArray(1)))
                    If drivenum > 3 Or drivenum < 0 Then
                        Ser.Write("E")
                        Exit Sub
                    End If
                    Dim sourceFile As String = sArray(2)
                    Console.WriteLine(sourceFile)
                    'Source File might have path specified, which is O.K. For the source file
                    'But will NOT have been a URL or FTP address so no need to check for this

                    sourceFile = sourceFile.Replace(Chr(34), " ")
                    sourceFile = sourceFile.Trim()
                    Dim trgFile As String = sArray(3)
                    trgFile = trgFile.Replace(Chr(34), " ")
                    trgFile = trgFile.Trim()

                    'Target file must not have drive and path, just filename with extension
                    If trgFile.Length < 2 Or trgFile.Length > 12 Or trgFile.Contains(".") = False _
                        Or trgFile.IndexOfAny(New Char() {"\"c, "/"c, ":"c}) >= 0 Or trgFile.StartsWith("-") Then
                        Ser.Write("E")
                        Exit Sub
                    End If
                    Dim ftype As String = sArray(4)
                    ftype = ftype.Replace(Chr(34), " ")
                    ftype = ftype.Trim()
                    Dim ascii As String = " --ftype=binary --ascii=binary"
                    Select Case ftype
                        Case "M"
                            ascii = " --ftype=binary --ascii=binary"
                        Case "B"
                            ascii = " --ftype=basic --ascii=binary"
                        Case "L"
                            ascii = " --ftype=basic --ascii=ascii --filter=ascii"
                        Case "D"
                            ascii = " --ftype=data --ascii=binary"
                        Case "A"
                            ascii = " --ftype=data --ascii=ascii --filter=ascii"
                    End Select

                    ' file is to be read from http source provided, to be saved into virtual disk image
                    Dim tempFileA As String = System.IO.Path.GetTempFileName

                    If sourceFile.ToLower.StartsWith("http://") Then
                        ' file is to be read from http source provided, to be saved into virtual disk image
                        SaveHTTPFile(sourceFile, tempFileA)
                        sourceFile = tempFileA
                    ElseIf sourceFile.ToLower.StartsWith("ftp://") Then
                        ' file is to be read from ftp site, to be saved into virtual disk image
                        SaveFTPFile(sourceFile, tempFileA)
                        sourceFile = tempFileA
                    End If
                    ' because the file is to be saved to the local virtual disk image
                    ' the sourcefile has to be an actual file on the local machine
                    If System.IO.File.Exists(sourceFile) Then
                        ' delete the filename from the disk image if it already exists
                        sCmd = Chr(34) & AppPath & "imgtool.exe" & Chr(34) & " del coco_jvc_rsdos " & Chr(34) & DrivePath(drivenum) & Chr(34) & " " & Chr(34) & trgFile & Chr(34)
                        Console.WriteLine(sCmd)
                        Shell(sCmd, AppWinStyle.Hide, True)
                        ' put the file onto the disk image
                        sCmd = Chr(34) & AppPath & "imgtool.exe" & Chr(34) & " put coco_jvc_rsdos " & Chr(34) & DrivePath(drivenum) & Chr(34) & " " & Chr(34) & sourceFile & Chr(34) & " " & Chr(34) & trgFile & Chr(34) & ascii
                        Shell(sCmd, AppWinStyle.Hide, True)
                        Ser.Write("0")
                    Else
                        Ser.Write("E")
                    End If
                    'File does not exist
                Catch ex As Exception
                    Ser.Write("E")
                End Try
        End Select
    End Sub
    Private Sub SaveHTTPFile(ByVal url As String, ByVal SaveFile As String)
        'This function writes the requested file from the web for later reading by coco
        Dim myresponse As System.Net.HttpWebResponse = Nothing
        Dim br As IO.BinaryWriter = Nothing
        Try
            Dim myrequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(url)
            myresponse = myrequest.GetResponse()
            Dim nrecvd As Integer
            Dim responsestream As IO.Stream = myresponse.GetResponseStream()
            Dim buf(4096) As Byte
            If System.IO.File.Exists(SaveFile) Then
                System.IO.File.Delete(SaveFile)
            End If
            Dim fs As New System.IO.FileStream(SaveFile, IO.FileMode.CreateNew)
            br = New IO.BinaryWriter(fs)
            'now get the data
            Do
                nrecvd = responsestream.Read(buf, 0, 4096)
                If nrecvd > 0 Then
                    br.Write(buf, 0, nrecvd)
                End If
            Loop Until nrecvd <= 0
            br.Close()
        Catch ex As Exception
            'a failed download leaves no file, so that it is not taken for the one asked for
            If br IsNot Nothing Then br.Close()
            System.IO.File.Delete(SaveFile)
        Finally
            If myresponse IsNot Nothing Then myresponse.Close()
        End Try

    End Sub
    'FTP support
    Private Sub SaveFTPFile(ByVal url As String, ByVal SaveFile As String)
        'This function writes the requested file from the web for later reading by coco
        Dim myresponse As System.Net.FtpWebResponse = Nothing
        Dim br As IO.BinaryWriter = Nothing
        Try
            Dim myrequest As System.Net.FtpWebRequest = System.Net.WebRequest.Create(url)
            myresponse = myrequest.GetResponse
            Dim nrecvd As Integer
            Dim responsestream As IO.Stream = myresponse.GetResponseStream
            Dim buf(4096) As Byte
            If System.IO.File.Exists(SaveFile) Then
                System.IO.File.Delete(SaveFile)
            End If
            Dim fs As New System.IO.FileStream(SaveFile, IO.FileMode.CreateNew)
            br = New IO.BinaryWriter(fs)
            'now get the data
            Do
                nrecvd = responsestream.Read(buf, 0, 4096)
                If nrecvd > 0 Then
                    br.Write(buf, 0, nrecvd)
                End If
            Loop Until nrecvd <= 0
            br.Close()
        Catch ex As Exception
            'a failed download leaves no file, so that it is not taken for the one asked for
            If br IsNot Nothing Then br.Close()
            System.IO.File.Delete(SaveFile)
        Finally
            If myresponse IsNot Nothing Then myresponse.Close()
        End Try

    End Sub
    Private Sub CoCoNetSpaceDelimited(ByVal sCmd As String)
        WriteStatus(sCmd)
        Dim iPtr As Integer
        Dim sArray() As String = Split(sCmd, " ")
        iPtr = -1
        For i As Integer = 0 To sArray.Length - 1
            If sArray(i) <> "" Then
                iPtr += 1
                sArray(iPtr) = sArray(i)
            End If
        Next i
        ReDim Preserve sArray(iPtr)
        Select Case sArray(0)
            ' Status is not needed in RS232 version, it exists 
            ' only to pace the transmission speed ie. throttling 
            ' now separately implemented here:
            '=============
            ' !STATUS
            '=============
            Case "!STATUS"
                System.Threading.Thread.Sleep(1000)
                Ser.Write("0")
                Console.WriteLine("Server has sent 'OK' code to client.")
                '=============
                ' !GETHOSTIP
                '=============
            Case "!GETHOSTIP"
                Dim MyName As String
                Dim MyIP As String
                MyName = System.Net.Dns.GetHostName
                MyIP = System.Net.Dns.GetHostEntry(MyName).AddressList(0).ToString
                Console.WriteLine("IP Address: " + MyIP)
                Ser.Write(MyIP + vbNullChar)
                '=============
                ' !GETHOSTNAME
                '=============
            Case "!GETHOSTNAME"
                Dim MyName As String
                MyName = System.Net.Dns.GetHostName
                Console.WriteLine("Host Name: " + MyName)
                Ser.Write(MyName + vbNullChar)
                '=============
                ' !GETTIME
                '=============
            Case "!GETTIME"
                Dim MyTime As String = Date.Now.ToShortDateString & " " & _
            Date.Now.ToLongTimeString
                Ser.Write(MyTime + vbNullChar)

                '=============
                ' !BLKI$ <hexsector> CR LF
                ' Reads a Block of 256 bytes from the file into the sector buffer starting 
                '  with the block specified by <hexsector>, this is important for disks with 
                ' an odd number of blocks.
                '
                '=============
            Case "!BLKI$"
                Dim sector As Double
                Dim numsectors As UInteger
                Dim lenblocks As UInteger
                Dim fstr As System.IO.FileStream = Nothing
                Dim fi As System.IO.FileInfo = Nothing
                Try
                    sector = Val("&H" + sArray(1))
                    fi = New System.IO.FileInfo(FileForCoCo)
                    If fi.Exists Then
                        fstr = New System.IO.FileStream(FileForCoCo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None, 1, IO.FileOptions.RandomAccess)
                        lenblocks = fstr.Length
                        lenblocks += 256 - (lenblocks Mod 256)
                        numsectors = lenblocks \ 256
                        Array.Clear(SectorBuffer, 0, SectorBuffer.Length) 'clear the buffer
                        If sector < numsectors Then
                            fstr.Seek(sector * 256, IO.SeekOrigin.Begin)
                            fstr.Read(SectorBuffer, 0, 256)
                        ElseIf sector = numsectors - 1 Then
                            fstr.Seek(sector * 256, IO.SeekOrigin.Begin)
                            fstr.Read(SectorBuffer, 0, fstr.Length Mod 256)
                        End If
                        fstr.Close()
                        Ser.Write(SectorBuffer, 0, 256)
                    Else
                        Ser.Write(StrDup(256, Chr(0)))
                    End If
                Catch ex As Exception
                    Ser.Write(StrDup(256, Chr(0)))
                End Try

                '=============
                ' !BYTI$ <hexbyte> CR LF
                '    Gets a hexadecimal text representation of one byte from position <hexbyte>
                '  into the file.
                '=============
            Case "!BYTI$"
                Dim bVal As Byte = 0
                Dim byteaddress As Double
                Dim fi As System.IO.FileInfo
                Dim fstr As System.IO.FileStream

                Try
                    byteaddress = Val("&H" + sArray(1))
                    fi = New System.IO.FileInfo(FileForCoCo)
                    If fi.Exists Then
                        fstr = New System.IO.FileStream(FileForCoCo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None, 1, IO.FileOptions.RandomAccess)
                        If byteaddress < fstr.Length Then
                            fstr.Seek(byteaddress, IO.SeekOrigin.Begin)
                            bVal = fstr.ReadByte
                        End If
                        fstr.Close()
                    End If
                    Ser.Write(CStr(bVal))
                Catch ex As Exception
                    Ser.Write(CStr(bVal))
                End Try
                '=============
                ' !DSKI$ <drivenum>, <tracknum>, <secnum>
                ' Get disk sector and copy into buffer
                '=============
            Case "!DSKI$"
                Dim fstr As System.IO.FileStream
                Try
                    drivenum = Val(sArray(1)) 'note drivenum must be 0-3
                    tracknum = Val(sArray(2)) '00-233 (usually -40, but could be more)
                    sectornum = Val(sArray(3)) '01-18
                    lsn = tracknum * 18 + (sectornum - 1) '= 00-181
                    sp = lsn * 256
                    fstr = New System.IO.FileStream(DrivePath(drivenum), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None, 1, IO.FileOptions.RandomAccess)
                    fstr.Seek(sp, IO.SeekOrigin.Begin)
                    fstr.Read(SectorBuffer, 0, 256)
                    fstr.Close()
                    Ser.Write(SectorBuffer, 0, 256) 'send it to the CoCoNet
                Catch ex As Exception
                    Ser.Write(StrDup(256, Chr(0)))
                End Try

                '=============
                ' !LSNR $<drive>, $<lsn>
                ' Get logical sector number and copy to buffer
                '=============
            Case "!LSNR"
                Dim fstr As System.IO.FileStream
                Try
                    drivenum = Val("&H" + sArray(1)) 'drive num =0,1,2,3
                    lsn = Val("&H" + sArray(2)) 'logical sector number 0 - 65535
                    sp = lsn * 256 'file pointer position
                    Ser.DiscardOutBuffer()
                    fstr = New System.IO.FileStream(DrivePath(drivenum), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None, 1, IO.FileOptions.RandomAccess)
                    fstr.Seek(sp, IO.SeekOrigin.Begin)
                    fstr.Read(SectorBuffer, 0, 256)
                    fstr.Close()
                    Ser.Write(SectorBuffer, 0, 256) 'send to CoCoNet-6551
                Catch ex As Exception
                    Ser.Write(StrDup(256, Chr(0)))
                End Try

                '=============
                ' !DSKO$ <drivenum>, <tracknum>, <secnum>, <hexdata256>
                ' Send disk sector to disk
                '=============
            Case "!DSKO$"
                Dim fstr As System.IO.FileStream
                Try
                    drivenum = Val(sArray(1)) 'drive 0-3
                    tracknum = Val(sArray(2)) 'track 0-255
                    sectornum = Val(sArray(3)) 'sector 0-255
                    lsn = tracknum * 18 + (sectornum - 1) 'logical sector num
                    sp = lsn * 256 'file pointer
                    Dim byt As Integer
                    For byt = 0 To 255
                        SectorBuffer(byt) = Val("&H" + Mid(sArray(4), byt * 2 + 1, 2))
                    Next byt
                    Ser.DiscardOutBuffer()
                    fstr = New System.IO.FileStream(DrivePath(drivenum), IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None, 1, IO.FileOptions.RandomAccess)
                    fstr.Seek(sp, IO.SeekOrigin.Begin)
                    fstr.Write(SectorBuffer, 0, 256)
                    fstr.Close()
                    Ser.Write("0")
                Catch ex As Exception
                    Console.WriteLine("Error while receiving sector from client")
                    Ser.Write("E")
                End Try

            Case "!LSNW"
                Dim fstr As System.IO.FileStream
                Try
                    drivenum = Val("&H" + sArray(1)) 'drive 0-3
                    lsn = Val("&H" + sArray(2)) 'logical sector 0-65535
                    sp = lsn * 256 'file pointer
                    Dim byt As Integer
                    For byt = 0 To 255
                        SectorBuffer(byt) = Val("&H" + Mid(sArray(3), byt * 2 + 1, 2))
                    Next byt
                    Ser.DiscardOutBuffer()
                    fstr = New System.IO.FileStream(DrivePath(drivenum), IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None, 1, IO.FileOptions.RandomAccess)
                    fstr.Seek(sp, IO.SeekOrigin.Begin)
                    fstr.Write(SectorBuffer, 0, 256)
                    fstr.Close()
                    Ser.Write("0")
                Catch ex As Exception
                    Console.WriteLine("Error while receiving sector from client")
                    Ser.Write("E")
                End Try
        End Select
    End Sub
End Module
