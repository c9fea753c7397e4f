' Performs HTTP requests with optional proxy and proxy credentials. getWebRequest sends GET or
' form-encoded POST requests and returns the body as UTF-8 text or Base64. getHomePageURL follows
' a request to its final address and returns the part after the requested URI. Each call builds
' its own request, and the two functions share no state.
Imports System.IO
Imports System.Net
Imports System.Text
Module modWebRequest
    Friend Function getWebRequest(myURI As String, blnModeBinary As Boolean, Optional strRequestMethod As String = "GET", Optional strPostData As String = Nothing, Optional strUserAgent As String = Nothing, Optional strProxyUserName As String = Nothing, Optional strProxyPassword As String = Nothing, Optional strProxyServer As String = Nothing) As String
        Dim resp As HttpWebResponse = Nothing
        Try
            Dim req As HttpWebRequest = CType(WebRequest.Create(myURI), HttpWebRequest)

            ' Strings compare with VB rules here, so an empty string counts as Nothing: no proxy
            ' is set, and credentials are added only when both user name and password are
            ' non-empty.
            If strProxyServer <> Nothing Then
                'Add Proxy Support
                Dim webProxy As New WebProxy
                webProxy.Address = New Uri(strProxyServer)
                If strProxyUserName <> Nothing And strProxyPassword <> Nothing Then
                    'Add Proxy Credentials
                    webProxy.Credentials = New NetworkCredential(strProxyUserName, strProxyPassword)
                End If
                'Adding proxy to WebRequest
                req.Proxy = webProxy
            End If

            ' Only "POST", in any case, changes the method; any other value leaves the request's
            ' default GET.
            If strRequestMethod.ToUpper = "POST" Then
                req.Method = strRequestMethod.ToUpper
                req.ContentType = "application/x-www-form-urlencoded"
                Dim postBytes() As Byte = Encoding.UTF8.GetBytes(strPostData)
                ' ContentLength must be set before GetRequestStream, and the body is written and
                ' closed before GetResponse sends the request.
                req.ContentLength = postBytes.Length
                Dim postStream As Stream = req.GetRequestStream
                postStream.Write(postBytes, 0, postBytes.Length)
                postStream.Close()
            End If
            req.UserAgent = strUserAgent
            resp = CType(req.GetResponse, HttpWebResponse)
            Dim respStream As Stream = resp.GetResponseStream
            If blnModeBinary = True Then
                Dim binReader As BinaryReader = New BinaryReader(respStream)
                ' Binary mode reads exactly ContentLength bytes and returns them as Base64 text.
                getWebRequest = Convert.ToBase64String(binReader.ReadBytes(CInt(resp.ContentLength)))
            Else
                Dim webEncode As Encoding = Encoding.GetEncoding("utf-8")
                Dim respReader As StreamReader = New StreamReader(respStream, webEncode)
                getWebRequest = respReader.ReadToEnd
                respReader.Close()
            End If
            resp.Close()
            Return getWebRequest
        Catch ex As Exception
            ' A failed read releases the response and its connection here.
            If resp IsNot Nothing Then resp.Close()
            ' A 407 proxy error is detected by its message text and reported as the "-1" sentinel.
            ' Every other failure is rethrown as a generic exception without the original as inner
            ' exception.
            If ex.Message.Contains("The remote server returned an error: (407) Proxy Authentication Required.") Then
                Return "-1"
            Else
                Throw New Exception("Webrequest: Check network configuration.")
            End If
        End Try
    End Function

    Private Function getHomePageURL(myURI As String, blnUseProxyServer As Boolean, Optional strUserAgent As String = Nothing, Optional strProxyUserName As String = Nothing, Optional strProxyPassword As String = Nothing, Optional strProxyServer As String = Nothing) As String
        Try
            Dim req As HttpWebRequest = CType(WebRequest.Create(myURI), HttpWebRequest)
            If blnUseProxyServer = True Then
                'Add Proxy Support
                Dim webProxy As New WebProxy
                webProxy.Address = New Uri(strProxyServer)
                If strProxyUserName <> Nothing And strProxyPassword <> Nothing Then
                    'Add Proxy Credentials
                    webProxy.Credentials = New NetworkCredential(strProxyUserName, strProxyPassword)
                End If
                'Adding proxy to WebRequest
                req.Proxy = webProxy
            End If

            req.UserAgent = strUserAgent
            Dim resp As HttpWebResponse = CType(req.GetResponse, HttpWebResponse)
            getHomePageURL = resp.ResponseUri.ToString
            resp.Close()
            getHomePageURL = getHomePageURL.Substring(myURI.Length)
            Return getHomePageURL
        Catch ex As Exception
            ' Any failure, including a final address shorter than myURI, returns Nothing.
            Return Nothing
        End Try
    End Function

End Module
