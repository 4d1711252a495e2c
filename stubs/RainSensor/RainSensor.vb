' Stand-in for the Branenex rain sensor, a device. It listens on 127.0.0.1 on each port given
' on its command line (default 4030 4031, the driver's defaults) and answers every :Q# with
' #C: while the sky is clear and #R: while it rains. A line typed on its input switches the
' ports: "rain" or "clear" all of them, "rain 4031" one; "quit" ends it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module RainSensor
    ''' <summary>
    ''' Whether it rains, by port; every read and write takes the lock on it.
    ''' </summary>
    Private ReadOnly Raining As New Dictionary(Of Integer, Boolean)

    Sub Main(args As String())
        Dim ports = If(args.Length = 0, {4030, 4031}, args.Select(AddressOf Integer.Parse).ToArray())
        For Each port In ports
            Raining(port) = False
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Dim listening As New Thread(Sub() Listen(listener, port)) With {.IsBackground = True}
            listening.Start()
            Console.WriteLine("listening on 127.0.0.1:{0}, clear", port)
        Next
        Console.WriteLine("type rain or clear, with a port or without, or quit")

        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then
                ' The end of the input does not stop the sensor, so it can run in the background.
                Thread.Sleep(Timeout.Infinite)
            End If
            Dim words = line.Trim().ToLowerInvariant().Split(" "c)
            Select Case words(0)
                Case "quit"
                    Return
                Case "rain", "clear"
                    SyncLock Raining
                        For Each port In Raining.Keys.ToList()
                            If words.Length = 1 OrElse words(1) = port.ToString() Then Raining(port) = (words(0) = "rain")
                            Console.WriteLine("port {0}: {1}", port, If(Raining(port), "rain", "clear"))
                        Next
                    End SyncLock
                Case Else
                    Console.WriteLine("unknown command: {0}", line)
            End Select
        Loop
    End Sub

    Private Sub Listen(listener As TcpListener, port As Integer)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim serving As New Thread(Sub() Serve(client, port)) With {.IsBackground = True}
            serving.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Answers each :Q# of one connection, also when a query comes split over two reads.
    ''' </summary>
    Private Sub Serve(client As TcpClient, port As Integer)
        Using client
            Dim stream = client.GetStream()
            Dim buffer(255) As Byte
            Dim pending = String.Empty
            Try
                Do
                    Dim count = stream.Read(buffer, 0, buffer.Length)
                    If count = 0 Then Exit Do
                    pending &= Encoding.ASCII.GetString(buffer, 0, count)
                    Dim at = pending.IndexOf(":Q#", StringComparison.Ordinal)
                    Do While at >= 0
                        Dim reply As String
                        SyncLock Raining
                            reply = If(Raining(port), "#R:", "#C:")
                        End SyncLock
                        Dim bytes = Encoding.ASCII.GetBytes(reply)
                        stream.Write(bytes, 0, bytes.Length)
                        Console.WriteLine("{0:HH:mm:ss} port {1}: :Q# -> {2}", Date.Now, port, reply)
                        pending = pending.Substring(at + 3)
                        at = pending.IndexOf(":Q#", StringComparison.Ordinal)
                    Loop
                    ' Only the tail that may start a query is kept.
                    If pending.Length > 2 Then pending = pending.Substring(pending.Length - 2)
                Loop
            Catch ex As IOException
                ' The driver closed the connection.
            End Try
        End Using
    End Sub
End Module
