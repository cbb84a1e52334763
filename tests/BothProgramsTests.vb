' Jobs that both programs offer: program 1 in Modem or CoCoNet mode, program 2 in its one command mode.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' Drives each program, given as 1 or 2 in every theory, through the jobs both offer, by acting as
''' the CoCo on the serial line through Coco and, where a call is involved, as the far TCP end.
''' Modem results come back as a digit between CRs: 0 for a command, 1 for a connect, 3 when a call
''' drops, and other digits for failed dials. The ! and @ commands answer a single character,
''' fixed-width digits, a raw 256-byte sector, or text ending in NUL.
''' </summary>
Public Class BothProgramsTests

    <Theory, InlineData(1), InlineData(2)>
    Public Sub DialOut_NegotiatesCarriesDataAndHangsUp_FailedDialsLeaveTheLineFree(program As Integer)
        ' The fake BBS listens on a port the system picks, and its number is read back from
        ' LocalEndpoint to build the dial string.
        Dim bbs As New TcpListener(IPAddress.Loopback, 0)
        bbs.Start()
        Dim port As Integer = Coco.FreePort()
        Using coco As New Coco(program)
            ' Mode 0 puts program 1 in Modem mode, and LINESIZE=40 is the width that comes back in
            ' the window-size report below.
            coco.Start(Coco.Settings(program, port, 0) & " LINESIZE=40")
            coco.Send("ATD 127.0.0.1:" & CType(bbs.LocalEndpoint, IPEndPoint).Port & vbCr)
            Using peer As TcpClient = bbs.AcceptTcpClient(), s As NetworkStream = peer.GetStream()
                s.ReadTimeout = 10000
                Assert.Equal(vbCr & "1" & vbCr, coco.ReceiveText(3))
                ' IAC DO NAWS, IAC DO cut off from its ECHO by a pause, and a line of text
                s.Write(New Byte() {255, 253, 31, 255, 253})
                ' The pause makes IAC DO arrive apart from its option byte, the 1 at the start of
                ' the next write, so the server has to hold an unfinished telnet command across
                ' reads.
                Threading.Thread.Sleep(500)
                s.Write(New Byte() {1}.Concat(Encoding.ASCII.GetBytes("WELCOME" & vbCr)).ToArray())
                Dim replies(14) As Byte
                ' That is 15 bytes: 3 for WILL NAWS, 9 for the subnegotiation and 3 for WONT ECHO.
                s.ReadExactly(replies)
                ' WILL NAWS, the window size (40 by 24), WONT ECHO
                Assert.Equal(New Byte() {255, 251, 31, 255, 250, 31, 0, 40, 0, 24, 255, 240, 255, 252, 1}, replies)
                ' The telnet bytes are taken out of the stream, so only the text reaches the CoCo.
                Assert.Equal("WELCOME" & vbCr, coco.ReceiveText(8))
                s.Write(Encoding.ASCII.GetBytes("AGAIN" & vbCr))
                Assert.Equal("AGAIN" & vbCr, coco.ReceiveText(6))
                coco.Send("HI" & vbCr)
                Dim hi(2) As Byte
                s.ReadExactly(hi)
                Assert.Equal("HI" & vbCr, Encoding.ASCII.GetString(hi))
            End Using
            ' Closing the far end drops the call, and the modem reports 3 without being asked.
            Assert.Equal(vbCr & "3" & vbCr, coco.ReceiveText(3))
            ' FreePort stops its probe listener before returning, so nothing answers on that port
            ' and the dial answers 8; the host here is twelve digits with no dots.
            Assert.Equal(vbCr & "8" & vbCr, coco.Ask("ATDT 127000000001:" & Coco.FreePort(), 3))
            ' Names under .invalid never resolve, and that failed dial answers 6.
            Assert.Equal(vbCr & "6" & vbCr, coco.Ask("ATD nosuchhost.invalid:23", 3))
            ' After both failed dials an incoming call on the server's TCP port still connects
            ' with 1, so neither failure left the line taken.
            Using caller As New TcpClient("127.0.0.1", port)
                Assert.Equal(vbCr & "1" & vbCr, coco.ReceiveText(3))
            End Using
        End Using
        bbs.Stop()
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Answer_ConnectsACallerAndSendsTheNextTheBusyMessage(program As Integer)
        Dim port As Integer = Coco.FreePort()
        Using coco As New Coco(program)
            coco.Start(Coco.Settings(program, port, 0), "Listening for calls")
            Using caller As New TcpClient("127.0.0.1", port), s As NetworkStream = caller.GetStream()
                s.ReadTimeout = 10000
                Assert.Equal(vbCr & "1" & vbCr, coco.ReceiveText(3))
                s.Write(Encoding.ASCII.GetBytes("CALLER" & vbCr))
                Assert.Equal("CALLER" & vbCr, coco.ReceiveText(7))
                coco.Send("COCO" & vbCr)
                Dim got(4) As Byte
                s.ReadExactly(got)
                Assert.Equal("COCO" & vbCr, Encoding.ASCII.GetString(got))
                ' A second caller arrives while the first is still connected. ReadToEnd returns
                ' only once the server closes that socket, so the busy text has to be followed by
                ' a close.
                Using second As New TcpClient("127.0.0.1", port), r As New StreamReader(second.GetStream())
                    Assert.StartsWith("CoCoNet BBS is currently in use.", r.ReadToEnd())
                End Using
            End Using
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Escape_ReturnsToCommandModeAfterASecondOfSilenceThenATHHangsUp(program As Integer)
        Dim port As Integer = Coco.FreePort()
        Using coco As New Coco(program)
            coco.Start(Coco.Settings(program, port, 0), "Listening for calls")
            Using caller As New TcpClient("127.0.0.1", port), r As New StreamReader(caller.GetStream())
                Assert.Equal(vbCr & "1" & vbCr, coco.ReceiveText(3))
                caller.GetStream().Write(Encoding.ASCII.GetBytes("HELLO" & vbCr), 0, 6)
                Assert.Equal("HELLO" & vbCr, coco.ReceiveText(6))
                ' MORE follows this +++ after only 300 ms, well short of a second of silence, so
                ' the modem stays online and answers nothing.
                coco.Send("+++")
                Threading.Thread.Sleep(300)
                coco.Send("MORE")
                Assert.Equal("", coco.Rest())
                ' This +++ is followed by silence, so after about a second the modem drops to
                ' command mode and answers 0.
                coco.Send("+++")
                Assert.Equal(vbCr & "0" & vbCr, coco.ReceiveText(3))
                Assert.Equal(vbCr & "3" & vbCr, coco.Ask("ATH", 3))
                Assert.Equal("", coco.Rest())
                ' The caller gets every byte, both escapes included, because +++ is passed on as
                ' data. ReadToEnd ends when ATH closes the socket.
                Assert.Equal("+++MORE+++", r.ReadToEnd())
            End Using
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Status_HostAndTime_AnswerTextThenNul(program As Integer)
        Using coco As New Coco(program)
            coco.Start(Coco.Settings(program))
            ' !STATUS answers a lone 0 with no terminator, while the queries below end in NUL and
            ' so are read with ReceiveUntil.
            Assert.Equal("0", coco.Ask("!STATUS", 1))
            coco.Send("!GETHOSTNAME" & vbCr)
            Assert.Equal(Dns.GetHostName() & vbNullChar, coco.ReceiveUntil(vbNullChar))
            coco.Send("!GETTIME" & vbCr)
            ' The pattern needs the year from this machine's clock, a time shaped like h:mm:ss,
            ' and the closing NUL.
            Assert.Matches("^\S*" & DateTime.Now.Year & "\S* .*\d+:\d\d:\d\d.*\x00$", coco.ReceiveUntil(vbNullChar))
            coco.Send("!GETHOSTIP" & vbCr)
            Assert.True(IPAddress.TryParse(coco.ReceiveUntil(vbNullChar).TrimEnd(ChrW(0)), Nothing))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Drive_MountsLocalAndUrlImages_MissingOrBadAnswersE(program As Integer)
        Using coco As New Coco(program)
            coco.MakeDisk("disk0.dsk")
            ' 161280 bytes is 35 tracks of 18 sectors of 256. Because 251 does not divide 256,
            ' neighbouring sectors hold different bytes, so reading from a wrong offset would not
            ' match.
            Dim remote As Byte() = Enumerable.Range(0, 161280).Select(Function(i) CByte(i Mod 251)).ToArray()
            Directory.CreateDirectory(coco.PathOf("ftp"))
            File.WriteAllBytes(Path.Combine(coco.PathOf("ftp"), "remote.dsk"), remote)
            coco.Start(Coco.Settings(program))
            Assert.Equal("0", coco.Ask("@DRIVE::0::disk0.dsk", 1))
            ' A missing file, drive number 5, an empty name and a URL that nothing serves each
            ' answer E.
            Assert.Equal("E", coco.Ask("@DRIVE::1::nosuch.dsk", 1))
            Assert.Equal("E", coco.Ask("@DRIVE::5::disk0.dsk", 1))
            Assert.Equal("E", coco.Ask("@DRIVE::1::", 1))
            Assert.Equal("E", coco.Ask("@DRIVE::1::http://127.0.0.1:" & Coco.FreePort() & "/none.dsk", 1))
            ' Program 2 also takes DRIVE without the @.
            If program = 2 Then Assert.Equal("0", coco.Ask("DRIVE::1::disk0.dsk", 1))
            Dim url As String = Nothing
            ' ServeHttp adds file.bin to the URL. The listener is stopped before drive 2 is read
            ' at the end, so that read can only match if the mount fetched the image.
            Using web As HttpListener = Coco.ServeHttp(remote, url)
                Assert.Equal("0", coco.Ask("@DRIVE::2::" & url, 1))
            End Using
            Dim ftp As Process = Coco.ServeFtp(coco.PathOf("ftp"), url)
            Try
                ' Here url is the FTP folder's root, so none.dsk is missing there and answers E.
                Assert.Equal("E", coco.Ask("@DRIVE::3::" & url & "none.dsk", 1))
                Assert.Equal("0", coco.Ask("@DRIVE::3::" & url & "remote.dsk", 1))
            Finally
                ' Kill sits in Finally so the pyftpdlib process is ended even when an assert above
                ' fails.
                ftp.Kill()
            End Try
            ' Sectors count from 1 and a track holds 18, so track 17 sector 2 starts at
            ' (17*18+1)*256 = 307*256.
            coco.Send("!DSKI$ 2 17 2" & vbCr)
            Assert.Equal(remote.Skip(307 * 256).Take(256), coco.Receive(256))
            ' Drive 3 is the FTP copy of the same bytes; track 17 sector 3 is 308*256.
            coco.Send("!DSKI$ 3 17 3" & vbCr)
            Assert.Equal(remote.Skip(308 * 256).Take(256), coco.Receive(256))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Sectors_WrittenAreReadBack_DriveSettingMountsAtStart(program As Integer)
        Using coco As New Coco(program)
            Dim disk As String = coco.MakeDisk("disk0.dsk")
            coco.Start(Coco.Settings(program) & " DRIVE0=disk0.dsk")
            Dim sector As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(255 - i)).ToArray()
            Dim hex As String = String.Concat(sector.Select(Function(b) b.ToString("X2")))
            ' DSKO$ takes drive, track, sector and the 256 bytes as 512 hex digits, and answers 0.
            Assert.Equal("0", coco.Ask("!DSKO$ 0 5 3 " & hex, 1))
            coco.Send("!DSKI$ 0 5 3" & vbCr)
            Assert.Equal(sector, coco.Receive(256))
            ' LSNW and LSNR take a logical sector number in hex: 2A is 42, so the sector lands at
            ' 42*256 in the image.
            Assert.Equal("0", coco.Ask("!LSNW 0 2A " & hex, 1))
            coco.Send("!LSNR 0 2A" & vbCr)
            Assert.Equal(sector, coco.Receive(256))
            Dim image As Byte() = File.ReadAllBytes(disk)
            ' Track 5 sector 3 is (5*18+2)*256 = 23552 bytes into the image file.
            Assert.Equal(sector, image.Skip((5 * 18 + 2) * 256).Take(256))
            Assert.Equal(sector, image.Skip(&H2A * 256).Take(256))
            ' Nothing is mounted on drive 3 here, so the write answers E.
            Assert.Equal("E", coco.Ask("!DSKO$ 3 5 3 " & hex, 1))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub OpenFile_HandsLocalAndUrlFilesToBlkiAndByti(program As Integer)
        Using coco As New Coco(program)
            coco.MakeDisk("disk0.dsk")
            Dim data As Byte() = Enumerable.Range(1, 10).Select(Function(i) CByte(i)).ToArray()
            File.WriteAllBytes(coco.PathOf("data.bin"), data)
            coco.Start(Coco.Settings(program) & " DRIVE0=disk0.dsk")
            coco.Send("!DSKI$ 0 17 2" & vbCr) ' fills the sector buffer with the FAT's $FF bytes
            coco.Receive(256)
            ' The answer is the file's length in five digits: 10 bytes gives 00010.
            Assert.Equal("00010", coco.Ask("@OPENFILE::data.bin", 5))
            ' BYTI$ counts from 0, so byte 3 of 1..10 is 4; a byte past the end, such as 20,
            ' answers 0.
            Assert.Equal("4", coco.Ask("!BYTI$ 3", 1))
            Assert.Equal("0", coco.Ask("!BYTI$ 20", 1))
            coco.Send("!BLKI$ 0" & vbCr)
            ' The 10 bytes are followed by 246 zeros, not the $FF the DSKI$ left in the buffer, so
            ' the block is padded with zeros.
            Assert.Equal(data.Concat(New Byte(245) {}), coco.Receive(256))
            Dim url As String = Nothing
            Using web As HttpListener = Coco.ServeHttp(Encoding.ASCII.GetBytes("WEB"), url)
                ' A URL answers its length in four digits: WEB is 0003.
                Assert.Equal("0003", coco.Ask("@OPENFILE::" & url, 4))
            End Using
            ' Byte 1 of WEB is E, 69 in decimal.
            Assert.Equal("69", coco.Ask("!BYTI$ 1", 2))
            ' An empty name answers 0000.
            Assert.Equal("0000", coco.Ask("@OPENFILE::", 4))
        End Using
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Saver_PutsFilesIntoTheMountedImage_BadRequestsAnswerEAlone(program As Integer)
        Using coco As New Coco(program)
            coco.MakeDisk("disk0.dsk")
            File.WriteAllText(coco.PathOf("hello.bas"), "10 PRINT ""HELLO""" & vbCrLf & "20 END" & vbCrLf)
            File.WriteAllBytes(coco.PathOf("data.bin"), New Byte() {1, 2, 3})
            coco.Start(Coco.Settings(program) & " DRIVE0=disk0.dsk")
            ' The last field is L or M, and it sets the type and ASCII flag checked in the
            ' directory below.
            Assert.Equal("0", coco.Ask("@SAVER::0::hello.bas::HELLO.BAS::L", 1))
            Assert.Equal("0", coco.Ask("@SAVER::0::data.bin::DATA.BIN::M", 1))
            ' DATABIN has no dot and drive 4 is not mounted; adding Rest shows that E is the whole
            ' answer.
            Assert.Equal("E", coco.Ask("@SAVER::0::data.bin::DATABIN::M", 1) & coco.Rest())
            Assert.Equal("E", coco.Ask("@SAVER::4::data.bin::DATA4.BIN::M", 1) & coco.Rest())
            Assert.Equal("E", coco.Ask("@SAVER::0::nosuch.bin::NOSUCH.BIN::M", 1))
            ' Track 17 sector 3 holds directory entries with names padded to eight and three
            ' characters.
            coco.Send("!DSKI$ 0 17 3" & vbCr)
            Dim directory As Byte() = coco.Receive(256)
            Dim names As String = Encoding.ASCII.GetString(directory)
            Assert.DoesNotContain("DATABIN", names)
            ' the type and ASCII flag after each name: BASIC in ASCII, machine language in binary
            Assert.Equal(New Byte() {0, &HFF}, directory.Skip(names.IndexOf("HELLO   BAS") + 11).Take(2))
            Assert.Equal(New Byte() {2, 0}, directory.Skip(names.IndexOf("DATA    BIN") + 11).Take(2))
        End Using
    End Sub

End Class
