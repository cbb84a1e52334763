' Starts a built server as the README does, from its own copy of the output folder: a socat pty
' pair whose near end is ./COM1 and whose far end ./COCO stands in for the CoCo, then
' `mono CoCoNet.exe` with MONO_IOMAP=all (under the display that xvfb-run gives the test run).
' The tests talk to the server through ./COCO, and end what they started by its process id.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public NotInheritable Class Coco
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "coco-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Received As New List(Of Byte)
    Private ReadOnly Output As New StringBuilder
    Private Socat, Server As Process
    Private LineIn, LineOut As FileStream

    ' Program 1 is src/coconet.vb, program 2 is src/Coconet.2.vb.
    Public Sub New(program As Integer)
        Dim built As String = Path.Combine(Root, If(program = 1, "src", "Coconet.2"), "bin", "Debug", "net48")
        Directory.CreateDirectory(Folder)
        For Each f As String In Directory.GetFiles(built)
            File.Copy(f, PathOf(Path.GetFileName(f)))
        Next
    End Sub

    ' The arguments that keep each program from asking at the console (program 1 in CoCoNet mode,
    ' or in Modem mode when mode is 0).
    Public Shared Function Settings(program As Integer, Optional tcpPort As Integer = 0, Optional mode As Integer = 1) As String
        If tcpPort = 0 Then tcpPort = FreePort()
        If program = 1 Then Return "SERVERMODE=" & mode & " SERPORT=1 SERBAUD=9600 SERSTOPBITS=1 TCPPORT=" & tcpPort
        Return "COMPORT=1 BAUD=9600 STOPBITS=1 TCPPORT=" & tcpPort
    End Function

    Public Function PathOf(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ' Starts the serial line and the server, writes answers to its console, and waits for a line.
    Public Sub Start(args As String, Optional until As String = "Opening COM", Optional answers As String = Nothing)
        Socat = Run("socat", "pty,raw,echo=0,link=COM1 pty,raw,echo=0,link=COCO")
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        While Not File.Exists(PathOf("COCO")) AndAlso DateTime.Now < deadline
            Thread.Sleep(50)
        End While
        LineIn = New FileStream(PathOf("COCO"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        LineOut = New FileStream(PathOf("COCO"), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim reader As New Thread(AddressOf Listen) With {.IsBackground = True}
        reader.Start()
        Server = Run("mono", "CoCoNet.exe " & args)
        If answers IsNot Nothing Then Answer(answers)
        WaitForOutput(until)
        Thread.Sleep(1000)
    End Sub

    Private Function Run(program As String, args As String) As Process
        Dim info As New ProcessStartInfo(program, args) With {.WorkingDirectory = Folder,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.Environment("MONO_IOMAP") = "all"
        Dim p As New Process With {.StartInfo = info}
        Dim keep As DataReceivedEventHandler = Sub(sender, e)
                                                   SyncLock Output
                                                       Output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        AddHandler p.OutputDataReceived, keep
        AddHandler p.ErrorDataReceived, keep
        p.Start()
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    Private Sub Listen()
        Dim buf(4095) As Byte
        Do
            Dim n As Integer
            Try
                n = LineIn.Read(buf, 0, buf.Length)
            Catch ex As IOException
                Return
            End Try
            If n <= 0 Then Return
            SyncLock Received
                Received.AddRange(buf.Take(n))
            End SyncLock
        Loop
    End Sub

    ' Writes a line to the server's console (its standard input stays open otherwise).
    Public Sub Answer(text As String)
        Server.StandardInput.WriteLine(text)
        Server.StandardInput.Flush()
    End Sub

    Public Function HasExited(seconds As Integer) As Boolean
        Return Server.WaitForExit(seconds * 1000)
    End Function

    Public ReadOnly Property Console As String
        Get
            SyncLock Output
                Return Output.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub WaitForOutput(text As String)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
        While Not Console.Contains(text)
            If DateTime.Now > deadline Then Throw New TimeoutException("no """ & text & """ in: " & Console)
            Thread.Sleep(50)
        End While
    End Sub

    Public Sub Send(bytes As Byte())
        LineOut.Write(bytes, 0, bytes.Length)
        LineOut.Flush()
    End Sub

    Public Sub Send(text As String)
        Send(Encoding.Latin1.GetBytes(text))
    End Sub

    ' Waits for count bytes from the server and takes them.
    Public Function Receive(count As Integer) As Byte()
        Dim deadline As DateTime = DateTime.Now.AddSeconds(15)
        Do
            SyncLock Received
                If Received.Count >= count Then
                    Dim bytes As Byte() = Received.GetRange(0, count).ToArray()
                    Received.RemoveRange(0, count)
                    Return bytes
                End If
                If DateTime.Now > deadline Then Throw New TimeoutException("wanted " & count & " bytes, got """ & Encoding.Latin1.GetString(Received.ToArray()) & """")
            End SyncLock
            Thread.Sleep(20)
        Loop
    End Function

    Public Function ReceiveText(count As Integer) As String
        Return Encoding.Latin1.GetString(Receive(count))
    End Function

    ' Takes what the server sends up to and including last.
    Public Function ReceiveUntil(last As String) As String
        Dim text As String = ""
        Do
            text &= ReceiveText(1)
        Loop Until text.EndsWith(last, StringComparison.Ordinal)
        Return text
    End Function

    ' Sends a command and its CR, and takes count bytes of answer.
    Public Function Ask(command As String, count As Integer) As String
        Send(command & vbCr)
        Return ReceiveText(count)
    End Function

    ' Waits a while, and takes whatever the server sent meanwhile.
    Public Function Rest(Optional milliseconds As Integer = 1500) As String
        Thread.Sleep(milliseconds)
        SyncLock Received
            Dim text As String = Encoding.Latin1.GetString(Received.ToArray())
            Received.Clear()
            Return text
        End SyncLock
    End Function

    ' Makes an empty RS-DOS disk image in the folder with Debian's imgtool.
    Public Function MakeDisk(name As String) As String
        Using p As Process = Process.Start("imgtool", "create coco_jvc_rsdos " & PathOf(name))
            p.WaitForExit()
        End Using
        Return PathOf(name)
    End Function

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' Serves content at the URL it returns, on 127.0.0.1, until the listener is disposed.
    Public Shared Function ServeHttp(content As Byte(), ByRef url As String) As HttpListener
        url = "http://127.0.0.1:" & FreePort() & "/"
        Dim web As New HttpListener
        web.Prefixes.Add(url)
        web.Start()
        Dim serve As New Thread(Sub()
                                    Try
                                        Do
                                            Dim ctx As HttpListenerContext = web.GetContext()
                                            ctx.Response.ContentLength64 = content.Length
                                            ctx.Response.OutputStream.Write(content, 0, content.Length)
                                            ctx.Response.Close()
                                        Loop
                                    Catch ex As Exception
                                        ' stopped
                                    End Try
                                End Sub) With {.IsBackground = True}
        serve.Start()
        url &= "file.bin"
        Return web
    End Function

    ' Serves folder over FTP on 127.0.0.1 (anonymous, Debian's pyftpdlib) until the process is
    ' ended; url is where the folder is.
    Public Shared Function ServeFtp(folder As String, ByRef url As String) As Process
        Dim port As Integer = FreePort()
        url = "ftp://127.0.0.1:" & port & "/"
        Dim ftp As Process = Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -d " & folder)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        Do
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Return ftp
            Catch ex As SocketException When DateTime.Now < deadline
                Thread.Sleep(100)
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In {Server, Socat}
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
            p?.WaitForExit()
        Next
        LineIn?.Dispose()
        LineOut?.Dispose()
        Directory.Delete(Folder, True)
    End Sub

End Class
