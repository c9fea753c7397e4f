Imports System.Net

Module modCheckNetworkConn

    ''' <summary>
    ''' Function : CheckConnection
    ''' Function Overload : Internal 
    ''' Function Parameter : No parameters
    ''' </summary>
    ''' <returns>True = Conexión tiene Addapter con connection, False=Conexión no tiene IP</returns>
    ''' <remarks>Si no hay conexión, se reintenta hasta 20 veces cada 7 segundos.</remarks>
    Friend Function CheckConnection() As Boolean
        ' The first check is immediate. After that come up to 20 retries 7 seconds apart, about
        ' 140 seconds in total.
        Dim retries As Integer = 0
        Do While Not Connected
            If retries < 20 Then
                System.Threading.Thread.Sleep(7000)
                retries += 1
            Else
                Return False
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Function : Connected
    ''' Function Overload : Internal 
    ''' Function Parameter : No parameters
    ''' </summary>
    ''' <returns>True = Conexión tiene Addapter con connection, False=Conexión no tiene IP</returns>
    ''' <remarks>https://docs.microsoft.com/en-us/dotnet/api/system.net.networkinformation.networkinterface?view=netframework-4.8 </remarks>
    Private ReadOnly Property Connected() As Boolean
        Get
            ' This is only a starting point. 
            Try
                ' Only the first address for the local host name is compared: the IPv4 or IPv6
                ' loopback or an IPv6 link-local address, a resolver failure or an empty list
                ' counts as not connected.
                Dim hostAddress As IPAddress = Dns.GetHostEntry(Dns.GetHostName()).AddressList(0)
                Return Not (hostAddress.ToString() = IPAddress.Loopback.ToString() Or hostAddress.Equals(IPAddress.IPv6Loopback) Or hostAddress.IsIPv6LinkLocal)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Function : checkProxyServer
    ''' Function Overload : Internal 
    ''' Function Parameter : No parameters
    ''' </summary>
    ''' <returns>String Proxy server. </returns>
    ''' <remarks>Verifica si existe un Proxy server en la instancia de conexión.</remarks>
    Friend Function checkProxyServer() As String
        Dim httpRequest = DirectCast(WebRequest.Create("http://www.google.com"), HttpWebRequest)
        Dim proxy = httpRequest.Proxy

        If proxy IsNot Nothing Then

            Dim proxyUri As String
            proxyUri = proxy.GetProxy(httpRequest.RequestUri).ToString()
            ' GetProxy returns the destination itself when no proxy applies, so a match means a
            ' direct connection.
            If httpRequest.RequestUri.AbsoluteUri.Equals(proxyUri) Then
                Return Nothing
            Else
                Dim tmpresponse As String
                tmpresponse = getWebRequest("http://www.google.com", False, "GET", Nothing, Nothing, Nothing, Nothing, proxyUri)
                ' getWebRequest must not return Nothing here. A "-1" reply appends ",AUTHENTICATE"
                ' to the proxy URI.
                If tmpresponse.Equals("-1") Then
                    proxyUri = proxyUri + ",AUTHENTICATE"
                End If
                Return proxyUri
            End If
        Else
            Console.WriteLine("Proxy is null; no proxy will be used")
        End If
        Return Nothing

    End Function


End Module
