Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Serves the web application in a folder (Global.asax, Web.config, bin/) on http://127.0.0.1:&lt;port&gt;/
''' through System.Web, as IIS would: ValtatiaPCSMobileWebService.Host.exe &lt;port&gt; [application folder].
''' The folder defaults to the one above this program's bin/.
''' </summary>
Module modHost

    ''' <summary>
    ''' Returns 1 when no port is given. A port that is not numeric makes CInt throw.
    ''' </summary>
    Function Main(astrArgs As String()) As Integer
        If astrArgs.Length < 1 Then
            Console.Error.WriteLine("Usage: ValtatiaPCSMobileWebService.Host.exe <port> [application folder]")
            Return 1
        End If
        Dim intPort As Integer = CInt(astrArgs(0))
        Dim strAppPath As String
        If astrArgs.Length > 1 Then
            strAppPath = Path.GetFullPath(astrArgs(1))
        Else
            ' BaseDirectory ends with a separator, which is trimmed so GetDirectoryName returns
            ' the parent folder. For example, C:\app\bin\ becomes C:\app\bin, then C:\app.
            strAppPath = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        End If
        ' Relative paths in Web.config (LogPath) resolve against the application folder.
        Directory.SetCurrentDirectory(strAppPath)

        ' This creates a separate application domain for the folder at virtual path "/" and
        ' returns a proxy to an AppHost inside it. The assembly holding AppHost must be loadable
        ' from that application.
        Dim ahApp As AppHost = CType(ApplicationHost.CreateApplicationHost(GetType(AppHost), "/", strAppPath), AppHost)

        Dim hlListener As New HttpListener
        ' Only loopback requests are accepted.
        hlListener.Prefixes.Add($"http://127.0.0.1:{intPort}/")
        hlListener.Start()
        Console.WriteLine($"Serving {strAppPath} on http://127.0.0.1:{intPort}/")

        While hlListener.IsListening
            ' GetContext is used in a plain loop: BeginGetContext's callback does not fire here.
            Dim hlcContext As HttpListenerContext = hlListener.GetContext()
            ' Each request runs on a pool thread, so one slow request does not hold up accepting
            ' the next.
            ThreadPool.QueueUserWorkItem(Sub() Serve(ahApp, hlcContext))
        End While
        Return 0
    End Function

    ''' <summary>
    ''' Copies the listener request into a plain serializable object, because only such values cross
    ''' into the application's domain.
    ''' </summary>
    Private Sub Serve(ahApp As AppHost, hlcContext As HttpListenerContext)
        Try
            Dim hrqRequest As New HostRequest
            With hlcContext.Request
                hrqRequest.Verb = .HttpMethod
                hrqRequest.Path = .Url.AbsolutePath
                ' The leading "?" is removed here, and GetRawUrl adds it back.
                hrqRequest.Query = .Url.Query.TrimStart("?"c)
                hrqRequest.HeaderNames = .Headers.AllKeys
                ' For a header name that repeats, the collection's indexer returns its values
                ' joined with commas.
                hrqRequest.HeaderValues = .Headers.AllKeys.Select(Function(strName) .Headers(strName)).ToArray()
                ' The whole body is read into memory before processing, which is why the worker
                ' request reports it all as preloaded.
                Using msBody As New MemoryStream
                    .InputStream.CopyTo(msBody)
                    hrqRequest.Body = msBody.ToArray()
                End Using
            End With

            Dim hrsResponse As HostResponse = ahApp.Process(hrqRequest)

            With hlcContext.Response
                .StatusCode = hrsResponse.Status
                .StatusDescription = hrsResponse.StatusDescription
                For intIndex As Integer = 0 To hrsResponse.HeaderNames.Count - 1
                    ' These headers are left to the listener. The length comes from
                    ' ContentLength64 below. Content type must go through its own property.
                    Select Case hrsResponse.HeaderNames(intIndex).ToLowerInvariant()
                        Case "content-length", "transfer-encoding", "connection", "keep-alive", "server", "date"
                        Case "content-type"
                            .ContentType = hrsResponse.HeaderValues(intIndex)
                        Case Else
                            .Headers.Add(hrsResponse.HeaderNames(intIndex), hrsResponse.HeaderValues(intIndex))
                    End Select
                Next
                ' Setting the length before writing sends the reply with a fixed length instead of
                ' chunked.
                .ContentLength64 = hrsResponse.Body.Length
                .OutputStream.Write(hrsResponse.Body, 0, hrsResponse.Body.Length)
                .Close()
            End With
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            ' Setting a 500 status can itself fail if the response was already sent or closed, so
            ' any error here is ignored.
            Try
                hlcContext.Response.StatusCode = 500
                hlcContext.Response.Close()
            Catch
            End Try
        End Try
    End Sub

End Module

<Serializable>
Public Class HostRequest
    Public Verb As String
    Public Path As String
    Public Query As String
    Public HeaderNames As String()
    Public HeaderValues As String()
    Public Body As Byte()
End Class

''' <summary>
''' The defaults mean a request that never sends a status or body is answered with 200 OK and an
''' empty body.
''' </summary>
<Serializable>
Public Class HostResponse
    Public Status As Integer = 200
    Public StatusDescription As String = "OK"
    Public HeaderNames As New List(Of String)
    Public HeaderValues As New List(Of String)
    Public Body As Byte() = {}
End Class

''' <summary>
''' Lives in the application's domain and hands each request to HttpRuntime.
''' </summary>
Public Class AppHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' HttpRuntime can finish the request on another thread, so this waits for EndOfRequest for up
    ''' to 10 minutes. After a timeout, it returns whatever has been collected, with the body still
    ''' empty.
    ''' </summary>
    Public Function Process(hrqRequest As HostRequest) As HostResponse
        Dim hwrRequest As New HostWorkerRequest(hrqRequest)
        HttpRuntime.ProcessRequest(hwrRequest)
        hwrRequest.Finished.WaitOne(TimeSpan.FromMinutes(10))
        Return hwrRequest.Response
    End Function

    ''' <summary>
    ''' Nothing gives the remoting lease no expiry, so the proxy that Main holds for the life of the
    ''' process keeps working.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>
''' One request as System.Web sees it: verb, headers and body from the listener, and the status,
''' headers and body it writes collected for the reply.
''' </summary>
Friend Class HostWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly m_hrqRequest As HostRequest
    Private ReadOnly m_msBody As New MemoryStream
    Public ReadOnly Response As New HostResponse
    Public ReadOnly Finished As New ManualResetEvent(False)

    Public Sub New(hrqRequest As HostRequest)
        ' The base class gets the page path without its leading slash, plus the query. Its output
        ' writer is TextWriter.Null because all output is captured by the overrides below.
        MyBase.New(hrqRequest.Path.TrimStart("/"c), hrqRequest.Query, TextWriter.Null)
        m_hrqRequest = hrqRequest
    End Sub

    ''' <summary>
    ''' Matches case-insensitively and returns the first header found, or Nothing when the request
    ''' has no such header.
    ''' </summary>
    Private Function Header(strName As String) As String
        For intIndex As Integer = 0 To m_hrqRequest.HeaderNames.Length - 1
            If String.Equals(m_hrqRequest.HeaderNames(intIndex), strName, StringComparison.OrdinalIgnoreCase) Then
                Return m_hrqRequest.HeaderValues(intIndex)
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return m_hrqRequest.Verb
    End Function

    Public Overrides Function GetUriPath() As String
        Return m_hrqRequest.Path
    End Function

    Public Overrides Function GetRawUrl() As String
        Return If(String.IsNullOrEmpty(m_hrqRequest.Query), m_hrqRequest.Path, m_hrqRequest.Path & "?" & m_hrqRequest.Query)
    End Function

    Public Overrides Function GetKnownRequestHeader(intIndex As Integer) As String
        Return Header(GetKnownRequestHeaderName(intIndex))
    End Function

    ''' <summary>
    ''' Every request header that is not in System.Web's known list is passed on here as a name and
    ''' value pair.
    ''' </summary>
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim lstHeaders As New List(Of String())
        For intIndex As Integer = 0 To m_hrqRequest.HeaderNames.Length - 1
            If GetKnownRequestHeaderIndex(m_hrqRequest.HeaderNames(intIndex)) < 0 Then
                lstHeaders.Add({m_hrqRequest.HeaderNames(intIndex), m_hrqRequest.HeaderValues(intIndex)})
            End If
        Next
        Return lstHeaders.ToArray()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_hrqRequest.Body
    End Function

    Public Overrides Function GetPreloadedEntityBodyLength() As Integer
        Return m_hrqRequest.Body.Length
    End Function

    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return m_hrqRequest.Body.Length
    End Function

    ''' <summary>
    ''' The whole body is already preloaded, so ReadEntityBody returns 0 to say there is nothing
    ''' more to read.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function ReadEntityBody(abytBuffer As Byte(), intSize As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Both addresses are fixed to loopback, matching the only prefix the listener accepts.
    ''' </summary>
    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function

    Public Overrides Function GetLocalAddress() As String
        Return "127.0.0.1"
    End Function

    Public Overrides Sub SendStatus(intStatusCode As Integer, strStatusDescription As String)
        Response.Status = intStatusCode
        Response.StatusDescription = strStatusDescription
    End Sub

    ''' <summary>
    ''' Headers are collected in the order they are sent, and Serve filters them later.
    ''' </summary>
    Public Overrides Sub SendKnownResponseHeader(intIndex As Integer, strValue As String)
        Response.HeaderNames.Add(GetKnownResponseHeaderName(intIndex))
        Response.HeaderValues.Add(strValue)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(strName As String, strValue As String)
        Response.HeaderNames.Add(strName)
        Response.HeaderValues.Add(strValue)
    End Sub

    Public Overrides Sub SendResponseFromMemory(abytData As Byte(), intLength As Integer)
        m_msBody.Write(abytData, 0, intLength)
    End Sub

    ''' <summary>
    ''' Only the requested range is copied. A single Read can return fewer bytes than asked for, so
    ''' only intRead bytes are appended.
    ''' </summary>
    Public Overrides Sub SendResponseFromFile(strFileName As String, lngOffset As Long, lngLength As Long)
        Using fsFile As New FileStream(strFileName, FileMode.Open, FileAccess.Read)
            Dim abytFile(CInt(lngLength) - 1) As Byte
            fsFile.Seek(lngOffset, SeekOrigin.Begin)
            Dim intRead As Integer = fsFile.Read(abytFile, 0, abytFile.Length)
            m_msBody.Write(abytFile, 0, intRead)
        End Using
    End Sub

    ''' <summary>
    ''' Nothing is flushed early, because the reply is sent only after EndOfRequest.
    ''' </summary>
    Public Overrides Sub FlushResponse(blnFinalFlush As Boolean)
    End Sub

    ''' <summary>
    ''' The body must be stored before Finished is set. Otherwise Process could return the response
    ''' with its empty default body.
    ''' </summary>
    Public Overrides Sub EndOfRequest()
        Response.Body = m_msBody.ToArray()
        Finished.Set()
    End Sub

End Class
