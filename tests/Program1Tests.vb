' Jobs of program 1 (src/coconet.vb) alone.
Imports System.IO
Imports Xunit

''' <summary>
''' Covers what only program 1 does: where its start-up settings come from, its failure to open a
''' port, its Hayes command echo, verbal and quiet modes, a sector protocol in mode 2, and logging
''' to a file. Each test builds a fresh Coco, starts the server with explicit arguments, and checks
''' the serial replies, the console, or files in the server's folder.
''' </summary>
Public Class Program1Tests

    <Fact>
    Public Sub Start_ReadsIniThenArgumentsThenAsks()
        Using coco As New Coco(1)
            Dim ini As String = File.ReadAllText(coco.PathOf("coconet.ini"))
            ' coconet.ini now gives 4800 baud and 7 data bits. The arguments override the baud
            ' with 19200, and the console answer 2 supplies the stop bits, giving
            ' COM1,19200,7,None,2,None.
            File.WriteAllText(coco.PathOf("coconet.ini"), ini.Replace("SERBAUD=9600", "SERBAUD=4800").Replace("SERDATABITS=8", "SERDATABITS=7"))
            coco.Start("SERVERMODE=1 SERPORT=1 SERBAUD=19200", answers:="2")
            Assert.Contains("COCONET SERVER 6.7.29.1 ALPHA", coco.Console)
            Assert.Contains("Starting in CoCoNet server mode.", coco.Console)
            Assert.Contains("Opening COM1,19200,7,None,2,None", coco.Console)
        End Using
    End Sub

    <Fact>
    Public Sub Start_MissingComPort_PrintsFailed()
        Using coco As New Coco(1)
            ' There is no ./COM9 in the folder, so opening fails, and program 1 then offers a
            ' restart instead of exiting.
            coco.Start("SERVERMODE=1 SERPORT=9 SERBAUD=9600 SERSTOPBITS=1", "Failed!")
            coco.WaitForOutput("Press ENTER to restart the server.")
        End Using
    End Sub

    <Fact>
    Public Sub ModemCommands_AnswerAsAHayesModem()
        Using coco As New Coco(1)
            coco.Start(Coco.Settings(1, mode:=0))
            ' Until ATV1, results are numeric, so a bare AT answers 0.
            Assert.Equal(vbCr & "0" & vbCr, coco.Ask("AT", 3))
            ' a key at a time, as typed at a terminal: no answer before the CR
            For Each key As Char In "ATI"
                coco.Send(key)
                Assert.Equal("", coco.Rest(300))
            Next
            coco.Send(vbCr)
            ' The ATI text ends with the result 0, so it is read up to and including that.
            Assert.StartsWith("Internet Modem Emulator v6.7.29.1", coco.ReceiveUntil(vbCr & "0" & vbCr))
            Assert.Equal(vbCr & "OK" & vbCr, coco.Ask("ATV1", 4))
            Assert.Equal(vbCr & "OK" & vbCr, coco.Ask("ATE1", 4))
            ' With ATE1 the command comes back as AT plus CR, and then CR OK CR, 7 bytes in all.
            Assert.Equal("AT" & vbCr & vbCr & "OK" & vbCr, coco.Ask("AT", 7))
            ' The ATE0 line is still echoed, because echo stops only after it.
            Assert.Equal("ATE0" & vbCr & vbCr & "OK" & vbCr, coco.Ask("ATE0", 9))
            ' Under ATQ1 neither command answers. Ask with a count of 0 only sends, and Rest then
            ' waits 1.5 s and finds nothing.
            Assert.Equal("", coco.Ask("ATQ1", 0) & coco.Ask("AT", 0) & coco.Rest())
            Assert.Equal(vbCr & "OK" & vbCr, coco.Ask("ATQ0", 4))
            Assert.Equal(vbCr & "ERROR" & vbCr, coco.Ask("HELLO", 7))
        End Using
    End Sub

    <Fact>
    Public Sub UDrive_ReadsAndWritesDrivePakSectors_AMissingImageStillAnswers()
        Using coco As New Coco(1)
            ' The image starts as 64 KiB of zeros.
            File.WriteAllBytes(coco.PathOf("drivepak.img"), New Byte(65535) {})
            coco.Start(Coco.Settings(1, mode:=2))
            coco.Send({&H55})
            Assert.Equal({&H6}, coco.Receive(1))
            coco.Send({&H59, &H8, &H1})
            Assert.Equal({&H6}, coco.Receive(1))
            Dim sector As Byte() = Enumerable.Range(0, 512).Select(Function(i) CByte(i * 7 Mod 256)).ToArray()
            ' The last header byte, 5, matches the 5*512 offset checked in the image below.
            coco.Send(New Byte() {&H40, &H57, 0, 0, 5}.Concat(sector).ToArray())
            Assert.Equal({&H6}, coco.Receive(1))
            coco.Send({&H40, &H52, 0, 0, 5})
            Assert.Equal(sector, coco.Receive(512))
            Assert.Equal(sector, File.ReadAllBytes(coco.PathOf("drivepak.img")).Skip(5 * 512).Take(512))
            Dim half As Byte() = sector.Reverse().Take(256).ToArray()
            coco.Send(New Byte() {&H40, &H46, 0, 0, 0, 9}.Concat(half).ToArray())
            Assert.Equal({&H6}, coco.Receive(1))
            coco.Send({&H40, &H48, 0, 0, 0, 9})
            Assert.Equal(half, coco.Receive(256))
            ' with the image gone, a read still answers its 512 bytes
            File.Delete(coco.PathOf("drivepak.img"))
            coco.Send({&H40, &H52, 0, 0, 5})
            coco.Receive(512)
            ' After the read with no image, the same command still answers &H6, so the exchange
            ' has stayed in step.
            coco.Send({&H55})
            Assert.Equal({&H6}, coco.Receive(1))
        End Using
    End Sub

    <Fact>
    Public Sub KeepLog_WritesStatusLinesToLogNotConsole()
        Using coco As New Coco(1)
            ' With READOUT=False the start-up lines go only to log.txt, so the wait is for a line
            ' that still reaches the console.
            coco.Start(Coco.Settings(1) & " KEEPLOG=True READOUT=False", "Reading ")
            Assert.Equal("0", coco.Ask("!STATUS", 1))
            Dim log As String = File.ReadAllText(coco.PathOf("log.txt"))
            Assert.Contains("Starting in CoCoNet server mode.", log)
            Assert.Contains(" - !STATUS", log)
            Assert.DoesNotContain("Starting in", coco.Console)
        End Using
    End Sub

End Class
