Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Stand-in for Windows' COM object MSXML2.ServerXMLHTTP, which is not here. Mono's CreateObject
''' makes the class of the program whose ProgId fits, so Common.SaveWebPageToFile_XML2 gets this
''' one. It holds only the members Common.vb calls and does the request through HttpWebRequest
''' (so through the configured proxy too).
''' </summary>
<ProgId("MSXML2.ServerXMLHTTP")>
Public Class ServerXMLHTTP
    Private sMethod, sUrl As String
    Private bAsync As Boolean
    Private ReadOnly oDone As New ManualResetEvent(False)

    ''' <summary>0 to 4; 4 means the answer is complete.</summary>
    Public readyState As Integer
    Public status As Integer
    Public responseBody As Byte()

    Public Sub open(method As String, url As String, Optional async As Object = Nothing, Optional user As Object = Nothing, Optional password As Object = Nothing)
        sMethod = method
        sUrl = url
        bAsync = If(async Is Nothing, False, CBool(async))
        readyState = 1
    End Sub

    Public Sub send(Optional body As Object = Nothing)
        If bAsync Then
            ThreadPool.QueueUserWorkItem(Sub() Fetch())
        Else
            Fetch()
        End If
    End Sub

    Public Function waitForResponse(Optional timeoutSeconds As Object = Nothing) As Boolean
        Return oDone.WaitOne(If(timeoutSeconds Is Nothing, Timeout.Infinite, CInt(timeoutSeconds) * 1000))
    End Function

    ''' <summary>
    ''' Any failure (a bad URL, a lost connection) still ends the request, with status 0, so the
    ''' caller does not wait out its timeout and no exception escapes the worker thread.
    ''' </summary>
    Private Sub Fetch()
        Try
            Dim oRequest As HttpWebRequest = CType(WebRequest.Create(sUrl), HttpWebRequest)
            oRequest.Method = sMethod
            Dim oResponse As HttpWebResponse
            Try
                oResponse = CType(oRequest.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                oResponse = CType(ex.Response, HttpWebResponse)
            End Try
            Using oBuffer As New MemoryStream()
                oResponse.GetResponseStream().CopyTo(oBuffer)
                responseBody = oBuffer.ToArray()
                status = oResponse.StatusCode
            End Using
            oResponse.Close()
        Catch ex As Exception
        End Try
        readyState = 4
        oDone.Set()
    End Sub
End Class
