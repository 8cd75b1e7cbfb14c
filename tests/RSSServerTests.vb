Imports System.Net
Imports System.Net.Sockets

Public Class RSSServerTests
    Friend Shared Function freeport() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        ' Port 0 lets the system pick a free port; the listener is stopped so the server can bind
        ' it.
        freeport = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub ScalesClipsAndChecksLengths()
        Dim port As Integer = freeport()
        ' Mono starts a WinForms timer only on a thread with a message queue; DoEvents makes one.
        Application.DoEvents()
        Dim server As New RSS.RSSServer(port, 3, 1000, 100000, 0, RSS.ReceiverType.SingleReceiver)
        Using client As New TcpClient
            client.Connect(IPAddress.Loopback, port)
            ' The client connects first, so the wait finds a connection already there.
            server.WaitForConnection(False, 50)
            Dim stream As NetworkStream = client.GetStream()
            Dim intro As String = "F 100000|S 2000|O 0|C 3|R 1|"
            ' Two scans of 3 Shorts (6 bytes) plus the 2 marker bytes each give 16 bytes after the
            ' intro.
            Dim buf(intro.Length + 15) As Byte
            Dim got As Integer = 0
            While got < buf.Length
                ' Twelve bits: 0.25 is 1023.75, below 0 and above 1 clip; channels go last to first.
                If got = intro.Length Then
                    ' The spectra are sent only once the whole intro has arrived, so the intro and
                    ' the scans can be checked apart.
                    server.spectrum(0.0, 1.0) = {-0.1, 0.25, 2.0}
                    server.spectrum(0.0, 1.0, True) = {-0.1, 0.25, 2.0}
                End If
                got += stream.Read(buf, got, If(got < intro.Length, intro.Length, buf.Length) - got)
            End While
            Assert.Equal(intro, Text.Encoding.ASCII.GetString(buf, 0, intro.Length))
            ' Reversed, 2.0 clips to 4095 (&H0FFF), 0.25 becomes 1024 (&H0400) and -0.1 clips to
            ' 0; the True call puts each high byte first.
            Assert.Equal(New Byte() {&HFF, &HF, 0, 4, 0, 0, &HFE, &HFE, &HF, &HFF, 4, 0, 0, 0, &HFE, &HFE}, buf.Skip(intro.Length).ToArray())
            ' Two values against the three channels the server was made with throw.
            Assert.Throws(Of ApplicationException)(Sub() server.DataHandler(New Short(1) {}))
        End Using
        ' The server is stopped after the client is disposed.
        server.stopall()
    End Sub
End Class
