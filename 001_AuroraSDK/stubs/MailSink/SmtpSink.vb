' Stand-in for the mail server of the system: a small SMTP receiver on 127.0.0.1 that accepts
' every message and writes it, as received, to a file (.eml) in a folder. Tests and tries start
' it in-process and point the application's SMTP setting at its port.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class SmtpSink
    Implements IDisposable

    Private ReadOnly _listener As TcpListener
    ''' <summary>
    ''' Checked by the accept loop between connections; Dispose clears it and stops the listener, so
    ''' a blocked AcceptTcpClient throws and the loop returns.
    ''' </summary>
    Private _running As Boolean

    ''' <summary>Starts listening on 127.0.0.1, on a free port, writing messages to folder.</summary>
    Public Sub New(folder As String)
        Me.Folder = folder
        Directory.CreateDirectory(folder)
        ' Port 0 lets the system choose a free port; Port reads the chosen one back from
        ' LocalEndpoint.
        _listener = New TcpListener(IPAddress.Loopback, 0)
        _listener.Start()
        _running = True
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public ReadOnly Property Folder As String

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The files of the messages received so far.</summary>
    Public ReadOnly Property Messages As String()
        Get
            ' Reads the folder on every call, so files already there before this instance started
            ' are listed as well.
            Return Directory.GetFiles(Folder, "*.eml")
        End Get
    End Property

    Private Sub AcceptLoop()
        While _running
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            ' Each connection gets its own background thread, so one slow client never holds up
            ' the others or keeps the process alive.
            Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            session.Start()
        End While
    End Sub

    Private Sub Serve(client As TcpClient)
        ' SMTP lines end in CRLF, and AutoFlush sends each reply before the next command is read.
        Using connection = client, stream = connection.GetStream(), reader As New StreamReader(stream, Encoding.ASCII), writer As New StreamWriter(stream, Encoding.ASCII)
            writer.NewLine = vbCrLf
            writer.AutoFlush = True
            writer.WriteLine("220 localhost SMTP stand-in ready")
            Dim envelope As New StringBuilder
            Do
                Dim line = reader.ReadLine()
                ' A client that disconnects ends its session, and a message cut off during DATA is
                ' never written.
                If line Is Nothing Then Return
                ' The verb is the first space-separated word in upper case, so "ehlo host" matches
                ' "EHLO".
                Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                Select Case verb
                    Case "EHLO", "HELO"
                        writer.WriteLine("250 localhost")
                    Case "MAIL"
                        envelope.Clear()
                        ' MAIL starts a new envelope, and each MAIL and RCPT line is stored as a
                        ' header line prefixed with "X-Envelope-", placed ahead of the message
                        ' text.
                        envelope.AppendLine("X-Envelope-" & line)
                        writer.WriteLine("250 OK")
                    Case "RCPT"
                        envelope.AppendLine("X-Envelope-" & line)
                        writer.WriteLine("250 OK")
                    Case "DATA"
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim message As New StringBuilder(envelope.ToString())
                        Do
                            Dim dataLine = reader.ReadLine()
                            If dataLine Is Nothing Then Return
                            If dataLine = "." Then Exit Do
                            ' Undoes dot-stuffing: a line received as "..x" is saved as ".x",
                            ' while a lone "." ends the data.
                            message.AppendLine(If(dataLine.StartsWith(".."), dataLine.Substring(1), dataLine))
                        Loop
                        ' The millisecond timestamp makes the names sort by arrival, and the GUID
                        ' keeps two messages from the same millisecond apart.
                        File.WriteAllText(Path.Combine(Folder, Date.Now.ToString("yyyyMMddHHmmssfff") & "-" & Guid.NewGuid().ToString("N") & ".eml"), message.ToString())
                        writer.WriteLine("250 OK: queued")
                    Case "RSET", "NOOP"
                        writer.WriteLine("250 OK")
                    Case "QUIT"
                        writer.WriteLine("221 Bye")
                        Return
                    Case Else
                        writer.WriteLine("502 Command not implemented")
                End Select
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _running = False
        ' Open sessions are left running; each ends when its client quits or disconnects.
        _listener.Stop()
    End Sub

End Class
