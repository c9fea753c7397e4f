' Stand-in for the registration web server, reached as an HTTP proxy on 127.0.0.1 (http_proxy points
' the installer at it). Started with user:password it answers 407 with a Basic challenge to requests
' that lack those credentials. It answers the installer's connectivity probe, and records the MID of
' each thankyou.html request: printed, and appended to the record file.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class RegistrationServer
    Implements IDisposable

    Private ReadOnly listener As TcpListener
    Private ReadOnly credentials As String
    Private ReadOnly recordFile As String
    ''' <summary>The MIDs registered so far, in order.</summary>
    Public ReadOnly Registrations As New List(Of String)

    Public Sub New(port As Integer, Optional credentials As String = Nothing, Optional recordFile As String = Nothing)
        Me.credentials = credentials
        Me.recordFile = recordFile
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim serving As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public Shared Function Main(args() As String) As Integer
        If args.Length < 2 OrElse args.Length > 3 Then
            Console.Error.WriteLine("usage: RegistrationServer.exe <port> <record file> [user:password]")
            Return 2
        End If
        Using New RegistrationServer(CInt(args(0)), If(args.Length = 3, args(2), Nothing), args(1))
            Console.WriteLine("Registration server on 127.0.0.1:" & args(0) & If(args.Length = 3, ", asking for proxy credentials", ""))
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
        Return 0
    End Function

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return ' stopped
            End Try
            Try
                Using client
                    Answer(client.GetStream())
                End Using
            Catch ex As IO.IOException
            End Try
        Loop
    End Sub

    Private Sub Answer(stream As NetworkStream)
        Dim reader As New IO.StreamReader(stream, Encoding.ASCII)
        Dim requestLine = reader.ReadLine()
        Dim headers As New List(Of String)
        Dim line = reader.ReadLine()
        Do While Not String.IsNullOrEmpty(line)
            headers.Add(line)
            line = reader.ReadLine()
        Loop

        Dim status = "200 OK", body = "OK", challenge = ""
        Dim authorization = "proxy-authorization: basic " & If(credentials Is Nothing, "", Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials)))
        If credentials IsNot Nothing AndAlso Not headers.Any(Function(h) h.ToLower() = authorization.ToLower()) Then
            status = "407 Proxy Authentication Required"
            challenge = "Proxy-Authenticate: Basic realm=""registration""" & vbCrLf
            body = ""
        ElseIf requestLine.Contains("/thankyou.html?MID=") Then
            Dim mid = requestLine.Split(" "c)(1)
            mid = mid.Substring(mid.IndexOf("MID=") + 4).Split("&"c)(0)
            SyncLock Registrations
                Registrations.Add(mid)
                Console.WriteLine("Registered MID=" & mid)
                If recordFile IsNot Nothing Then IO.File.AppendAllText(recordFile, mid & vbLf)
            End SyncLock
            body = "Thank you for registering."
        End If
        Dim response = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & challenge & "Content-Type: text/html" & vbCrLf &
                                               "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body)
        stream.Write(response, 0, response.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
