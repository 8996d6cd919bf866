' Stand-in for the mail server that 003_PMS's workflow pages (Approve, sendMail) send to through System.Web.Mail:
' a small SMTP sink. It listens where the product's settings name the mail server (keys SMTP and SMTP_PORT of
' db/Ds.Bpc.SmartProject.config) and keeps each message it receives, as it came in, in a file <time>-<n>.eml of a
' folder; it delivers nothing further.
' Start: mono stubs/SmtpSink/bin/SmtpSink.exe <settings file> <folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Public Class SmtpSink
    ' Latin-1 maps each byte to one character and back, so a file holds the bytes that were sent.
    Private Shared ReadOnly Wire As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Folder As String
    Private Count As Integer

    Public Sub New(ByVal Host As String, ByVal Port As Integer, ByVal Folder As String)
        Listener = New TcpListener(Dns.GetHostAddresses(Host)(0), Port)
        Me.Folder = Folder
    End Sub

    ''' <summary>The sink for the mail server named in a settings file (SMTP; SMTP_PORT, else 25).</summary>
    Public Shared Function FromSettings(ByVal SettingsFile As String, ByVal Folder As String) As SmtpSink
        Dim Settings = XDocument.Load(SettingsFile).Descendants().Where(Function(e) e.Attribute("key") IsNot Nothing)
        Dim Value = Function(Key As String) Settings.Where(Function(e) e.Attribute("key").Value = Key).Select(Function(e) e.Attribute("value").Value).FirstOrDefault()
        Return New SmtpSink(Value("SMTP"), If(Value("SMTP_PORT"), "25"), Folder)
    End Function

    Public ReadOnly Property Address As IPEndPoint
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint)
        End Get
    End Property

    Public Sub Start()
        Directory.CreateDirectory(Folder)
        Listener.Start()
        Dim Accepting As New Thread(AddressOf Accept) With {.IsBackground = True}
        Accepting.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                Dim Serving As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
                Serving.Start()
            Loop
        Catch ex As SocketException
            ' stopped
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ' One SMTP conversation: the envelope commands are answered, the DATA is kept.
    Private Sub Serve(ByVal Client As TcpClient)
        Using Client
            Dim Reader As New StreamReader(Client.GetStream(), Wire)
            Dim Writer As New StreamWriter(Client.GetStream(), Wire) With {.NewLine = vbCrLf, .AutoFlush = True}
            Writer.WriteLine("220 " & Address.Address.ToString() & " SMTP sink")
            Do
                Dim Line As String = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                Dim Command As String = Line.Split(" "c, ":"c)(0).ToUpperInvariant()
                Select Case Command
                    Case "HELO", "EHLO", "MAIL", "RCPT", "RSET", "NOOP"
                        Writer.WriteLine("250 OK")
                    Case "DATA"
                        Writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim Message As New StringBuilder
                        Line = Reader.ReadLine()
                        Do While Line IsNot Nothing AndAlso Line <> "."
                            If Line.StartsWith("..") Then Line = Line.Substring(1)
                            Message.Append(Line).Append(vbCrLf)
                            Line = Reader.ReadLine()
                        Loop
                        Keep(Message.ToString())
                        Writer.WriteLine("250 OK")
                    Case "QUIT"
                        Writer.WriteLine("221 Bye")
                        Exit Do
                    Case Else
                        Writer.WriteLine("502 Command not implemented")
                End Select
            Loop
        End Using
    End Sub

    Private Sub Keep(ByVal Message As String)
        File.WriteAllText(Path.Combine(Folder, Date.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Interlocked.Increment(Count) & ".eml"), Message, Wire)
    End Sub

    Public Shared Sub Main(ByVal Args() As String)
        If Args.Length <> 2 Then
            Console.Error.WriteLine("usage: SmtpSink.exe <settings file> <folder>")
            Environment.Exit(2)
        End If
        Dim Sink As SmtpSink = FromSettings(Args(0), Args(1))
        Sink.Start()
        Console.WriteLine("SMTP sink on " & Sink.Address.ToString() & ", keeping messages in " & Path.GetFullPath(Args(1)))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class
