' Part of the stand-ins in stubs/ (not part of the library): a TCP server on 127.0.0.1 that
' serves each client on a thread of its own. Both stand-in projects compile this file.
Public MustInherit Class LoopbackServer
    Private ReadOnly xListener As TcpListener

    Protected Sub New(ByVal xPort As Integer)
        xListener = New TcpListener(IPAddress.Loopback, xPort)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(xListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        xListener.Start()
        Dim xThread As New Thread(AddressOf AcceptLoop)
        xThread.IsBackground = True
        xThread.Start()
    End Sub

    Public Sub [Stop]()
        xListener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim xClient As TcpClient = xListener.AcceptTcpClient()
                Dim xThread As New Thread(Sub() Serve(xClient))
                xThread.IsBackground = True
                xThread.Start()
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Protected MustOverride Sub Serve(ByVal xClient As TcpClient)
End Class
