Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A responder on a free loopback port: every query it reads is counted and answered with
''' Reply, or not answered while Reply is Nothing.
''' </summary>
Friend NotInheritable Class LoopbackSensor
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system choose a free port, and the constructor reads the chosen one back
    ''' from LocalEndpoint.
    ''' </summary>
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Raised with Interlocked on the serving threads and read with Volatile, so a test thread sees
    ''' the count without a lock.
    ''' </summary>
    Private _queries As Integer

    Public Property Reply As String

    Public ReadOnly Property Port As Integer

    Public ReadOnly Property Queries As Integer
        Get
            Return Volatile.Read(_queries)
        End Get
    End Property

    Public Sub New(reply As String)
        Me.Reply = reply
        _listener.Start()
        Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        ' The accept loop runs on the thread pool, so the constructor returns as soon as the
        ' listener has started.
        Task.Run(AddressOf AcceptLoopAsync)
    End Sub

    Private Async Function AcceptLoopAsync() As Task
        Try
            Do
                ' Stopping the listener in Dispose makes this await throw, which ends the loop.
                Dim client = Await _listener.AcceptTcpClientAsync()
                Dim serving = Task.Run(Sub() Serve(client))
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Function

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim buffer(255) As Byte
            Try
                ' Each read counts as one query, whatever bytes it holds, so a query split over
                ' two reads counts twice; a zero-byte read means the peer closed.
                Do While stream.Read(buffer, 0, buffer.Length) > 0
                    Interlocked.Increment(_queries)
                    ' Reply is read once per query, so a test can change it between queries and
                    ' the next answer follows at once.
                    Dim text = Reply
                    If text IsNot Nothing Then
                        Dim bytes = Encoding.ASCII.GetBytes(text)
                        stream.Write(bytes, 0, bytes.Length)
                    End If
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class
