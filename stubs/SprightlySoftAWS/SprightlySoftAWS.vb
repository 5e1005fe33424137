' Stand-in for the SprightlySoftAWS library, which no package registry here serves. It holds only
' the members the program calls and does their work over the framework's HttpWebRequest.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Namespace SprightlySoftAWS

    Public Class REST
        Public Property ResponseHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property ResponseStatusCode As Integer
        Public Property ResponseStatusDescription As String = String.Empty
        Public Property ErrorNumber As Integer
        Public Property ErrorDescription As String = String.Empty
        Public Property LogData As String = String.Empty
        Public Property TimeoutSeconds As Integer = 100
        Public Property IgnoreSSLCertificateErrors As Boolean

        ''' <summary>
        ''' Path-style address: scheme, endpoint, bucket, key and the query, if any.
        ''' </summary>
        Public Function BuildS3RequestURL(useSSL As Boolean, endpoint As String, bucket As String, key As String, query As String) As String
            Dim url As String = If(useSSL, "https://", "http://") & endpoint & "/" & bucket & "/" & Uri.EscapeUriString(key)
            If Not String.IsNullOrEmpty(query) Then url &= "?" & query
            Return url
        End Function

        ''' <summary>
        ''' S3's request signature: HMAC-SHA1 with the secret key over the method, Content-MD5,
        ''' Content-Type, Date and the resource, in Base64 behind "AWS accessKey:".
        ''' </summary>
        Public Function GetS3AuthorizationValue(url As String, method As String, headers As Dictionary(Of String, String), accessKey As String, secretKey As String) As String
            ' This stub leaves x-amz- headers and query subresources out of the signed text,
            ' though S3's version 2 signature includes them, so a request that carries them is not
            ' signed as S3 expects.
            Dim stringToSign As String = method & vbLf & HeaderValue(headers, "Content-MD5") & vbLf & HeaderValue(headers, "Content-Type") & vbLf & HeaderValue(headers, "Date") & vbLf & New Uri(url).AbsolutePath
            Using hmac As New HMACSHA1(Encoding.UTF8.GetBytes(secretKey))
                Return "AWS " & accessKey & ":" & Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(stringToSign)))
            End Using
        End Function

        Private Shared Function HeaderValue(headers As Dictionary(Of String, String), name As String) As String
            Dim value As String = Nothing
            Return If(headers.TryGetValue(name, value), value, String.Empty)
        End Function

        Public Function MakeRequest(url As String, method As String, headers As Dictionary(Of String, String), body As String) As Boolean
            Try
                Dim request As HttpWebRequest = CreateRequest(url, method, headers)
                If Not String.IsNullOrEmpty(body) Then
                    Dim data As Byte() = Encoding.UTF8.GetBytes(body)
                    Using stream As Stream = request.GetRequestStream()
                        stream.Write(data, 0, data.Length)
                    End Using
                End If
                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    ReadResponse(response)
                End Using
                Return True
            Catch ex As Exception
                Fail(ex)
                Return False
            End Try
        End Function

        Protected Function CreateRequest(url As String, method As String, headers As Dictionary(Of String, String)) As HttpWebRequest
            ResponseHeaders.Clear()
            ResponseStatusCode = 0
            ResponseStatusDescription = String.Empty
            ErrorNumber = 0
            ErrorDescription = String.Empty
            LogData = method & " " & url
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method
            request.Timeout = TimeoutSeconds * 1000
            If IgnoreSSLCertificateErrors Then request.ServerCertificateValidationCallback = Function(s, c, ch, e) True
            For Each header In headers
                Select Case header.Key.ToLowerInvariant()
                    Case "date"
                        request.Date = DateTime.Parse(header.Value, Globalization.CultureInfo.InvariantCulture)
                    Case "range"
                        Dim range As String() = header.Value.Substring(header.Value.IndexOf("="c) + 1).Split("-"c)
                        request.AddRange(Long.Parse(range(0)), Long.Parse(range(1)))
                    Case Else
                        request.Headers(header.Key) = header.Value
                End Select
            Next
            Return request
        End Function

        Protected Sub ReadResponse(response As HttpWebResponse)
            ResponseStatusCode = CInt(response.StatusCode)
            ResponseStatusDescription = response.StatusDescription
            For Each name As String In response.Headers.AllKeys
                ResponseHeaders(name) = response.Headers(name)
            Next
            LogData &= vbCrLf & ResponseStatusCode & " " & ResponseStatusDescription
        End Sub

        Protected Sub Fail(ex As Exception)
            Dim webError = TryCast(ex, WebException)
            If webError IsNot Nothing Then
                ErrorNumber = CInt(webError.Status)
                Dim response = TryCast(webError.Response, HttpWebResponse)
                If response IsNot Nothing Then ReadResponse(response)
            Else
                ErrorNumber = -1
            End If
            ErrorDescription = ex.Message
            LogData &= vbCrLf & ex.Message
        End Sub
    End Class

    Namespace S3

        Public Class ListBucket
            Inherits REST

            Public Function ListBucket(useSSL As Boolean, endpoint As String, bucket As String, prefix As String, delimiter As String, accessKey As String, secretKey As String) As Boolean
                Dim query As String = "prefix=" & Uri.EscapeDataString(If(prefix, String.Empty))
                If Not String.IsNullOrEmpty(delimiter) Then query &= "&delimiter=" & Uri.EscapeDataString(delimiter)
                Dim url As String = BuildS3RequestURL(useSSL, endpoint, bucket, String.Empty, query)
                Dim headers As New Dictionary(Of String, String) From {{"Date", DateTime.UtcNow.ToString("R")}}
                headers.Add("Authorization", GetS3AuthorizationValue(url, "GET", headers, accessKey, secretKey))
                Return MakeRequest(url, "GET", headers, String.Empty)
            End Function
        End Class

        Public Class DownloadEstimate
            Inherits REST

            Public Event ProgressChanged()

            Public Property LimitKBpsSpeed As Single
            Public Property AbortIfNoProgressChangedSeconds As Integer
            Public ReadOnly Property BytesTransfered As Long
            Public ReadOnly Property BytesTotal As Long
            Public ReadOnly Property CurrentKBpsSpeed As Double
            Public ReadOnly Property SecondsElapsed As Integer
            Private _request As HttpWebRequest
            Private _aborted As Boolean

            ''' <summary>
            ''' Writes the response to outFile, appended to what is there when append is True (a resumed download).
            ''' </summary>
            Public Function DownloadFile(url As String, method As String, headers As Dictionary(Of String, String), outFile As String, append As Boolean) As Boolean
                _BytesTransfered = 0
                _BytesTotal = 0
                Dim watch As Stopwatch = Stopwatch.StartNew()
                Try
                    _request = CreateRequest(url, method, headers)
                    If AbortIfNoProgressChangedSeconds > 0 Then _request.ReadWriteTimeout = AbortIfNoProgressChangedSeconds * 1000
                    If _aborted Then _request.Abort()
                    Using response As HttpWebResponse = CType(_request.GetResponse(), HttpWebResponse)
                        ReadResponse(response)
                        _BytesTotal = response.ContentLength
                        Using source As Stream = response.GetResponseStream(), target As New FileStream(outFile, If(append, FileMode.Append, FileMode.Create))
                            Dim buffer(65535) As Byte
                            Dim count As Integer = source.Read(buffer, 0, buffer.Length)
                            Do While count > 0
                                target.Write(buffer, 0, count)
                                _BytesTransfered += count
                                _SecondsElapsed = CInt(Math.Floor(watch.Elapsed.TotalSeconds))
                                _CurrentKBpsSpeed = BytesTransfered / 1000 / Math.Max(watch.Elapsed.TotalSeconds, 0.001)
                                RaiseEvent ProgressChanged()
                                ' Over the limit, wait until the average speed is back down to it.
                                If LimitKBpsSpeed > 0 Then
                                    Dim ahead As Double = BytesTransfered / 1000 / LimitKBpsSpeed - watch.Elapsed.TotalSeconds
                                    If ahead > 0 Then Threading.Thread.Sleep(CInt(ahead * 1000))
                                End If
                                count = source.Read(buffer, 0, buffer.Length)
                            Loop
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    Fail(ex)
                    Return False
                End Try
            End Function

            Public Sub Abort()
                _aborted = True
                If _request IsNot Nothing Then _request.Abort()
            End Sub
        End Class

    End Namespace

End Namespace
