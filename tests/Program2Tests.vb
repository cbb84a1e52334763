' Jobs of program 2 (src/Coconet.2.vb) alone.
Imports Xunit

''' <summary>
''' Covers what only program 2 does: its own setting keys and default of 8 data bits, its
''' coconet.log file, exiting after a failed port opens once ENTER is given, and numeric results
''' such as 4 for an unknown line.
''' </summary>
Public Class Program2Tests

    <Fact>
    Public Sub Start_TakesItsOwnKeysAnswersATAndKeepsLog()
        Using coco As New Coco(2)
            Dim port As Integer = Coco.FreePort()
            ' No data bits are given, yet the console shows 8.
            coco.Start("COMPORT=1 BAUD=19200 STOPBITS=2 KEEPLOG=True TCPPORT=" & port, "Listening for calls")
            Assert.Contains("COCONET SERVER 1.28 BETA", coco.Console)
            Assert.Contains("Opening COM1,19200,8,None,2,None", coco.Console)
            Assert.Contains("Listening for calls on TCP Port " & port, coco.Console)
            Assert.Equal(vbCr & "0" & vbCr, coco.Ask("AT", 3))
            Assert.Equal("0", coco.Ask("!STATUS", 1))
            Dim log As String = IO.File.ReadAllText(coco.PathOf("coconet.log"))
            Assert.Contains(" - Opening COM1,19200,8,None,2,None", log)
            Assert.Contains(" - !STATUS", log)
        End Using
    End Sub

    <Fact>
    Public Sub Start_MissingComPort_PrintsFailedAndExits()
        Using coco As New Coco(2)
            coco.Start("COMPORT=9 BAUD=9600 STOPBITS=1 TCPPORT=" & Coco.FreePort(), "Press ENTER to exit.")
            Assert.Contains("Failed!", coco.Console)
            ' An empty line answers Press ENTER, and the process must end within 10 seconds.
            coco.Answer("")
            Assert.True(coco.HasExited(10))
        End Using
    End Sub

    <Fact>
    Public Sub ModemCommands_AnswerAsAHayesModem()
        Using coco As New Coco(2)
            coco.Start(Coco.Settings(2))
            coco.Send("ATI" & vbCr)
            Assert.StartsWith("Internet Modem Emulator v6.7.29.1", coco.ReceiveUntil(vbCr & "0" & vbCr))
            ' Results here are numeric, so an unknown line answers 4.
            Assert.Equal(vbCr & "4" & vbCr, coco.Ask("HELLO", 3))
            Assert.Equal("", coco.Ask("ATQ1", 0) & coco.Ask("AT", 0) & coco.Rest())
            Assert.Equal(vbCr & "0" & vbCr, coco.Ask("ATQ0", 3))
        End Using
    End Sub

End Class
