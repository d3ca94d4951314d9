Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

' Stand-in web: an HTTP proxy on 127.0.0.1 that answers every site ixnerel reads. Each site is a
' Module with "Public Function Answer(ask As WebAsk) As WebAnswer" that returns Nothing for URLs
' that are not its own; an URL that no module takes answers 404.
Public Class StandInServer
    Private ReadOnly oListener As TcpListener
    Private ReadOnly sListingsFile As String
    Private Shared ReadOnly aoSites As MethodInfo() = (From t In GetType(StandInServer).Assembly.GetTypes()
                                                        Let m = t.GetMethod("Answer", BindingFlags.Public Or BindingFlags.Static)
                                                        Where m IsNot Nothing AndAlso m.ReturnType Is GetType(WebAnswer)
                                                        Select m).ToArray()

    ''' <summary>Port 0 takes a free port; see Port.</summary>
    Public Sub New(port As Integer, listingsFile As String)
        oListener = New TcpListener(IPAddress.Loopback, port)
        sListingsFile = listingsFile
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        oListener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        oListener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = oListener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub() Serve(client))
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim ask As WebAsk = WebAsk.Read(stream, XElement.Load(sListingsFile))
                If ask Is Nothing Then Return
                Dim answer As WebAnswer = Nothing
                Try
                    For Each m In aoSites
                        answer = CType(m.Invoke(Nothing, {ask}), WebAnswer)
                        If answer IsNot Nothing Then Exit For
                    Next
                Catch ex As TargetInvocationException
                    ' A request that a module cannot read (a missing parameter, say) is an unknown URL.
                    answer = Nothing
                End Try
                If answer Is Nothing Then answer = WebAnswer.NotFound()
                answer.Write(stream, ask.Method = "HEAD")
            Catch ex As IOException
            End Try
        End Using
    End Sub
End Class

''' <summary>One request as the proxy received it.</summary>
Public Class WebAsk
    Public Method, Host, Path, RawQuery As String
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Query As Specialized.NameValueCollection
    Public Body As Byte()
    ''' <summary>The root of listings.xml.</summary>
    Public Listings As XElement

    Public Shared Function Read(stream As Stream, listings As XElement) As WebAsk
        Dim lines As New List(Of String)
        Dim line As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then
                If line.Length = 0 Then Exit Do
                lines.Add(line.ToString())
                line.Clear()
            ElseIf b <> 13 Then
                line.Append(ChrW(b))
            End If
        Loop
        Dim ask As New WebAsk With {.Listings = listings}
        Dim parts As String() = lines(0).Split(" "c)
        ask.Method = parts(0).ToUpperInvariant()
        Dim url As String = parts(1)
        For Each h In lines.Skip(1)
            Dim c As Integer = h.IndexOf(":"c)
            If c > 0 Then ask.Headers(h.Substring(0, c).Trim()) = h.Substring(c + 1).Trim()
        Next
        If url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
            url = url.Substring(7)
            Dim slash As Integer = url.IndexOf("/"c)
            ask.Host = If(slash < 0, url, url.Substring(0, slash))
            url = If(slash < 0, "/", url.Substring(slash))
        Else
            ask.Host = If(ask.Headers.ContainsKey("Host"), ask.Headers("Host"), "")
        End If
        ask.Host = ask.Host.Split(":"c)(0).ToLowerInvariant()
        Dim q As Integer = url.IndexOf("?"c)
        ask.Path = If(q < 0, url, url.Substring(0, q))
        ask.RawQuery = If(q < 0, "", url.Substring(q + 1))
        ' CleanUpURL writes accents as single Latin-1 bytes.
        ask.Query = Web.HttpUtility.ParseQueryString(ask.RawQuery, Encoding.GetEncoding(28591))
        If ask.Headers.ContainsKey("Expect") Then
            Dim cont As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            stream.Write(cont, 0, cont.Length)
        End If
        Dim length As Integer = If(ask.Headers.ContainsKey("Content-Length"), CInt(ask.Headers("Content-Length")), 0)
        ask.Body = New Byte(length - 1) {}
        Dim got As Integer = 0
        While got < length
            Dim n As Integer = stream.Read(ask.Body, got, length - got)
            If n <= 0 Then Exit While
            got += n
        End While
        Return ask
    End Function

    ''' <summary>True when the host is one of the given names and the path is the given one (any case).</summary>
    Public Function IsAt(hosts As String, path As String) As Boolean
        Return hosts.Split("|"c).Contains(Host) AndAlso String.Equals(Me.Path, path, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The date of a day offset from today.</summary>
    Public Shared Function Day(offset As Object) As Date
        Return Date.Today.AddDays(CInt(offset))
    End Function

    ''' <summary>The film element of listings.xml with this id.</summary>
    Public Function Film(id As String) As XElement
        Return Listings.<film>.First(Function(f) f.@id = id)
    End Function

    ''' <summary>The country element of listings.xml with this name.</summary>
    Public Function Country(name As String) As XElement
        Return Listings.<country>.First(Function(c) c.@name = name)
    End Function
End Class

''' <summary>An answer: status, content type and body; always sent with Content-Length.</summary>
Public Class WebAnswer
    Public Status As Integer = 200
    Public ContentType As String = "text/html; charset=utf-8"
    Public Body As Byte()

    Public Shared Function Html(text As String, Optional encoding As Encoding = Nothing) As WebAnswer
        Dim enc As Encoding = If(encoding, New UTF8Encoding(False))
        Return New WebAnswer With {.Body = enc.GetBytes(text), .ContentType = "text/html; charset=" & enc.WebName}
    End Function

    Public Shared Function Xml(text As String) As WebAnswer
        Return New WebAnswer With {.Body = New UTF8Encoding(False).GetBytes(text), .ContentType = "text/xml; charset=utf-8"}
    End Function

    ''' <summary>A small blank JPEG image (posters, backdrops).</summary>
    Public Shared Function Jpeg() As WebAnswer
        Using bmp As New Drawing.Bitmap(4, 6), ms As New MemoryStream()
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Jpeg)
            Return New WebAnswer With {.Body = ms.ToArray(), .ContentType = "image/jpeg"}
        End Using
    End Function

    ''' <summary>A small movie file of over 5000 bytes (the trailer classes take 5000 or less for a reference movie).</summary>
    Public Shared Function Movie(name As String) As WebAnswer
        Dim body As Byte() = Encoding.ASCII.GetBytes(String.Concat(Enumerable.Repeat(name & " ", 6000 \ (name.Length + 1) + 1)))
        Return New WebAnswer With {.Body = body, .ContentType = "video/quicktime"}
    End Function

    Public Shared Function NotFound() As WebAnswer
        Return New WebAnswer With {.Status = 404, .Body = Encoding.ASCII.GetBytes("Not Found")}
    End Function

    Public Sub Write(stream As Stream, headOnly As Boolean)
        Dim head As String = "HTTP/1.1 " & Status & If(Status = 200, " OK", If(Status = 404, " Not Found", " Status")) & vbCrLf &
                             "Content-Type: " & ContentType & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(head)
        stream.Write(bytes, 0, bytes.Length)
        If Not headOnly Then stream.Write(Body, 0, Body.Length)
        stream.Flush()
    End Sub
End Class
