' Downloads content over HTTP with HttpWebRequest, either as raw bytes or as text. The two byte
' downloaders follow the same path: derive a key from the part of the url before any tab, build a
' request that bypasses caching with a 10 second timeout, call App_Ready, then read the response
' one byte at a time into a list. The cancellable variant also reports progress and stops when its
' caller sets a flag. GetURL sends a GET carrying a fixed set of cookies and returns the body as a
' string. None of them rethrows: a failure yields the bytes read so far, an empty string or the
' error message.
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net

Namespace CompanyContactUpdater
Partial Public Module General

    ''' <summary>
    ''' Looked up by the key taken from the text before the first tab in the url.
    ''' </summary>
    Dim _requestCache As Dictionary(Of String, Net.WebRequest)

    ''' <summary>
    ''' The url is late-bound, so string members such as Contains are resolved at run time.
    ''' </summary>
    Friend Function DownloadBytes(ByVal url As Object) As Byte()

        Dim myData = New List(Of Byte)

        Dim response As WebResponse = Nothing
        Dim dataStream As Stream = Nothing

        Try

            Dim bFileName = ""

            If url.Contains(vbTab) Then
                ' InStr gives the 1-based tab position, so Mid keeps the text up to and including
                ' the tab, which Replace then removes; for example "a.bin<tab>x" gives "a.bin".
                bFileName = CStr(Mid(url, 1, InStr(CStr(url), vbTab, CompareMethod.Text))).Replace(vbTab, "")
            Else
                bFileName = url
            End If

            Try
                Dim wb = _requestCache(bFileName)
            Catch ex As Exception
            End Try

            ' The request is built from the full url, including any text after the tab.
            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)

            ' NoCacheNoStore forces every call to go to the server rather than any local cache.
            request.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
            request.CookieContainer = New CookieContainer()
            ' The referer is the requested url itself, normalised through Uri.
            request.Referer = New Uri(url).ToString()
            request.Timeout = 10 * 1000
            Call App_Ready()

            ' Get response
            response = request.GetResponse()

            ' Get the response stream into a reader
            dataStream = response.GetResponseStream()

            ' The first byte is read before the loop, so each pass stores the byte already in hand
            ' and then fetches the next one.
            Dim bt As Byte = dataStream.ReadByte
            Dim iBytesRead As Integer = -1

            ' For a 3-byte body: store b1, read b2, store b2, read b3, store b3, read -1 and exit,
            ' so every byte is kept exactly once.
            Do Until bt = -1

                Try
                    myData.Add(bt)
                Catch ex As Exception
                End Try

                Try
                    iBytesRead = dataStream.ReadByte

                    If iBytesRead = -1 Then
                        Exit Do
                    End If

                    If iBytesRead < 60000 Then
                        bt = CByte(iBytesRead)
                    End If
                Catch ex As Exception
                    ' A read failure ends the loop quietly, and the bytes gathered so far are
                    ' returned.
                    Exit Do
                End Try

            Loop

            dataStream.Close()
            response.Close()

            Return myData.ToArray

        Catch ex As Exception

            ' Messages are matched by their exact English text, compared in URL-encoded form. An
            ' abort returns what was read. A timeout, a dropped connection or any other error
            ' falls through to the final Return, which also gives back the partial data.
            Select Case Web.HttpUtility.UrlEncode(ex.Message)
                Case Web.HttpUtility.UrlEncode("Thread was being aborted")
                    Return myData.ToArray

                Case Web.HttpUtility.UrlEncode("The operation has timed out"), Web.HttpUtility.UrlEncode("The underlying connection was closed: An unexpected error occurred on a receive.")

            End Select

        Finally
            ' Closes the response on every exit path, including exceptions thrown before the
            ' stream is reached.
            If response IsNot Nothing Then response.Close()
        End Try

        Return myData.ToArray

    End Function

    ''' <summary>
    ''' Same download as DownloadBytes. Through ByRef, iProgress holds the count of bytes stored so
    ''' far, and setting bComplete to True makes the loop stop at its next check.
    ''' </summary>
    Friend Function DownloadBytesCancellable(url As Object, ByRef iProgress As Integer, ByRef bComplete As Boolean) As Byte()
        Dim myData = New List(Of Byte)

        Dim response As WebResponse = Nothing
        Dim dataStream As Stream = Nothing

        Try

            Dim bFileName = ""

            If url.Contains(vbTab) Then
                bFileName = CStr(Mid(url, 1, InStr(CStr(url), vbTab, CompareMethod.Text))).Replace(vbTab, "")
            Else
                bFileName = url
            End If

            Try
                Dim wb = _requestCache(bFileName)
            Catch ex As Exception
            End Try

            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)

            request.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
            request.CookieContainer = New CookieContainer()
            request.Referer = New Uri(url).ToString()
            request.Timeout = 10 * 1000
            Call App_Ready()

            ' Get response
            response = request.GetResponse()

            ' Get the response stream into a reader
            dataStream = response.GetResponseStream()

            Dim bt As Byte = dataStream.ReadByte
            Dim iBytesRead As Integer = -1

            ' bComplete is tested before each byte is stored, so a cancelled call returns only the
            ' bytes gathered before the flag was seen.
            Do Until bt = -1 Or bComplete

                Try
                    myData.Add(bt)
                Catch ex As Exception
                End Try

                Try
                    iBytesRead = dataStream.ReadByte

                    If iBytesRead = -1 Then
                        Exit Do
                    End If

                    If iBytesRead < 60000 Then
                        bt = CByte(iBytesRead)
                    End If
                Catch ex As Exception
                    Exit Do
                End Try

                ' Updated after each byte, so the count is at most one read behind the stream.
                iProgress = myData.Count

            Loop

            dataStream.Close()
            response.Close()

            ' Set again after the loop, so the final value equals the length of the returned
            ' array.
            iProgress = myData.Count

            Return myData.ToArray

        Catch ex As Exception

            Select Case Web.HttpUtility.UrlEncode(ex.Message)
                Case Web.HttpUtility.UrlEncode("Thread was being aborted")
                    Return myData.ToArray

                Case Web.HttpUtility.UrlEncode("The operation has timed out"), Web.HttpUtility.UrlEncode("The underlying connection was closed: An unexpected error occurred on a receive.")

            End Select

        Finally
            If response IsNot Nothing Then response.Close()
        End Try

        Return myData.ToArray
    End Function
    ''' <summary>
    ''' Fetches a page as text using a browser-like request with a preset session, returning an
    ''' empty string or an error message instead of throwing.
    ''' </summary>
    Friend Function GetURL(url As Object) As String

        Dim response As WebResponse = Nothing
        Dim dataStream As Stream = Nothing

        Try

            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)

            request.Method = "GET"
            request.UseDefaultCredentials = True
            ' The header and the cache policy together keep both the server side and the client
            ' side from serving stored copies.
            request.Headers.Add("Cache-Control", "no-cache")

            request.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
            ' Compressed responses are inflated before reading, so the reader sees plain text.
            request.AutomaticDecompression = DecompressionMethods.Deflate Or DecompressionMethods.GZip
            request.UserAgent = ("TestUser")
            request.CookieContainer = New CookieContainer()
            ' Cookies are scoped either to the whole domain, with a leading dot, or to one host,
            ' so each is sent only to matching hosts.
            request.CookieContainer.Add(New Cookie("SITESERVER", "ID=SESSION_ID_PLACEHOLDER", "/", ".portal.example"))
            request.CookieContainer.Add(New Cookie("__utma", "203422809.1767084201.1268181453.1268381983.1268561646.33", "/", ".portal.example"))
            request.CookieContainer.Add(New Cookie("__utmb", "203422809", "/", ".portal.example"))
            request.CookieContainer.Add(New Cookie("__utmc", "203422809", "/", ".portal.example"))

            request.CookieContainer.Add(New Cookie("ASPSESSIONIDCSTDQTCD", "SESSION_ID_PLACEHOLDER", "/", "www.portal.example"))

            request.CookieContainer.Add(New Cookie("ID", "3632459", "/", "www.portal.example"))
            request.CookieContainer.Add(New Cookie("Path", "", "/", "www.portal.example"))
            request.CookieContainer.Add(New Cookie("GUID", "GUID_PLACEHOLDER", "/", "www.portal.example"))
            request.CookieContainer.Add(New Cookie("Level", "USER", "/", "www.portal.example"))
            request.CookieContainer.Add(New Cookie("UserName", "demo_user", "/", "www.portal.example"))

            ' Declared as Object, so GetResponseStream and Close are resolved late-bound.
            Dim output As Object = request.GetResponse()

            ' Get the response stream into a reader
            dataStream = output.GetResponseStream

            Dim reader As New StreamReader(dataStream)

            ' Read the contents
            Dim responseFromServer As String = reader.ReadToEnd.ToString()

            reader.Close()

            output.Close()

            Return responseFromServer

        Catch ex As Exception

            Select Case Web.HttpUtility.UrlEncode(ex.Message)
                Case Web.HttpUtility.UrlEncode("Thread was being aborted")
                    Return ""

                ' Abort, timeout and dropped-connection errors all return an empty string.
                Case Web.HttpUtility.UrlEncode("The operation has timed out"), Web.HttpUtility.UrlEncode("The underlying connection was closed: An unexpected error occurred on a receive.")
                    Return ""

                Case Else
                    ' Any other error returns its message text, which callers receive in place of
                    ' page content.
                    Return ex.Message

            End Select

        Finally
            ' Closes the stream even when reading fails partway through.
            If dataStream IsNot Nothing Then dataStream.Close()
        End Try

    End Function

End Module
End Namespace
