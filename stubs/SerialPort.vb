' Stand-in for System.IO.Ports.SerialPort, built in when not building on Windows.
' Mono's SerialPort throws NotImplementedException for ReceivedBytesThreshold, cannot open a
' pseudo-terminal (setting DTR/RTS fails there) and never raises DataReceived, through which every
' command from the CoCo reaches the server. This one opens PortName as a file in the current folder
' (so COM1 is whatever ./COM1 links to, such as one end of a socat pty pair), reads it on a
' background thread and raises DataReceived for each chunk read. Line settings and modem lines are
' kept only as values: a pseudo-terminal has none of them.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Class SerialPort

        Public Event DataReceived As SerialDataReceivedEventHandler
        Public Event ErrorReceived As SerialErrorReceivedEventHandler

        Public Property PortName As String = "COM1"
        Public Property BaudRate As Integer = 9600
        Public Property DataBits As Integer = 8
        Public Property Parity As Parity = Parity.None
        Public Property StopBits As StopBits = StopBits.One
        Public Property Handshake As Handshake = Handshake.None
        Public Property DtrEnable As Boolean
        Public Property RtsEnable As Boolean
        Public Property ReadBufferSize As Integer = 4096
        Public Property WriteBufferSize As Integer = 2048
        Public Property ReceivedBytesThreshold As Integer = 1

        Private ReadOnly Inbox As New List(Of Byte)
        Private InStream As FileStream
        Private OutStream As FileStream

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return OutStream IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock Inbox
                    Return Inbox.Count
                End SyncLock
            End Get
        End Property

        Public Sub Open()
            InStream = New FileStream(PortName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            OutStream = New FileStream(PortName, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            Dim reader As New Thread(AddressOf ReadLoop)
            reader.IsBackground = True
            reader.Start()
        End Sub

        Private Sub ReadLoop()
            Dim chunk(ReadBufferSize - 1) As Byte
            Do
                Dim n As Integer
                Try
                    n = InStream.Read(chunk, 0, chunk.Length)
                Catch ex As IOException
                    Return ' the other end of the line is gone
                End Try
                If n <= 0 Then Return
                SyncLock Inbox
                    For i As Integer = 0 To n - 1
                        Inbox.Add(chunk(i))
                    Next
                    Monitor.PulseAll(Inbox)
                End SyncLock
                RaiseEvent DataReceived(Me, Nothing)
            Loop
        End Sub

        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            SyncLock Inbox
                While Inbox.Count = 0
                    Monitor.Wait(Inbox)
                End While
                Dim n As Integer = Math.Min(count, Inbox.Count)
                Inbox.CopyTo(0, buffer, offset, n)
                Inbox.RemoveRange(0, n)
                Return n
            End SyncLock
        End Function

        Public Function ReadByte() As Integer
            Dim b(0) As Byte
            Read(b, 0, 1)
            Return b(0)
        End Function

        Public Function ReadExisting() As String
            SyncLock Inbox
                Dim text As String = Encoding.ASCII.GetString(Inbox.ToArray())
                Inbox.Clear()
                Return text
            End SyncLock
        End Function

        Public Sub Write(ByVal text As String)
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
            Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            SyncLock OutStream
                OutStream.Write(buffer, offset, count)
                OutStream.Flush()
            End SyncLock
        End Sub

        Public Sub DiscardInBuffer()
            SyncLock Inbox
                Inbox.Clear()
            End SyncLock
        End Sub

        Public Sub DiscardOutBuffer()
            ' Nothing waits to go out: Write hands every byte on at once.
        End Sub

    End Class

End Namespace
