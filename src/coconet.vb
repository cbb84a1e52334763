Imports System.Threading
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Timers
Imports System.Windows.Forms

Module CoCoNet

    ' Miscellaneous Constants
    Private Const OK As Integer = 0
    Private Const CONNECT As Integer = 1
    Private Const RING As Integer = 2
    Private Const NO_CARRIER As Integer = 3
    Private Const ERR As Integer = 4
    Private Const NO_DIAL_TONE As Integer = 6          ' Dial tone not detected within X seconds (US, Germany and others, S6>0) // X3, X4
    Private Const BUSY As Integer = 7                 ' Engaged tone detected. // X2, X3, X4
    Private Const NO_ANSWER As Integer = 8                ' No silence detected after dialing, within S7 seconds (US/Canada, Germany, Spain, Holland, Switzerland...)

    ' Telnet command characters (for telnet mode only)
    Private Const TN_IAC As Integer = 255             ' 377 The Telnet Protocol - Command data escape character
    Private Const TN_DONT As Integer = 254             ' 376 The Telnet Protocol - Command, DON'T do something
    Private Const TN_DO As Integer = 253             ' 375 The Telnet Protocol - Command, OK to do something
    Private Const TN_WONT As Integer = 252             ' 374 The Telnet Protocol - Command, I won't do something
    Private Const TN_WILL As Integer = 251             ' 373 The Telnet Protocol - Command, I'll do something
    Private Const TN_SB As Integer = 250             ' 372 The Telnet Protocol - Show subnegotiation indicator
    Private Const TN_GA As Integer = 249             ' 371 The Telnet Protocol - Command, go ahead
    Private Const TN_EL As Integer = 248             ' 370 The Telnet Protocol - Command, erase line
    Private Const TN_EC As Integer = 247             ' 367 The Telnet Protocol - Command, erase character
    Private Const TN_AYT As Integer = 246             ' 366 The Telnet Protocol - Command, are you there?
    Private Const TN_AO As Integer = 245             ' 365 The Telnet Protocol - Command, abort output
    Private Const TN_IP As Integer = 244             ' 364 The Telnet Protocol - Command, interrupt process
    Private Const TN_BRK As Integer = 243             ' 363 The Telnet Protocol - Command, BREAK
    Private Const TN_DM As Integer = 242             ' 362 The Telnet Protocol - Command , data mark
    Private Const TN_NOP As Integer = 241             ' 361 The Telnet Protocol - Command, NOP (with option negotiation)
    Private Const TN_SE As Integer = 240             ' 360 The Telnet Protocol - Subnegotiation end
    Private Const TN_EOR As Integer = 239             ' 357 The Telnet Protocol - End Of Record Marker
    Private Const TN_ABORT As Integer = 238                  ' 356 The Telnet Protocol - Abort process
    Private Const TN_SUSP As Integer = 237             ' 355 The Telnet Protocol - Suspend process
    Private Const TO_EOF As Integer = 236             ' 354 The Telnet Protocol - End of file

    ' TELNET TERMINAL OPTION TABLE                        VALUE    RFC #    DESCRIPTION
    Private Const TN_BIN As Integer = &H0                 '   0    856        Binary Transmission
    Private Const TN_ECHO As Integer = &H1                '   1    857        Echo
    Private Const TN_RECN As Integer = &H2                '   2              Reconnection Option
    Private Const TN_SUPP As Integer = &H3                '   3    858        Suppress Go-Ahead Option
    Private Const TN_APRX As Integer = &H4                '   4              Approx. Message Size Option
    Private Const TN_STAT As Integer = &H5                '   5    859        Status Option
    Private Const TN_TIM As Integer = &H6                 '   6    860        Timing Mark Option
    Private Const TN_REM As Integer = &H7                 '   7              Remote Controlled Trans and Echo Option
    Private Const TN_OLW As Integer = &H8                 '   8              Output Line Width Option
    Private Const TN_OPS As Integer = &H9                 '   9              Output Page Size Option
    Private Const TN_OCRD As Integer = &HA                '  10    652        End of Line (using CRLF) Option
    Private Const TN_OHT As Integer = &HB                 '  11    653        Output Horizontal Tab Option
    Private Const TN_OHTD As Integer = &HC                '  12    654        Output Horizontal Tab Disposition Option
    Private Const TN_OFD As Integer = &HD                 '  13    655        Output Formfeed Disposition Option
    Private Const TN_OVT As Integer = &HE                 '  14    656        Output Vertical Tab Option
    Private Const TN_OVTD As Integer = &HF                '  15    657        Output Vertical Tab Disposition Option
    Private Const TN_OLD As Integer = &H10                ' 16    658        Output LF Disposition Option
    Private Const TN_EXT As Integer = &H11                ' 17    698        Extended ASCII Option
    Private Const TN_LOGO As Integer = &H12               ' 18              Logout Option
    Private Const TN_BYTE As Integer = &H13               ' 19              Byte Macro Option
    Private Const TN_DATA As Integer = &H14               ' 20    1043    VT3270 Regime for DATA stream
    Private Const TN_SUP As Integer = &H15                ' 21    735        TN3270 Regime Option
    Private Const TN_SUPO As Integer = &H16               ' 22    736        TN3270 Regime Option
    Private Const TN_SNDL As Integer = &H17               ' 23              TN3270 Regime Option
    Private Const TN_TERM As Integer = &H18               ' 24    1010    Terminal Type
    Private Const TO_EOR As Integer = &H19                ' 25             The end of record Telnet Option
    Private Const TN_TACACS As Integer = &H1A             ' 26             That TACACS user identification Telnet Option
    Private Const TN_OM As Integer = &H1B                 ' 27             The Output Marking Telnet Option
    Private Const TN_TLN As Integer = &H1C                ' 28    927        The Terminal Location Number Telnet Option
    Private Const TN_3270 As Integer = &H1D               ' 29             Telnet 3270 Regime Option
    Private Const TN_X3 As Integer = &H1E                 ' 30             The X.3 PAD Telnet Option
    Private Const TN_NAWS As Integer = &H1F               ' 31    1073    Negotiate about window size
    Private Const TN_TS As Integer = &H20                 ' 32             The terminal speed Telnet Option
    Private Const TN_RFC As Integer = &H21                ' 33             The Remote Flow Control Telnet Option
    Private Const TN_LINE As Integer = &H22               ' 34             The Linemode Telnet Option
    Private Const TN_XDL As Integer = &H23                ' 35             The X Display Location Telnet Option
    Private Const TN_ENVIR As Integer = &H24              ' 36             The Environment Telnet Option
    Private Const TN_AUTH As Integer = &H25               ' 37             The Authentication Telnet Option
    Private Const TN_NENVIR As Integer = &H27             ' 39             The New Environment Telnet Option
    Private Const TN_EXTOP As Integer = &H19              '                Extended-Options-List

    Private Const SERVERMODE_MODEM As Integer = 0
    Private Const SERVERMODE_COCONET As Integer = 1
    Private Const SERVERMODE_DRIVEPAK As Integer = 2
    Private ServerModes() As String = {"Modem", "CoCoNet", "uDrive"}

    Private ServerMode As Byte = SERVERMODE_COCONET
    Private CoCoNetMode As Byte = CoCoNetModes.IDLE

    Public Enum ModemRingMode
        SendRing 'Does not send Ring signal/result to DTE
        SendConnect    'Sends Ring signal/result code to 
    End Enum

    Public Enum ModemEcho
        EchoOff
        EchoOn
    End Enum

    Public Enum ModemHookState
        OnHook ' Waiting for Call
        OffHook ' Answered Call
    End Enum

    Public Enum ModemResultCodes
        Enabled ' Result Codes returned to DTE
        Disabled
    End Enum

    Public Enum ModemResultCodeFormat
        Numeric ' Receive Numeric-format result codes
        Text ' Receive Text-format result codes
    End Enum

    Public Enum CoCoNetModes
        IDLE                    ' Normal mode. Waiting for a command.
        BUILDINGCOMMAND ' Collecting characters into MdmCmdStr. Haven't finished yet.

    End Enum

    Private Readout As Boolean = True 'Readout to console screen?
    Private keepLog As Boolean = False
    Private logFile As String ' path and filename of log.txt file
    Private iniFile As String ' path and filename of coconet.ini file
    Public AppPath As String ' currently executing path

    Private ver As String = "6.7.29.1"
    Private sTmp As String ' Only use when measuring speed of processing!

    ' Used by CheckSum routine.
    Private CRC As Integer
    Private CRCm As Byte
    Private CRCl As Byte

    'for uDrive
    Private soff As UInt32
    Private UDRIVE_ACK As String = Chr(&H6)
    Private UDRIVE_NAK As String = Chr(&H15)
    Private DrivePakImage As String = "drivepak.img"
    Private RemoveDrivePakBytes As UInt32 = 0
    Private DpCmd As New ArrayList

    Private WithEvents Ser As New SerialPort

    Private RcvBuf() As Byte ' Used to receive a stream of characters from socket.
    Private XmtBuf() As Byte ' Used to build a string to transmit to socket.
    Private RcvKept As Integer ' Bytes of a telnet command cut off at the end of a chunk, kept at the start of RcvBuf.
    Private SerByt As Integer
    Private sp As Integer
    Private lsn As UInt32
    Public SectorBuffer(0 To 256) As Byte
    Public FileForCoCo As String
    Private DrivePath(0 To 4) As String
    Private DefaultDrive As UInt32
    Private drivenum As UInt32
    Private tracknum As UInt32
    Private sectornum As UInt32
    Private LineSize As Integer ' How many characters on the user's screen? Default = 80

    ' Active Telnet comport handling.
    Private TcpPort As Integer = 23
    Private TcpSvr As Socket
    Private TcpClt As Socket
    Private TcpMsg As Socket
    Private Throttle As Integer 'ms delay between sending each byte from host to CoCo to prevent overruns

    ' Busy message (displayed when the BBS already has a live user on the client.)
    Private msg() As Byte = System.Text.Encoding.ASCII.GetBytes("The line is busy. Please try again later.")

    ' +++ Guard Timer variables
    Private swGuardTimer As New System.Timers.Timer()

    ' COCONET Modem Emulation Stuff

    Private MdmErrorCode() As String = {"OK", "CONNECT", "RING", "NO CARRIER", "ERROR", "", "NO DIAL TONE", "BUSY", "NO ANSWER"}
    Private MdmErr As Integer ' Current VTECHWF error code.
    Private MdmCmdMode As Boolean = True ' Nothing recognized yet. Just starting to collect characters.
    Private MdmCmdStr As String ' Current command string being manipulated.
    Private MdmResultCodeFormat As ModemResultCodeFormat = ModemResultCodeFormat.Numeric ' default 0 = Numeric result code format. 1 = Text.
    Private MdmEcho As ModemEcho = ModemEcho.EchoOff ' default 0 = CoCoNet doesn't echo commands back to the CoCo 3.
    Private MdmResultCodes As ModemResultCodes = ModemResultCodes.Enabled ' default 0 = CoCoNet DOES reply to commands issued by the CoCo 3.
    Private MdmRingMode As ModemRingMode = ModemRingMode.SendConnect ' default 1 = notify the CoCo only when a connection is established.
    Private MdmHookState As ModemHookState = ModemHookState.OnHook ' default 0 = Not currently connected (on-hook).
    Private MdmBaud As String 'default serial port baud rate

    Public Sub ShellandWait(ByVal ProcessPath As String)
        ' Fired off Imgtool, Unzip, or Appl.exe -- whatever, any file identified.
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

    Public Function HTTPGet(ByVal myURL As String) As Object

        Dim msg As String = ""

        Try
            Dim myUri As New Uri(myURL)
            Dim myWebRequest As WebRequest = WebRequest.Create(myUri)
            Dim myHttpWebResponse As HttpWebResponse
            myWebRequest.Credentials = CredentialCache.DefaultCredentials

            ' Obtain the response stream.
            Dim receiveStream As Stream
            myHttpWebResponse = CType(myWebRequest.GetResponse(), HttpWebResponse)

            ' Obtain the response stream.
            receiveStream = myHttpWebResponse.GetResponseStream()

            ' Create a Stream object.
            Dim readStream As New StreamReader(receiveStream)

            ' Read the stream.
            Dim html As String = readStream.ReadToEnd()

            Return html

        Catch
            ' Do nothing.
        End Try

        Return (msg)

    End Function

    Public Sub Main(ByVal sArgs() As String)

        ' Initialize a few things.

        Dim userResponse As String

        Dim sMsg As String = "COCONET SERVER " & Application.ProductVersion & " ALPHA"
        Console.Title = sMsg
        Console.BackgroundColor = ConsoleColor.DarkGreen
        Console.ForegroundColor = ConsoleColor.White
        Console.SetWindowSize(Console.WindowWidth, CInt(Console.LargestWindowHeight - 5))
        Console.Clear()
        Console.WriteLine(vbCrLf & sMsg)
        Console.WriteLine("Try lowering your COM port's buffers to help correct any problems." & vbCrLf)
        Dim SrvModeSpecd As Boolean = False
        Dim BaudSpecd As Boolean = False
        Dim StopBitsSpecd As Boolean = False
        Dim DataBitsSpecd As Boolean = False
        Dim ComPortSpecd As Boolean = False
        Dim TcpPortSpecd As Boolean = False


        ' Read default settings from INI file.
        ' What are we running for?
        ' Check the coconet.ini file and read the settings, including the ServerMode line.
        ' Modem Server functions like a Racal CX212 modem or VTechWF CoCoNet acting like modem.
        ' CoCoNet device driver functions like SysReq version 1.2.
        ' CoCoNet returns binary information grabbed from files appended to cga file(s) and pushed into
        ' memory by either drive 0 (1.77mb, 80 trk, drivepak disk image) or
        ' drive 152 (140kb cga containing the program files)
        AppPath = My.Application.Info.DirectoryPath
        If Not AppPath.EndsWith("\") Then AppPath += "\"   'Shouldn't always have to be changed manually by the user

        Ser.ReceivedBytesThreshold = 1  ' To handle binary responses from the server.

        iniFile = AppPath & "coconet.ini"
        logFile = AppPath & "log.txt"
        Console.WriteLine("Reading " & iniFile & vbCrLf)

        Dim rdr As New StreamReader(iniFile)
        Do While rdr.Peek > 0
            Dim values() As String = Split(rdr.ReadLine, "=")

            Select Case values(0).ToUpper.Trim

                Case "SERVERMODE"
                    ServerMode = CInt(values(1).Trim)

                Case "TCPPORT"
                    TcpPort = CInt(values(1).Trim)

                Case "SERPORT"
                    Ser.PortName = "COM" & Trim(values(1).Trim)

                Case "SERBAUD"
                    Ser.BaudRate = CInt(values(1).Trim)
                    MdmBaud = Trim(values(1))

                Case "SERDATABITS"
                    Ser.DataBits = CInt(values(1).Trim)

                Case "SERPARITY"
                    If values(1).ToUpper = "NONE" Then Ser.Parity = Parity.None
                    If values(1).ToUpper = "ODD" Then Ser.Parity = Parity.Odd
                    If values(1).ToUpper = "EVEN" Then Ser.Parity = Parity.Even
                    If values(1).ToUpper = "MARK" Then Ser.Parity = Parity.Mark
                    If values(1).ToUpper = "SPACE" Then Ser.Parity = Parity.Space

                Case "SERSTOPBITS"
                    If CDbl(values(1)) = 1.0 Then Ser.StopBits = StopBits.One
                    If CDbl(values(1)) = 1.5 Then Ser.StopBits = StopBits.OnePointFive
                    If CDbl(values(1)) = 2.0 Then Ser.StopBits = StopBits.Two

                Case "HANDSHAKE"
                    If values(1).ToUpper = "NONE" Then Ser.Handshake = Handshake.None
                    If values(1).ToUpper = "RTS" Then Ser.Handshake = Handshake.RequestToSend
                    If values(1).ToUpper = "RTS/XONXOFF" Then Ser.Handshake = Handshake.RequestToSendXOnXOff
                    If values(1).ToUpper = "XONXOFF" Then Ser.Handshake = Handshake.XOnXOff

                Case "DTR"
                    Ser.DtrEnable = CBool(values(1).Trim)
                Case "RTS"
                    Ser.RtsEnable = CBool(values(1).Trim)

                Case "RVCBUF"
                    Ser.WriteBufferSize = CInt(values(1).Trim)
                    ReDim RcvBuf(CInt(values(1)))
                Case "XMTBUF"
                    Ser.ReadBufferSize = CInt(values(1).Trim)
                    ReDim XmtBuf(CInt(values(1).Trim))
                Case "READOUT"
                    Readout = CBool(values(1).Trim)

                Case "KEEPLOG"
                    keepLog = CBool(values(1).Trim)

                Case "BBSNAME" 'display this bbs name if a caller tried already
                    msg = System.Text.Encoding.ASCII.GetBytes(values(1).Trim & " is currently in use." & vbCrLf & vbCrLf & _
                      "Please try again soon!" & vbCrLf & vbCrLf & _
                      "While you're waiting...give Riverside Board a call..." & vbCrLf & _
                      "telnet://board.example:9999")

                Case "THROTTLE"
                    Throttle = CInt(values(1).Trim)

                Case "LINESIZE"
                    LineSize = CInt(values(1).Trim)

                Case "DRIVEPAK"
                    DrivePakImage = (values(1).Trim.Replace("$", My.Application.Info.DirectoryPath))

                Case "DRIVE0"
                    MountCoCoNetDisk(0, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)

                Case "DRIVE1"
                    MountCoCoNetDisk(1, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)

                Case "DRIVE2"
                    MountCoCoNetDisk(2, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)

                Case "DRIVE3"
                    MountCoCoNetDisk(3, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)

            End Select

        Loop


        rdr.Close()

        ' Allow user to override INI file settings (they are just defaults)
        If sArgs.Length = 0 Then
            Console.WriteLine("Use SerBaud=#####  SerPort=COMxx  SerDataBits=#  SerStopBits=#  TcpPort=####  SerParity=###  DRIVE#=pathname.dsk  SerDataBits=#")


        Else
            For i As Short = 0 To sArgs.Length - 1
                Dim values() As String = Split(sArgs(i), "=")
                Select Case values(0).ToUpper.Trim
                    Case "SERVERMODE"
                        ServerMode = CInt(values(1).Trim)
                        SrvModeSpecd = True
                    Case "TCPPORT"
                        TcpPort = CInt(values(1).Trim)
                        TcpPortSpecd = True
                    Case "SERPORT"
                        Ser.PortName = ("COM" & Trim(values(1).Trim))
                        ComPortSpecd = True
                    Case "SERBAUD"
                        Ser.BaudRate = CInt(values(1).Trim)
                        MdmBaud = Trim(values(1).Trim)
                        BaudSpecd = True
                    Case "SERDATABITS"
                        Ser.DataBits = CInt(values(1).Trim)
                        DataBitsSpecd = True
                    Case "SERPARITY"
                        If values(1).ToUpper.Trim = "NONE" Then Ser.Parity = Parity.None
                        If values(1).ToUpper.Trim = "ODD" Then Ser.Parity = Parity.Odd
                        If values(1).ToUpper.Trim = "EVEN" Then Ser.Parity = Parity.Even
                        If values(1).ToUpper.Trim = "MARK" Then Ser.Parity = Parity.Mark
                        If values(1).ToUpper.Trim = "SPACE" Then Ser.Parity = Parity.Space
                    Case "SERSTOPBITS"
                        If CDbl(values(1).Trim) = 1.0 Then Ser.StopBits = StopBits.One
                        If CDbl(values(1).Trim) = 1.5 Then Ser.StopBits = StopBits.OnePointFive
                        If CDbl(values(1).Trim) = 2.0 Then Ser.StopBits = StopBits.Two
                        StopBitsSpecd = True
                    Case "HANDSHAKE"
                        If values(1).ToUpper.Trim = "NONE" Then Ser.Handshake = Handshake.None
                        If values(1).ToUpper.Trim = "RTS" Then Ser.Handshake = Handshake.RequestToSend
                        If values(1).ToUpper.Trim = "RTS/XONXOFF" Then Ser.Handshake = Handshake.RequestToSendXOnXOff
                        If values(1).ToUpper.Trim = "XONXOFF" Then Ser.Handshake = Handshake.XOnXOff
                    Case "DTR"
                        Ser.DtrEnable = CBool(values(1).Trim)
                    Case "RTS"
                        Ser.RtsEnable = CBool(values(1).Trim)
                    Case "RCVBUF"
                        Ser.WriteBufferSize = CInt(values(1).Trim)
                        ReDim RcvBuf(CInt(values(1).Trim))
                    Case "XMTBUF"
                        Ser.ReadBufferSize = CInt(values(1).Trim)
                        ReDim XmtBuf(CInt(values(1).Trim))
                    Case "READOUT"
                        Readout = CBool(values(1).Trim)
                    Case "KEEPLOG"
                        keepLog = CBool(values(1).Trim)
                    Case "BSSNAME", "BBSNAME"
                        msg = System.Text.Encoding.ASCII.GetBytes(values(1).Trim & " is currently in use." & vbCrLf & vbCrLf & _
                          "Please try again soon!" & vbCrLf & vbCrLf & _
                          "While you're waiting...give Riverside Board a call..." & vbCrLf & _
                          "telnet://board.example:9999")
                    Case "THROTTLE"
                        Throttle = CInt(values(1).Trim)
                    Case "LINESIZE"
                        LineSize = CInt(values(1).Trim)
                    Case "DRIVEPAK"
                        DrivePakImage = (values(1).Trim.Replace("$", My.Application.Info.DirectoryPath))
                    Case "DRIVE0"
                        MountCoCoNetDisk(0, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)
                    Case "DRIVE1"
                        MountCoCoNetDisk(1, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)
                    Case "DRIVE2"
                        MountCoCoNetDisk(2, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)
                    Case "DRIVE3"
                        MountCoCoNetDisk(3, values(1).Trim.Replace("$", My.Application.Info.DirectoryPath), False)
                End Select
            Next i
        End If

        Console.WriteLine()
        Dim j As Integer
        If Not SrvModeSpecd Then
            Dim Serverlist As String = ""
            Dim ss As String = ""
            For j = 0 To ServerModes.Length - 1
                ss = ServerModes(j)
                If j = ServerMode Then
                    ss = "{" & ss & "}"
                End If

                Serverlist = Serverlist & ss
                If j < ServerModes.Length - 1 Then
                    Serverlist = Serverlist & ", "
                End If
            Next

            Console.Write("Server Mode (" & Serverlist & ")? = ")
            userResponse = Console.ReadLine()
            If Not userResponse.Length = 0 Then
                For i As Integer = 0 To ServerModes.Length - 1
                    If ServerModes(i).ToUpper.StartsWith(userResponse.ToUpper) Then
                        ServerMode = CByte(i)
                        SrvModeSpecd = True
                    End If
                Next
            End If
        End If

        If Not ComPortSpecd Then
            Console.Write("COM Port (" & Ser.PortName & ")? = ")
            userResponse = Console.ReadLine()
            If Not userResponse.Length = 0 Then
                If Not userResponse.StartsWith("COM") Then userResponse = "COM" & userResponse
                Ser.PortName = userResponse
            End If
        End If

        If Not BaudSpecd Then
            Console.Write("Baud Rate (" & Ser.BaudRate & ")? = ")
            userResponse = Console.ReadLine()
            If Not userResponse.Length = 0 Then Ser.BaudRate = CInt(Val(userResponse))
        End If

        If Not StopBitsSpecd Then
            Console.Write("For Tandy RS-232 Pak, USB Drive Pak, or Wireless Drive Pak, use 1 stop bit." & vbCrLf)
            Console.Write("For CoCo bitbanger/printer/serial cable, use 2 stop bits!" & vbCrLf)
            Console.Write("Stop bits (" & CInt(Ser.StopBits) & ")? = ")
            userResponse = Console.ReadLine()
            If Not userResponse.Length = 0 Then Ser.StopBits = If(Val(userResponse) = 1.5, StopBits.OnePointFive, CInt(Val(userResponse)))
        End If

        Select Case ServerMode
            Case SERVERMODE_MODEM 'tcp port selection
                If Not TcpPortSpecd Then
                    Console.Write("TCP Port (" & TcpPort & ")? = ")
                    userResponse = Console.ReadLine()
                    If Not userResponse.Length = 0 Then TcpPort = CInt(userResponse)
                End If
        End Select

        Console.WriteLine("")

        WriteStatus("Starting in " & ServerModes(ServerMode) & " server mode.")
        WriteStatus("Opening " & Ser.PortName & "," & Ser.BaudRate & "," & Ser.DataBits & "," & Ser.Parity.ToString & "," & CInt(Ser.StopBits) & "," & Ser.Handshake.ToString)

        Try
            Ser.Open()
            Ser.DiscardInBuffer()
            Ser.DtrEnable = True
            Ser.RtsEnable = True
        Catch ex As Exception
            WriteStatus(ex.Message)
            WriteStatus("Failed!")
            Console.WriteLine("Press ENTER to restart the server.")
            Console.ReadLine()
            Application.Restart()
            Return
        End Try

        If ServerMode = SERVERMODE_MODEM Then
            StartTCPServer()

            ' +++ Guard Timer
            AddHandler swGuardTimer.Elapsed, AddressOf swGuardTimerFired
            swGuardTimer.Interval = 1000
            swGuardTimer.Enabled = True
            swGuardTimer.Stop()
        End If

        System.Windows.Forms.Application.Run()

    End Sub

    Private Function HexBytetoString(ByRef b As Byte) As String
        Return (Right("0" & Hex(b), 2))
    End Function

    Private Sub StartTCPServer()
        Dim IPAddress As System.Net.IPAddress = System.Net.IPAddress.Parse("0.0.0.0")
        Dim ep As New System.Net.IPEndPoint(IPAddress, TcpPort)
        TcpSvr = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        TcpSvr.Bind(ep)
        TcpSvr.Listen(2)
        TcpSvr.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), TcpSvr)
        WriteStatus("Listening for calls on TCP Port " & TcpPort)
    End Sub

    Private Sub AcceptCallback(ByVal ar As IAsyncResult)
        ' Thread is running in the background.
        If Thread.CurrentThread.Name Is Nothing Then Thread.CurrentThread.Name = "AcceptCallback"
        ' If there is no client already, we accept the client and begin receiving from them.
        ' If a client is already connected, we send them a busy message and shut down the socket that was created to Accept.
        ' Then continue accepting connections.

        If TcpClt Is Nothing And MdmHookState = ModemHookState.OnHook Then
            ' No client. Accepting this client.
            TcpClt = TcpSvr.EndAccept(ar)
            WriteStatus("Connected to " & TcpClt.RemoteEndPoint.ToString)

            ' Initialize buffers and begin receiving.
            TcpClt.BeginReceive(RcvBuf, 0, RcvBuf.Length, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), RcvBuf)

            ' Provide Modem connect message ("CONNECT") unless instructed not to.
            MdmCmdMode = False
            MdmHookState = ModemHookState.OffHook
            ModemError(CONNECT)
        Else
            ' Client already exists. GO AWAY!
            TcpMsg = TcpSvr.EndAccept(ar)
            TcpMsg.Send(msg)
            WriteStatus("Sent busy message to " & TcpMsg.RemoteEndPoint.ToString)

            TcpMsg.Shutdown(SocketShutdown.Both)
            TcpMsg.Close()
            TcpMsg = Nothing
        End If

        ' Keep accepting connections (even though we'll tell all but the first to go away.)
        TcpSvr.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), TcpSvr)
        WriteStatus("Listening for calls on TCP Port " & TcpPort)

    End Sub

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

        ' Thread is running in the background.
        If Thread.CurrentThread.Name Is Nothing Then Thread.CurrentThread.Name = "ReceiveCallback"

        ' This function runs in a thread owned by the TcpClt object.
        ' It keeps going until the client disconnects.

        ' RcvBuf contains the bytes received.

        ' If bytes were received, they must first be checked for RFC854 supercharacters and RFC854 command strings. 
        ' Ordinary characters are written to the COM port.

        ' Not sure what to do about sub-negotiation strings yet. They can use multiple bytes and those 
        ' strings' contents must be interrogated. RFC is not helpful in discussing that process.

        RcvBuf = CType(ar.AsyncState, Byte())
        Dim numbytes As Integer

        ' Make sure the client hasn't dropped off the face of the earth.
        Try
            numbytes = TcpClt.EndReceive(ar)
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
            ' The client reset the connection: hang up as when it closes it.
            numbytes = 0
        Catch
            ' The socket was closed here (hung up). Return to listener.
            Return
        End Try


        ' If the client didn't drop, see if we received bytes from him.

        If numbytes = 0 Then
            ' We're here because the network connection dropped.

            ' CAUSE HARDWARE HANGUP (Actually, disconnect the TCP/IP socket.)
            Ser.DtrEnable = False
            Ser.RtsEnable = False
            HangUp(False)
            MdmHookState = ModemHookState.OnHook
            Ser.DtrEnable = True
            Ser.RtsEnable = True
            ModemError(NO_CARRIER)
            Return

        Else
            ' We got data. Pass it on to the COM port.
            If MdmCmdMode = False Then ProcessIncoming(RcvKept + numbytes)

        End If

        ' Keep receiving from the client.
        TcpClt.BeginReceive(RcvBuf, RcvKept, RcvBuf.Length - RcvKept, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), RcvBuf)

    End Sub

    Public Sub ProcessIncoming(ByVal numbytes As Integer)
        'This routine is used to process inbound data from the remote host to the coco3

        Dim q As Integer
        RcvKept = 0
        For q = 0 To numbytes - 1
            Select Case RcvBuf(q) ' Check for TELNET command string leads (IAC)
                Case TN_IAC
                    ' A command cut off at the end of the chunk is kept at the start of RcvBuf, for the next chunk to finish.
                    If q + 2 >= numbytes OrElse (RcvBuf(q + 1) = TN_SB AndAlso Array.IndexOf(RcvBuf, CByte(TN_SE), q + 2, numbytes - q - 2) < 0) Then
                        RcvKept = numbytes - q
                        Array.Copy(RcvBuf, q, RcvBuf, 0, RcvKept)
                        Exit For
                    End If

                    ' Found a TELNET IAC... 
                    ' we want to receive three bytes, and do something about whatever it wants us to do.

                    ' Reply from here should look like IAC/x/y where IAC = 255 (escape code), x = 253, 252, 251, etc, and y
                    ' is the option we are actively negotiating with.
                    Dim telnetReply(0 To 2) As Byte ' Holder for return/reply.
                    telnetReply(0) = TN_IAC ' Send an RFC 854 Telnet IAC (Supercharacter)
                    q += 1 ' Should now be pointing to the next character in the buffer (the number of the TELNET Option requested)
                    Select Case RcvBuf(q)

                        Case TN_SB ' We are about to receive subnegotiation parameters 
                            WriteStatus("TN_SB Received! Subnegotiate Incomplete.") ' Display the fact we received subnegotiation string..
                            q += 1 ' Should now be pointing to the first byte of the subnegotiation string (the event identifier). 

                            While Not (RcvBuf(q) = TN_SE Or q = numbytes - 1) ' Skip the subnegotiation string.
                                q += 1
                            End While


                        Case TN_DO
                            q += 1
                            Select Case RcvBuf(q)
                                Case TN_NAWS
                                    telnetReply(1) = TN_WILL
                                    telnetReply(2) = RcvBuf(q)
                                    SendBytesToHost(telnetReply)
                                    SetLineSize()
                                Case Else ' We could use a case here for each option we wish to negotiate.
                                    ' Or just send back a WONT if it's not defined here.
                                    telnetReply(1) = TN_WONT
                                    telnetReply(2) = RcvBuf(q)
                                    SendBytesToHost(telnetReply)
                            End Select

                        Case TN_DONT
                            telnetReply(1) = TN_WONT
                            q += 1
                            telnetReply(2) = RcvBuf(q)
                            SendBytesToHost(telnetReply)

                        Case TN_WILL
                            telnetReply(1) = TN_DONT
                            q += 1
                            telnetReply(2) = RcvBuf(q)
                            SendBytesToHost(telnetReply)

                        Case TN_WONT
                            telnetReply(1) = TN_DONT
                            q += 1
                            telnetReply(2) = RcvBuf(q)
                            SendBytesToHost(telnetReply)

                    End Select

                Case Else
                    'this is for actual data being sent
                    Try
                        System.Threading.Thread.Sleep(Throttle)
                        Ser.Write(RcvBuf, q, 1)
                    Catch ex As Exception
                        WriteStatus("----------------------------")
                        WriteStatus("Routine: ReceiveCallBack")
                        WriteStatus("Exception: " & ex.Message)
                        WriteStatus("Chat Msg: " & Chr(RcvBuf(q)))
                    End Try
            End Select
        Next q
    End Sub

    Private Sub SetLineSize()
        Dim buf() As Byte = {TN_IAC, TN_SB, TN_NAWS, CByte(LineSize \ 256), _
            CByte(LineSize Mod 256), 0, TN_TERM, TN_IAC, TN_SE}
        SendBytesToHost(buf)
    End Sub

    Private Sub SendBytesToHost(ByVal byt() As Byte)
        TcpClt.Send(byt, byt.Length, SocketFlags.None)
    End Sub

    Private Sub HangUp(ByVal local As Boolean)
        MdmErr = OK
        If Not TcpClt Is Nothing Then
            Try
                TcpClt.Shutdown(SocketShutdown.Both)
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
        MdmCmdMode = True
    End Sub

    Private Sub WriteStatus(ByVal msg As String)
        ' Prefix the message with the current date and time.
        Dim myMsg As String = DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString & " - " & msg
        If Readout Then Console.WriteLine(myMsg)

        ' Write it also to a log file (appending). Use this for troubleshooting purposes.
        If keepLog Then
            Dim sw As New StreamWriter(logFile, True)
            sw.WriteLine(myMsg)
            sw.Close()
        End If
    End Sub

    Private Sub SerClosedEvent(ByVal sender As Object, ByVal e As SerialErrorReceivedEventArgs) Handles Ser.ErrorReceived
        ' Retrieve the error type. 
        WriteStatus(e.EventType.ToString)
        Ser.DiscardInBuffer()
        MdmCmdStr = ""
        DpCmd.Clear()
    End Sub

    Private Sub SerRcvEvent(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles Ser.DataReceived
        ' Read all pending received characters.
        SerByt = Ser.BytesToRead
        Select Case ServerMode
            Case SERVERMODE_DRIVEPAK
                While SerByt > 0
                    DpCmd.Add(Ser.ReadByte)
                    SerByt -= 1
                End While

                'Clean up bad drive pak data that needs to be discarded
                Do While DpCmd.Count > 0
                    If Not (DpCmd(0) = 85 Or DpCmd(0) = 64 Or DpCmd(0) = 89) Then
                        DpCmd.RemoveAt(0)
                    Else
                        Exit Do
                    End If
                Loop

                'initialize
                RemoveDrivePakBytes = 0

                Select Case DpCmd.Count

                    Case 6 'READ SECTOR HALF $4048 - Read 512-byte LSN in 256-byte halves from wireless drive pak disk image
                        If DpCmd(0) = 64 And DpCmd(1) = 72 Then
                            Dim halflsn As UInt32 = DpCmd(2) * 256 ^ 3 + DpCmd(3) * 256 ^ 2 + DpCmd(4) * 256 ^ 1 + DpCmd(5)
                            WriteStatus("Transmitting Drive Pak half sector " & halflsn & " to CoCo")
                            ReadDrivePakSector(DrivePakImage, halflsn, 256)
                            RemoveDrivePakBytes = 6
                        End If

                    Case 5 ' READ SECTOR $4052 - Read 512-byte LSN from wireless drive pak disk image
                        If DpCmd(0) = 64 And DpCmd(1) = 82 Then
                            Dim hb As Byte = DpCmd(2)
                            Dim mb As Byte = DpCmd(3)
                            Dim lb As Byte = DpCmd(4)
                            Dim readlsn As UInt32 = hb * 256 ^ 2 + mb * 256 ^ 1 + lb
                            WriteStatus("Transmitting Drive Pak half sector " & readlsn & " to CoCo")
                            ReadDrivePakSector(DrivePakImage, readlsn, 512)
                            RemoveDrivePakBytes = 5
                        End If
                    Case 262 'write sector $4046 - write 256-byte half of 512-byte lsn sector to wireless drive pak
                        If DpCmd(0) = 64 And DpCmd(1) = 70 Then
                            Dim lsnb3 As Byte = DpCmd(2)
                            Dim lsnb2 As Byte = DpCmd(3)
                            Dim lsnb1 As Byte = DpCmd(4)
                            Dim lsnb0 As Byte = DpCmd(5)
                            Dim writehalflsn As UInt32 = lsnb3 * 256 ^ 3 + lsnb2 * 256 ^ 2 + lsnb1 * 256 ^ 1 + lsnb0

                            WriteStatus("Receiving Drive Pak half sector " & writehalflsn & " from CoCo")
                            Dim b(0 To 255) As Byte
                            For i As Integer = 0 To 255
                                b(i) = DpCmd(6 + i)
                            Next
                            WriteDrivePakSector(DrivePakImage, writehalflsn, b)
                            RemoveDrivePakBytes = 262
                        End If
                    Case 517 'write sector $4057 - write 512-byte lsn to wireless drive pak
                        If DpCmd(0) = 64 And DpCmd(1) = 87 Then
                            Dim lsnb2 As Byte = DpCmd(2)
                            Dim lsnb1 As Byte = DpCmd(3)
                            Dim lsnb0 As Byte = DpCmd(4)
                            Dim writelsn As UInt32 = lsnb2 * 256 ^ 2 + lsnb1 * 256 ^ 1 + lsnb0
                            WriteStatus("Receiving Drive Pak half sector " & writelsn & " from CoCo")
                            Dim b(0 To 511) As Byte
                            For i As Integer = 0 To 511
                                b(i) = DpCmd(5 + i)
                            Next
                            WriteDrivePakSector(DrivePakImage, writelsn, b)
                            RemoveDrivePakBytes = 517
                        End If
                    Case 3 ' FAT $5908
                        If DpCmd(0) = 89 And DpCmd(1) = 8 And DpCmd(2) = 1 Then
                            Ser.Write(UDRIVE_ACK)
                            WriteStatus("Drive Pak FAT Protection OFF")
                            RemoveDrivePakBytes = 3
                        End If
                        If DpCmd(0) = 89 And DpCmd(1) = 8 And DpCmd(2) = 0 Then
                            Ser.Write(UDRIVE_ACK)
                            WriteStatus("Drive Pak FAT Protection ON")
                            RemoveDrivePakBytes = 3
                        End If
                    Case 1
                        If DpCmd(0) = 85 Then
                            WriteStatus("Received the Auto-Baud command $55")
                            Ser.Write(UDRIVE_ACK)
                            RemoveDrivePakBytes = 1
                        End If
                End Select

                Do While RemoveDrivePakBytes <> 0
                    DpCmd.RemoveAt(0)
                    RemoveDrivePakBytes -= 1
                Loop


            Case SERVERMODE_COCONET
                Ser.Read(XmtBuf, 0, SerByt)

                'COCONET TEXT COMMANDS
                'responses starting with ! are space-delimited fields
                'responses starting with @ are colon-delimited fields
                'client command string
                Dim rcvStr As String = System.Text.Encoding.ASCII.GetString(XmtBuf, 0, SerByt)

                rcvStr = Regex.Replace(rcvStr, "[^\u000D-\u007F]", String.Empty)
                MdmCmdStr += rcvStr

                ProcessCoCoNetCommand(MdmCmdStr)

            Case SERVERMODE_MODEM
                Ser.Read(XmtBuf, 0, SerByt)
                Dim rcvStr As String = System.Text.Encoding.ASCII.GetString(XmtBuf, 0, SerByt)

                ' See if it's an escape sequence first.
                If InStr(rcvStr, "+++", CompareMethod.Binary) Then ' Should initiate online mode and receive ATO if that is the case.
                    ' Start the timer that watches for command mode settings.
                    swGuardTimer.Start()
                Else
                    swGuardTimer.Stop() ' Data within the guard time: no escape.
                End If

                If MdmCmdMode Then
                    ProcessModemCmd(rcvStr)
                Else
                    If TcpClt Is Nothing Then Exit Sub

                    ' Transfer modes -- If there's a client out there, send this data to him.
                    Try
                        ' +++ Client disconnect processing here possibly.
                        TcpClt.Send(XmtBuf, SerByt, SocketFlags.None)

                    Catch

                        ' This error happens when you lose your client but the code DOES run.
                        ' This probably should cause the server to detect a lost dial-up connection with the client from CoCo.
                    End Try
                End If

        End Select
    End Sub

    Public Sub ReadDrivePakSector(ByVal fn As String, ByVal lsn As UInt32, ByVal totalbytes As UInt16)
        Dim x(0 To totalbytes - 1) As Byte
        Try
            sp = lsn * 512
            Dim fs As New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.None, 1, FileOptions.RandomAccess)
            fs.Seek(sp, SeekOrigin.Begin)
            fs.Read(x, 0, totalbytes)
            fs.Close()
            Ser.Write(x, 0, totalbytes)
        Catch ex As Exception
            WriteStatus(ex.Message)
            Ser.Write(StrDup(totalbytes, Chr(255)))
        End Try
    End Sub

    Public Sub WriteDrivePakSector(ByVal fn As String, ByVal lsn As UInt32, ByVal sector() As Byte)
        Try
            sp = lsn * 512
            Dim fs As New FileStream(fn, FileMode.Open, FileAccess.Write, FileShare.None, 1, FileOptions.RandomAccess)
            fs.Seek(sp, SeekOrigin.Begin)
            fs.Write(sector, 0, sector.Length)
            fs.Close()
            Ser.Write(UDRIVE_ACK)
        Catch ex As Exception
            WriteStatus(ex.Message)
            Ser.Write(UDRIVE_NAK)
        End Try
    End Sub

    Private Sub ProcessModemCmd(ByVal CmdStr As String)

        ' The serial port receives a command string. Break it down into individual commands
        ' and process them.

        ' The command string can be many individual commands (or command parameters) that need to 
        ' be separated out into individual bytes or complete commands or strings of numbers.

        ' ATD, where [x] is a 12-digit "dotted decimal" number or a host name, optionally followed by a port number.

        Dim MdmParam As String

        MdmErr = OK

        MdmCmdStr = MdmCmdStr & CmdStr

        ' Output entered text to display if Echo is set to enabled (true):
        If MdmEcho = ModemEcho.EchoOn Then Ser.Write(CmdStr)
        If Not MdmCmdStr.EndsWith(vbCr) Then Exit Sub ' Wait for the CR that ends the command.

        ' Strip all "+" characters out of the command string.
        MdmCmdStr = MdmCmdStr.Replace("+", "")

        ' Strip leading and trailing Cr's out of the command string.
        MdmCmdStr = MdmCmdStr.Trim(Chr(Keys.Enter))

        ' Check for prefix
        If Not MdmCmdStr.StartsWith("AT") Then
            ' Doesn't start with AT.
            MdmCmdStr = ""
            ModemError(ERR)
            Return
        End If
        ' Lone AT = OK
        If MdmCmdStr = "AT" Then
            ' Lone AT with nothing else. "OK" it.
            MdmCmdStr = ""
            ModemError(OK)
            Return
        End If

        ' 
        ' BEGIN MODEM CODE EMULATION 
        '
        If InStr(MdmCmdStr, "ATD ", CompareMethod.Binary) Or InStr(MdmCmdStr, "ATDT ", CompareMethod.Binary) Then
            GoDialOut(MdmCmdStr)
            MdmCmdStr = ""
            Return
        End If

        If InStr(MdmCmdStr, "ATI", CompareMethod.Binary) Then
            ' Return an identifier for CoCoNet.
            Ser.Write("Internet Modem Emulator v" & ver & " by Dale Hansen" & vbCr)
            Ser.Write("with CoCoNet by Mark Whitfield" & vbCr)
            MdmErr = OK
            MdmCmdStr = ""
        End If

        If InStr(MdmCmdStr, "AT&V", CompareMethod.Binary) Then
            ' Not working quite like the actual modem yet. But, it's a start.
            Ser.Write("This will be our &V display page." & vbCr)
            MdmErr = OK
            MdmCmdStr = ""
        End If

        If InStr(MdmCmdStr, "ATZ", CompareMethod.Binary) Then
            HangUp(True)
            MdmCmdMode = True
            MdmHookState = ModemHookState.OnHook
            MdmCmdStr = ""
        End If

        ' Process echo off/on. E[0-1].
        If InStr(MdmCmdStr, "E", CompareMethod.Binary) Then
            MdmParam = Mid(MdmCmdStr, (InStr(MdmCmdStr, "E", CompareMethod.Binary) + 1), 1)
            If Val(MdmParam) > 1 Then
                MdmErr = ERR
            Else
                MdmEcho = CType(Val(MdmParam), ModemEcho)
            End If
            MdmCmdStr = ""
        End If

        ' Check for disconnect.
        If InStr(MdmCmdStr, "H", CompareMethod.Binary) Then
            MdmParam = Mid(MdmCmdStr, (InStr(MdmCmdStr, "H", CompareMethod.Binary) + 1), 1)
            If Val(MdmParam) > 1 Then
                MdmErr = ERR
            Else
                MdmHookState = CType(Val(MdmParam), ModemHookState)
                HangUp(True)
            End If
            MdmCmdStr = ""
        End If

        ' Check for result codes on/off (quiet). Q[0-1].
        If InStr(MdmCmdStr, "Q", CompareMethod.Binary) Then
            MdmParam = Mid(MdmCmdStr, (InStr(MdmCmdStr, "Q", CompareMethod.Binary) + 1), 1)
            If Val(MdmParam) > 1 Then
                MdmErr = ERR
            Else
                MdmResultCodes = CType(Val(MdmParam), ModemResultCodes)
            End If
            MdmCmdStr = ""
        End If

        ' Set the ring mode. S0=[0-1].
        If InStr(MdmCmdStr, "S0", CompareMethod.Binary) Then ' Are we Always listening now?
            MdmParam = Mid(MdmCmdStr, (InStr(MdmCmdStr, "S0=", CompareMethod.Binary) + 3), 1)
            If Val(MdmParam) > 1 Then
                MdmErr = ERR
            Else
                MdmRingMode = CType(Val(MdmParam), ModemRingMode)
            End If
            MdmCmdStr = ""
        End If

        ' Check for verbose/numeric result codes. V[0-1].
        If InStr(MdmCmdStr, "V", CompareMethod.Binary) Then
            MdmParam = Mid(MdmCmdStr, (InStr(MdmCmdStr, "V", CompareMethod.Binary) + 1), 1)
            If Val(MdmParam) > 1 Then
                MdmErr = ERR
            Else
                MdmResultCodeFormat = CType(Val(MdmParam), ModemResultCodeFormat)
            End If
            MdmCmdStr = ""
        End If

        ModemError(MdmErr)

    End Sub

    Private Sub swGuardTimerFired(ByVal sender As Object, ByVal e As ElapsedEventArgs)

        ' If an escape sequence was received, this guard event fired.
        swGuardTimer.Stop()

        If Ser.BytesToRead < 1 Then ' Yeup. He wants to play.. Or quit!
            MdmCmdMode = True
            ModemError(OK)
        Else
            MdmCmdMode = False

            ' No, we actually didn't want to quit. Send the character that was [possibly] pending along now to the host.
            If TcpClt Is Nothing Then Exit Sub

            TcpClt.Send(XmtBuf, SerByt, SocketFlags.None)

        End If

    End Sub
#Region "CoCoNet Command String Processor (Colon Delimited)"

    Public Sub ProcessCoCoNetCommand(ByVal CmdStr As String)
        ' Collect each character in MdmCmdStr.
        ' If the string ends with a carriage return, then execute the COCONET command.
        ' Commands starting with ! are space-delimited, commands starting with @ are colon-delimited.
        ' Skip any command that doesn't exist.

        If MdmCmdStr.EndsWith(vbCr) Then
            ' Delimiter encountered.. Lone returns should not be happening based on the format of commands from the client.
            If MdmCmdStr.Equals(vbCr) Then
                Console.WriteLine("Lone CR received from CoCo")
                MdmCmdStr = ""
            Else
                MdmCmdStr = MdmCmdStr.Trim(Chr(Keys.Enter))
                If MdmCmdStr.StartsWith("!") Then
                    CoCoNetSpaceDelimited(MdmCmdStr)
                ElseIf MdmCmdStr.StartsWith("@") Then
                    CoCoNetColonDelimited(MdmCmdStr)
                End If

                ' Reset the string before exiting Sub
                MdmCmdStr = ""
            End If

        End If

    End Sub

    Private Sub CoCoNetColonDelimited(ByVal sCmd As String)
        ' All commands in this sub use colon-delimited command strings (@ and a command name).
        WriteStatus("Colon-delimited command: " & sCmd)
        Dim i As Integer
        Dim Fields() As String = Split(sCmd, "::")
        Dim vLen As Integer = -1 ' 0 based String() index <where we want to start>.
        For i = 0 To Fields.Length - 1
            If Fields(i) <> "" Then
                vLen += 1
                Fields(vLen) = Fields(i)
            End If
        Next
        ReDim Preserve Fields(vLen)

        ' Fields(0) = The command.
        ' Process the command. The action taken is based on the value of Fields(0).
        Select Case Fields(0)

            Case "@DRIVE"
                Try
                    Dim drivenum As Double = Val(Fields(1))
                    Dim drivepathandfilename As String = Fields(2)
                    ' Mount Drive
                    MountCoCoNetDisk(drivenum, drivepathandfilename, True)
                Catch ex As Exception
                    Ser.Write("E") ' No such drive, or no path.
                End Try

            Case "@OPENFILE"
                Dim output(0 To 3) As Byte
                output(0) = &H0
                output(1) = &H0
                output(2) = &H0
                output(3) = &H0
                Try
                    Dim filename As String = Fields(1)

                    filename = filename.Replace(Chr(34), " "c)
                    filename = filename.Trim

                    Dim FileKey As String = ""
                    If filename.ToLower.StartsWith("http://") Then
                        ' We'll handle the output
                        FileKey = Path.GetTempFileName
                        SaveHTTPFile(filename, FileKey)
                    ElseIf filename.ToLower.StartsWith("ftp://") Then
                        ' We'll handle the output
                        FileKey = Path.GetTempFileName
                        SaveFTPFile(filename, FileKey)
                    Else
                        FileKey = filename
                    End If
                    FileForCoCo = FileKey

                    ' Find out how many bytes the file is.
                    ' Variable containing the file's length in bytes.
                    Dim flen As UInt32
                    Dim fileinf As New FileInfo(FileKey)
                    If File.Exists(FileKey) Then
                        flen = CUInt(fileinf.Length)
                        output = BitConverter.GetBytes(flen) 'convert 64 to 0,0,0,64
                    End If
                Catch ex As Exception
                    ' No file named: it has no bytes.
                End Try

                ' Place the array back into the binary stream as CoCoNet understands it.
                Dim h As Integer
                For h = 3 To 0 Step -1
                    Ser.Write(CStr(output(h)))
                Next
            Case "@SAVER"
                ' @SAVER::1::MYFILE::L
                ' Message format (ignore the line feed/carriage return):
                ' @SAVER::local_drv_number::source_filename_or_url::cocofilename::ftype
                '
                ' The source file may be a local file or a file downloaded by HTTP or FTP.
                ' Send Back Complete Payload
                Try
                    Console.WriteLine(Fields)
                    Dim drivenumD As Integer = CInt(Val(Fields(1)))
                    If drivenumD > 3 Then Ser.Write("E") : Exit Sub ' Don't mount a disk!
                    Dim srcfn_CoCo As String = Fields(2)
                    Console.WriteLine(srcfn_CoCo)
                    srcfn_CoCo = srcfn_CoCo.Replace(Chr(34), " "c)
                    srcfn_CoCo = srcfn_CoCo.Trim
                    Dim cocofn As String = Fields(3)
                    cocofn = cocofn.Replace(Chr(34), " "c)
                    cocofn = cocofn.Trim
                    If cocofn.Length < 2 Or cocofn.Length > 12 Or Not cocofn.Contains(".") Then Ser.Write("E") : Exit Sub ' DOS file chars 1-12 "NAME.EXT"
                    Dim ftype As String = Fields(4)
                    ftype = ftype.Replace(Chr(34), " "c)
                    ftype = ftype.Trim
                    Dim imgtoolftype As String = " --ftype=binary --ascii=binary"
                    Select Case ftype
                        Case "M"
                            imgtoolftype = " --ftype=binary --ascii=binary"
                        Case "B"
                            imgtoolftype = " --ftype=basic --ascii=binary"
                        Case "L"
                            ' Save as ascii option for imgtool
                            imgtoolftype = " --ftype=basic --ascii=ascii --filter=ascii"
                        Case "D"
                            imgtoolftype = " --ftype=data --ascii=binary"
                        Case "A"
                            ' Save as ascii option for imgtool
                            imgtoolftype = " --ftype=data --ascii=ascii --filter=ascii"
                    End Select
                    ' Download files from a website or FTP server if a URL was given.
                    Dim realsourcefn As String = Path.GetTempFileName
                    If srcfn_CoCo.ToLower.StartsWith("http://") Then
                        ' We'll handle the output
                        SaveHTTPFile(srcfn_CoCo, realsourcefn)
                        ' Kinda shaky, but it works....
                        srcfn_CoCo = realsourcefn
                    ElseIf srcfn_CoCo.ToLower.StartsWith("ftp://") Then
                        ' We'll handle the output
                        SaveFTPFile(srcfn_CoCo, realsourcefn)
                        ' Kinda shaky, but it works....
                        srcfn_CoCo = realsourcefn
                    End If
                    ' Quote everything to pass spaces properly.
                    If File.Exists(srcfn_CoCo) Then
                        ' Delete any file that's there first
                        sCmd = """" & AppPath & "imgtool.exe"" del coco_jvc_rsdos """ & DrivePath(drivenumD) & _
                                  """ """ & cocofn & """"
                        Console.WriteLine(sCmd)
                        Shell(sCmd, vbHide, True)

                        ' Save the file to the CoCo
                        sCmd = """" & AppPath & "imgtool.exe"" put coco_jvc_rsdos """ & DrivePath(drivenumD) & _
                                  """ """ & srcfn_CoCo & """ """ & cocofn & """" & imgtoolftype
                        Shell(sCmd, vbHide, True)
                        Ser.Write("0")
                    Else
                        Ser.Write("E")
                    End If
                Catch ex As Exception
                    Ser.Write("E")
                End Try

        End Select
    End Sub

    Private Sub CoCoNetSpaceDelimited(ByVal sCmd As String)
        ' All commands in this sub use space-delimited command strings (usually ! and a command name).
        WriteStatus(sCmd)
        Dim i As Integer
        Dim Fields() As String = Split(sCmd, " ")
        Dim vLen As Integer = -1 ' 0 based String() index <where we want to start>.

        For i = 0 To Fields.Length - 1
            If Fields(i) <> "" Then
                vLen += 1
                Fields(vLen) = Fields(i)
            End If
        Next
        ReDim Preserve Fields(vLen)

        ' Fields(0) = The command.
        ' Process the command. The action taken is based on the value of Fields(0).
        Select Case Fields(0)

            Case "!STATUS"
                ' Send COCONET ACK
                Ser.Write("0")
                Console.WriteLine("Server has sent COCONET_ACK to client.")

            Case "!GETHOSTIP"
                ' return this host's IP number as a string.
                Dim sHostName As String
                Dim sIPAddress As String
                sHostName = System.Net.Dns.GetHostName
                sIPAddress = System.Net.Dns.GetHostEntry(sHostName).AddressList(0).ToString
                Console.WriteLine("IP Address: " & sIPAddress)
                Ser.Write(sIPAddress & Chr(0))

            Case "!GETHOSTNAME"

                Dim sHostName As String
                sHostName = System.Net.Dns.GetHostName
                Ser.Write(sHostName & Chr(0))
                Console.WriteLine("Host Name: " & sHostName)

            Case "!GETTIME"
                ' Return the current time on this WIN32 server.
                Dim sNow As String = DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString
                Ser.Write(sNow & Chr(0))

            ' ******************************************** H D B - D O S   CoCoNet Emulation ***************************************
            Case "!BLKI$" '...Block System I/O
                ' Returns sector data in Little Endian ordering
                Try
                    Dim pos As Double = Val("&H" & Fields(1))
                    Dim fileinf As New FileInfo(FileForCoCo)
                    If fileinf.Exists Then
                        Dim FileTempData As New FileStream(FileForCoCo, FileMode.Open, FileAccess.Read, FileShare.None, 1, FileOptions.RandomAccess)
                        Dim imagesize As UInt32 = FileTempData.Length
                        'Round the size up to the next multiple of 256.
                        imagesize += (256 - (imagesize Mod 256))
                        Dim tot_sector_num As UInt32 = imagesize \ 256
                        Array.Clear(SectorBuffer, 0, SectorBuffer.Length)
                        If pos < tot_sector_num Then
                            FileTempData.Seek(pos * 256, SeekOrigin.Begin)
                            FileTempData.Read(SectorBuffer, 0, 256)
                        ElseIf pos = tot_sector_num - 1 Then
                            FileTempData.Seek(pos * 256, SeekOrigin.Begin)
                            FileTempData.Read(SectorBuffer, 0, FileTempData.Length Mod 256)
                        End If
                        FileTempData.Close()

                        ' Send entire sector, zero filling any bytes read past the EOF
                        Ser.Write(SectorBuffer, 0, 256)
                    Else
                        Ser.Write(StrDup(256, Chr(0))) ' Return nulls if image file doesn't exist
                    End If

                Catch ex As Exception
                    Ser.Write("E")
                End Try
            ' ******************************************** H D B - D O S   CoCoNet Emulation ***************************************
            Case "!BYTI$" '...Byte System I/O
                ' Returns the byte in the disk image offset by the passed offset value
                Dim RetByte As Byte = 0
                Try
                    Dim byteoffset As Double = Val("&H" & Fields(1))
                    Dim fileinf As New FileInfo(FileForCoCo)
                    If fileinf.Exists Then ' Check first to see if the file is there (save memory)
                        Dim FileTempDataB As New FileStream(FileForCoCo, FileMode.Open, FileAccess.Read, FileShare.None, 1, FileOptions.RandomAccess)
                        ' Find out if the requested byte is within the bounds of the image
                        If byteoffset < FileTempDataB.Length Then
                            FileTempDataB.Seek(byteoffset, SeekOrigin.Begin)
                            RetByte = FileTempDataB.ReadByte
                        End If
                        FileTempDataB.Close()
                    End If
                    Ser.Write(CStr(RetByte))
                Catch ex As Exception
                    Ser.Write("E")
                End Try
            ' ******************************************** H D B - D O S   CoCoNet Emulation ***************************************
            Case "!DSKI$" ' Read a sector into the server's sector buffer
                ' Passes back a request of 256 bytes, always
                Try
                    drivenum = Val(Fields(1))
                    tracknum = Val(Fields(2))
                    sectornum = Val(Fields(3))
                    ' New Logical sector number
                    lsn = tracknum * 18 + sectornum - 1

                    sp = lsn * 256
                    ' Pass the sector to the CoCo specified by the LSN.

                    Dim fs As New FileStream(DrivePath(drivenum), FileMode.Open, FileAccess.Read, FileShare.None, 1, FileOptions.RandomAccess)
                    fs.Seek(sp, SeekOrigin.Begin)
                    fs.Read(SectorBuffer, 0, 256)
                    fs.Close()

                    Ser.Write(SectorBuffer, 0, 256)
                Catch
                    'pass back a blank sector
                    Ser.Write(StrDup(256, Chr(0)))
                End Try

            Case "!LSNR" ' Read a sector into the server's sector buffer
                ' Passes back a request of 256 bytes, always
                Try
                    drivenum = Val("&H" & Fields(1))
                    lsn = Val("&H" & Fields(2))

                    sp = lsn * 256
                    ' Pass the sector to the CoCo specified by the LSN.
                    Ser.DiscardOutBuffer()
                    Dim fs As New FileStream(DrivePath(drivenum), FileMode.Open, FileAccess.Read, FileShare.None, 1, FileOptions.RandomAccess)
                    fs.Seek(sp, SeekOrigin.Begin)
                    fs.Read(SectorBuffer, 0, 256)
                    fs.Close()

                    Ser.Write(SectorBuffer, 0, 256)
                Catch
                    Ser.Write(StrDup(256, Chr(0)))
                End Try

            Case "!DSKO$" ' Write a sector from the CoCo into the disk image
                ' Receives 256 bytes, always
                Try
                    drivenum = Val(Fields(1))
                    tracknum = Val(Fields(2))
                    sectornum = Val(Fields(3))
                    ' New Logical sector number
                    lsn = tracknum * 18 + sectornum - 1
                    ' Seek the sector within the disk image
                    sp = lsn * 256
                    Dim p As Integer = 0
                    While p <= 255
                        ' Decode the hex sector data sent by the CoCo.
                        SectorBuffer(p) = CByte(Val("&H" & Mid(Fields(4), (p * 2) + 1, 2)))
                        p += 1
                    End While
                    Ser.DiscardOutBuffer()
                    Dim fs As New FileStream(DrivePath(drivenum), FileMode.Open, FileAccess.Write, FileShare.None, 1, FileOptions.RandomAccess)
                    fs.Seek(sp, SeekOrigin.Begin)
                    fs.Write(SectorBuffer, 0, 256)

                    fs.Close()
                    Ser.Write("0") ' Return success ACK
                Catch ex As Exception
                    Console.WriteLine("Error while receiving sector from client")
                    Ser.Write("E")
                End Try
            Case "!LSNW" ' Write a sector from the CoCo into the disk image
                ' Receives 256 bytes, always
                Try
                    drivenum = Val("&H" & Fields(1))
                    lsn = Val("&H" & Fields(2))
                    ' Seek the sector within the disk image
                    sp = lsn * 256
                    Console.WriteLine(drivenum, lsn, sp)
                    Dim p As Integer = 0
                    While p <= 255
                        ' Decode the hex sector data sent by the CoCo.
                        SectorBuffer(p) = CByte(Val("&H" & Mid(Fields(3), (p * 2) + 1, 2)))
                        p += 1
                    End While

                    Dim fs As New FileStream(DrivePath(drivenum), FileMode.Open, FileAccess.Write, FileShare.None, 1, FileOptions.RandomAccess)
                    fs.Seek(sp, SeekOrigin.Begin)
                    fs.Write(SectorBuffer, 0, 256)
                    fs.Close()
                    Ser.Write("0") ' Return success ACK
                Catch ex As Exception
                    Console.WriteLine("Error while receiving sector from client")
                    Console.WriteLine(ex.Message)
                    Ser.ReadExisting()
                    Ser.Write("E")
                End Try
        End Select
    End Sub

    Private Sub MountCoCoNetDisk(ByVal drivenum As Integer, ByVal dskpath As String, ByVal ErrorReport As Boolean)
        Dim diskmounted As Boolean = False
        ' Also assume that drivenum will never be >4.
        dskpath = dskpath.Replace(Chr(34), " "c) ' Strip Quotes. Apostrophes: Chr(39). Quote: Chr(34).
        dskpath = dskpath.Trim ' Strip leading and trailing spaces.
        If dskpath.ToLower.StartsWith("http://") Then
            Dim diskimage As String = Path.GetTempFileName
            SaveHTTPFile(dskpath, diskimage)
            If File.Exists(diskimage) Then
                ' Use downloaded temp file as our sector source. Everything below should work just fine.
                DrivePath(drivenum) = diskimage
                diskmounted = True
                WriteStatus("Mounted internet-hosted virtual disk: " & diskimage)
            Else
                WriteStatus("File doesn't exist: " & dskpath)
            End If
        ElseIf dskpath.ToLower.StartsWith("ftp://") Then
            Dim diskimage As String = Path.GetTempFileName
            SaveFTPFile(dskpath, diskimage)
            If File.Exists(diskimage) Then
                ' Use downloaded temp file as our sector source. Everything below should work just fine.
                DrivePath(drivenum) = diskimage
                diskmounted = True
                WriteStatus("Mounted internet-hosted virtual disk: " & diskimage)
            Else
                WriteStatus("File doesn't exist: " & dskpath)
            End If
        Else
            If Not dskpath.Contains(":\") Then dskpath = AppPath & dskpath
            If File.Exists(dskpath) Then
                DrivePath(drivenum) = dskpath
                WriteStatus("Mounted on virtual DRIVE " & drivenum & ": " & dskpath)
                diskmounted = True
            Else
                WriteStatus("File doesn't exist: " & dskpath)
            End If
        End If ' URLs

        If Ser.IsOpen Then
            If ErrorReport Then
                If diskmounted Then
                    Ser.Write("0")
                Else
                    Ser.Write("E")
                End If
            End If
        End If
    End Sub

    Private Sub SaveHTTPFile(ByVal url As String, ByVal SaveFile As String)
        Dim wrp As HttpWebResponse = Nothing
        Dim bw As BinaryWriter = Nothing
        Try
            Dim wrq As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            wrp = CType(wrq.GetResponse(), HttpWebResponse)
            ' Stream object called "stream."
            Dim stream As Stream = wrp.GetResponseStream()
            Dim ldata(0 To 4096) As Byte
            Dim bytes As Integer

            ' Wipe any existing file from disk.
            If File.Exists(SaveFile) Then
                File.Delete(SaveFile)
            End If

            Dim FsDown As New FileStream(SaveFile, FileMode.CreateNew)
            ' Create a Binary Writer object (writer) attached to the FileStream object.
            bw = New BinaryWriter(FsDown)

            Do
                ' As long as there is data to be read (bytes need not always be 4096)
                bytes = stream.Read(ldata, 0, 4096)
                If bytes > 0 Then
                    ' Write the data to file
                    bw.Write(ldata, 0, bytes)
                End If
            Loop While bytes > 0
            bw.Close()

        Catch oops As Exception
            ' A failed download leaves no file, so that it is not taken for the one asked for.
            If bw IsNot Nothing Then bw.Close()
            File.Delete(SaveFile)
        Finally
            If wrp IsNot Nothing Then wrp.Close()
        End Try

    End Sub

    Private Sub SaveFTPFile(ByVal url As String, ByVal SaveFile As String)
        Dim wrp As FtpWebResponse = Nothing
        Dim bw As BinaryWriter = Nothing
        Try
            Dim wrq As FtpWebRequest = CType(WebRequest.Create(url), FtpWebRequest)

            wrp = CType(wrq.GetResponse(), FtpWebResponse)
            ' Stream object called "stream."
            Dim stream As Stream = wrp.GetResponseStream()
            Dim ldata(0 To 4096) As Byte
            Dim bytes As Integer

            ' Wipe any existing file from disk.
            If File.Exists(SaveFile) Then
                File.Delete(SaveFile)
            End If

            Dim FsDown As New FileStream(SaveFile, FileMode.CreateNew)
            ' Create a Binary Writer object (writer) attached to the FileStream object.
            bw = New BinaryWriter(FsDown)

            Do
                ' As long as there is data to be read (bytes need not always be 4096)
                bytes = stream.Read(ldata, 0, 4096)
                If bytes > 0 Then
                    ' Write the data to file
                    bw.Write(ldata, 0, bytes)
                End If
            Loop While bytes > 0
            bw.Close()

        Catch oops As Exception
            ' A failed download leaves no file, so that it is not taken for the one asked for.
            If bw IsNot Nothing Then bw.Close()
            File.Delete(SaveFile)
        Finally
            If wrp IsNot Nothing Then wrp.Close()
        End Try

    End Sub

    Private Sub ModemError(ByVal code As Integer)
        ' Send the reply back to the user's screen and log the reply into the log file.
        If MdmResultCodes = ModemResultCodes.Enabled Then

            If MdmResultCodeFormat = ModemResultCodeFormat.Text Then
                WriteStatus("MdmErrCode: " & MdmErrorCode(code))
                Ser.Write(vbCr & MdmErrorCode(code))
                If code = CONNECT Then Ser.Write(" " & MdmBaud)
                Ser.Write(vbCr)
            Else
                Ser.Write(vbCr & code & vbCr)
                WriteStatus("MdmErrCode: " & code)
            End If

        End If
    End Sub

    Private Sub GoDialOut(ByVal cmd As String)

        ' Displays error codes over Com port

        ' Parse the command string.
        cmd = cmd.Replace("ATDT ", "").Trim
        cmd = cmd.Replace("ATD ", "").Trim
        cmd = cmd.Trim(Chr(Keys.Enter)) ' Remove leading/trailing carriage returns in a string.
        ' Translate commas and spaces to colons.
        cmd = cmd.Replace(",", ":")
        cmd = cmd.Replace(" ", ":")

        Dim port As Integer
        If cmd.Contains(":") Then
            port = CInt(Val(Mid(cmd, (InStr(cmd, ":") + 1))))
            cmd = cmd.Remove(cmd.IndexOf(":"))
        Else
            port = 23
        End If
        Dim allDigits As Boolean = True
        Dim i As Integer

        ' If it's a name without dots,
        If Not cmd.Contains(".") Then
            ' Is the command just a 12-digit IP number string (no periods)?
            If (Len(cmd) = 12) Then
                For i = 1 To 12
                    If Not (Mid(cmd, i, 1) >= "0" And (Mid(cmd, i, 1) <= "9")) Then
                        allDigits = False
                        Exit For
                    End If
                Next i
                If allDigits Then
                    ' Turn it into a dotted IP number
                    cmd = cmd.Insert(9, ".")
                    cmd = cmd.Insert(6, ".")
                    cmd = cmd.Insert(3, ".")
                End If
            End If
        End If

        ' Convert the name as presented to a valid IP address.
        Dim hostIP As System.Net.IPAddress
        Dim dialHost As String
        Try
            ' Retrieve the remote IP address.
            hostIP = System.Net.Dns.GetHostEntry(cmd).AddressList(0)
            Try
                ' See if we can revert the IP address, if present, into a name that's something other than the IP address.
                dialHost = System.Net.Dns.GetHostEntry(hostIP).HostName
            Catch
                ' We didn't get a name. Make it equal to the IP address.
                dialHost = cmd
            End Try
            ' Alert the user we will be dialing out.
            WriteStatus("Dialing: " & dialHost & " (" & hostIP.ToString & ") on port " & port.ToString)

        Catch ex As SocketException

            WriteStatus("Error dialing " & cmd & ":" & port.ToString)
            WriteStatus("Error message:" & ex.Message)
            ModemError(NO_DIAL_TONE)
            Return

        End Try
        MdmCmdMode = False
        Dim remoteipe As IPEndPoint = New IPEndPoint(hostIP, port)
        Try
            TcpClt = New Socket(hostIP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            TcpClt.BeginConnect(remoteipe, New AsyncCallback(AddressOf DialOutConnected), TcpClt)
        Catch ex As SocketException
            ModemError(NO_DIAL_TONE)
            WriteStatus(ex.Message)
        End Try

    End Sub
    Private Sub DialOutConnected(ByVal ar As IAsyncResult)
        If ar.AsyncState IsNot TcpClt Then Return ' Hung up before the call was answered.
        Try
            TcpClt.EndConnect(ar)
        Catch ex As SocketException
            WriteStatus(ex.Message)
            TcpClt.Close()
            TcpClt = Nothing
            MdmCmdMode = True
            ModemError(NO_ANSWER)
            Return
        End Try
        ' Connected. CONNECT returned to user.
        WriteStatus("Connection established.") 'display in server window for now
        ModemError(CONNECT)
        TcpClt.BeginReceive(RcvBuf, 0, RcvBuf.Length, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), RcvBuf)
    End Sub


#End Region

End Module
