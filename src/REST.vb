Imports System.Net
Imports System.Net.Security
Imports System.IO

''' <summary>
''' Each instance runs one HTTP request at a time through MakeRequest and keeps that request's
''' outcome (status, headers, body, error number and a timestamped log) in the read-only properties
''' until the next call replaces them; the signature methods at the end only forward to shared
''' functions and touch none of this state.
''' </summary>
Public Class REST

  ''' <summary>
  ''' Raised twice per request, once when State becomes 1 and once when it returns to 0, on the
  ''' thread that called MakeRequest, so a handler runs before the request is built and again after
  ''' the results are stored.
  ''' </summary>
  Public Event StateChangedEvent()

  Public ReadOnly Property Version() As String
    Get
      ' The version comes from the executing assembly's metadata, so it changes only when the
      ' assembly is rebuilt with a new version number.
      Dim MyAssembly As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName()
      Return MyAssembly.Version.Major & "." & MyAssembly.Version.Minor & "." & MyAssembly.Version.Build
    End Get
  End Property

  ''' <summary>
  ''' 0 means idle and 1 means a request is running; MakeRequest refuses to start unless this is 0.
  ''' </summary>
  Public ReadOnly Property State() As Integer
    Get
      Return InternalState
    End Get
  End Property
  ''' <summary>
  ''' Written only by MakeGetRequest and MakePostRequest, which set 1 on entry and 0 at their shared
  ''' exit label.
  ''' </summary>
  Private InternalState As Integer = 0

  ''' <summary>
  ''' 0 after a successful call; otherwise one of the codes set below: 1001 bad header character,
  ''' 1002 header rejected, 1003 no usable response, 1004 request stream would not open, 1006 body
  ''' could not be read, 1142 body could not be written.
  ''' </summary>
  Public ReadOnly Property ErrorNumber() As Integer
    Get
      Return InternalErrorNumber
    End Get
  End Property
  ''' <summary>
  ''' Reset to 0 at the start of every MakeRequest, so it only ever describes the most recent call.
  ''' </summary>
  Private InternalErrorNumber As Integer = 0

  Public ReadOnly Property ErrorDescription() As String
    Get
      Return InternalErrorDescription
    End Get
  End Property
  ''' <summary>
  ''' Filled from GetErrorDescriptionFromErrorNumber together with a detail string such as the
  ''' offending header and character.
  ''' </summary>
  Private InternalErrorDescription As String = ""

  ''' <summary>
  ''' Read at request time only; changing it has no effect on a request already in progress.
  ''' </summary>
  Public Property Proxy() As IWebProxy
    Get
      Return InternalProxy
    End Get
    Set(ByVal value As IWebProxy)
      InternalProxy = value
    End Set
  End Property
  Private InternalProxy As IWebProxy = Nothing

  ''' <summary>
  ''' When left as Nothing, requests carry the process's default credentials instead.
  ''' </summary>
  Public Property Credentials() As ICredentials
    Get
      Return InternalCredentials
    End Get
    Set(ByVal value As ICredentials)
      InternalCredentials = value
    End Set
  End Property
  Private InternalCredentials As ICredentials = Nothing

  ''' <summary>
  ''' When True, each new request gets its own certificate validation callback from the shared
  ''' module; when False, the request keeps the default validation.
  ''' </summary>
  Public Property IgnoreSSLCertificateErrors() As Boolean
    Get
      Return InternalIgnoreSSLCertificateErrors
    End Get
    Set(ByVal value As Boolean)
      InternalIgnoreSSLCertificateErrors = value
    End Set
  End Property
  ''' <summary>
  ''' Defaults to False, so no callback is attached unless a caller sets this.
  ''' </summary>
  Private InternalIgnoreSSLCertificateErrors As Boolean = False

  ''' <summary>
  ''' Copied onto each new request; when False, a 3xx reply reaches the caller instead of being
  ''' followed.
  ''' </summary>
  Public Property AllowAutoRedirect() As Boolean
    Get
      Return InternalAllowAutoRedirect
    End Get
    Set(ByVal value As Boolean)
      InternalAllowAutoRedirect = value
    End Set
  End Property
  Private InternalAllowAutoRedirect As Boolean = True

  ''' <summary>
  ''' Given in seconds and multiplied by 1000 for the request's Timeout, so the default of 100
  ''' becomes 100000 ms; values above 2147483 no longer fit in an Integer after that multiplication.
  ''' </summary>
  Public Property TimeoutSeconds() As Integer
    Get
      Return InternalTimeoutSeconds
    End Get
    Set(ByVal value As Integer)
      InternalTimeoutSeconds = value
    End Set
  End Property
  ''' <summary>
  ''' Covers the wait for the response headers, as HttpWebRequest.Timeout does, and not the reading
  ''' or writing of the body.
  ''' </summary>
  Private InternalTimeoutSeconds As Integer = 100

  ''' <summary>
  ''' Given in seconds and converted to milliseconds for HttpWebRequest.ReadWriteTimeout, which
  ''' bounds each read or write on the body stream; the default of 300 becomes 300000 ms.
  ''' </summary>
  Public Property ReadWriteTimeoutSeconds() As Integer
    Get
      Return InternalReadWriteTimeoutSeconds
    End Get
    Set(ByVal value As Integer)
      InternalReadWriteTimeoutSeconds = value
    End Set
  End Property
  Private InternalReadWriteTimeoutSeconds As Integer = 300

  ''' <summary>
  ''' A running text log with one timestamped line per step; MakeRequest clears it, so it holds only
  ''' the latest call, and Abort adds to it.
  ''' </summary>
  Public ReadOnly Property LogData() As String
    Get
      Return InternalLogData
    End Get
  End Property
  ''' <summary>
  ''' Each entry is a "yyyy-MM-dd HH:mm:ss:ff" time followed by three spaces and a message, ending
  ''' in vbNewLine.
  ''' </summary>
  Private InternalLogData As String = ""

  Public Sub New()

  End Sub

  ''' <summary>
  ''' The single public entry point: it resets all result fields, logs the inputs, sends PUT or POST
  ''' to MakePostRequest with SendData as the body, sends every other method to MakeGetRequest with
  ''' no body, and returns True only if the request succeeded and its body was read.
  ''' </summary>
  Public Function MakeRequest(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), Optional ByVal SendData As String = "") As Boolean

    Dim Response As Boolean

    ' Rejects a second call while State is 1, for example from a StateChangedEvent handler or
    ' another thread, because both calls would share the same result fields and MyRequest.
    If InternalState <> 0 Then
      Throw New Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)
    End If
    ' Every result field is cleared before the new request, so a call that fails early never shows
    ' the previous call's status, body or headers.
    InternalErrorNumber = 0
    InternalErrorDescription = ""
    InternalResponseString = ""
    InternalLogData = ""
    InternalResponseStatusCode = 0
    InternalResponseStatusDescription = ""
    ' New dictionaries are required because the request and response header loops use Add, which
    ' would throw on a key already present from an earlier call.
    InternalResponseHeaders = New Dictionary(Of String, String)
    InternalRequestURL = ""
    InternalRequestMethod = ""
    InternalRequestHeaders = New Dictionary(Of String, String)

    ' The first log lines record the inputs exactly as given, before any header validation, so a
    ' rejected header value still appears here.
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & _
                                       "   RequestURL=" & RequestURL & _
                                       "   Method=" & Method & _
                                       "   ExtraRequestHeaders=" & DictionaryToString(ExtraRequestHeaders) & _
                                       vbNewLine
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbNewLine

    ' The comparison ignores case, so "post" or "Put" also take the body-sending path, while the
    ' request itself keeps Method as written; DELETE, HEAD and anything else are sent without a
    ' body.
    If Method.ToUpper = "PUT" Or Method.ToUpper = "POST" Then
      Response = MakePostRequest(RequestURL, Method, ExtraRequestHeaders, SendData)
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbNewLine
      Return Response
    Else
      ' SendData is ignored on this path even if the caller supplied it.
      Response = MakeGetRequest(RequestURL, Method, ExtraRequestHeaders)
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbNewLine
      Return Response
    End If

  End Function

  ''' <summary>
  ''' Holds the numeric HTTP status, taken from a successful response or from the error response
  ''' carried by a WebException; it stays 0 when no response arrived at all.
  ''' </summary>
  Public ReadOnly Property ResponseStatusCode() As Integer
    Get
      Return InternalResponseStatusCode
    End Get
  End Property
  Private InternalResponseStatusCode As Integer = 0

  Public ReadOnly Property ResponseStatusDescription() As String
    Get
      Return InternalResponseStatusDescription
    End Get
  End Property
  Private InternalResponseStatusDescription As String = ""

  Public ReadOnly Property ResponseHeaders() As Dictionary(Of String, String)
    Get
      Return InternalResponseHeaders
    End Get
  End Property
  ''' <summary>
  ''' Nothing until the first MakeRequest, after that a fresh dictionary per call, filled with the
  ''' headers of whichever response was received.
  ''' </summary>
  Private InternalResponseHeaders As Dictionary(Of String, String) = Nothing

  Public ReadOnly Property ResponseString() As String
    Get
      Return InternalResponseString
    End Get
  End Property
  Private InternalResponseString As String = ""

  ''' <summary>
  ''' Runs FormatXML over the stored body each time it is read, leaving ResponseString itself
  ''' unchanged.
  ''' </summary>
  Public ReadOnly Property ResponseStringFormatted() As String
    Get

      Return FormatXML(InternalResponseString)

    End Get
  End Property

  Public ReadOnly Property RequestURL() As String
    Get
      Return InternalRequestURL
    End Get
  End Property
  Private InternalRequestURL As String = ""

  Public ReadOnly Property RequestMethod() As String
    Get
      Return InternalRequestMethod
    End Get
  End Property
  Private InternalRequestMethod As String = ""

  ''' <summary>
  ''' Filled from the request's header collection just before sending, so it also lists headers set
  ''' through properties such as ContentType and UserAgent; Host is never among them.
  ''' </summary>
  Public ReadOnly Property RequestHeaders() As Dictionary(Of String, String)
    Get
      Return InternalRequestHeaders
    End Get
  End Property
  Private InternalRequestHeaders As Dictionary(Of String, String) = Nothing

  ''' <summary>
  ''' Builds and sends a request with no body; validation or header failures, send failures and body
  ''' read failures all jump or fall through to the common exit label, which logs the final error,
  ''' sets State back to 0 and raises the event.
  ''' </summary>
  Private Function MakeGetRequest(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String)) As Boolean

    Dim ReturnValue As Boolean = True
    Dim Response As HttpWebResponse
    Dim MyStream As Stream
    Dim ExtraRequestHeader As KeyValuePair(Of String, String)
    Dim ValueIndex As Integer
    Dim HeaderKey As Object

    ' State must be 1 before the event is raised so that handlers see the request as running.
    InternalState = 1
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & InternalState & vbNewLine
    RaiseEvent StateChangedEvent()

    ' Recorded before any checks, so these are set even when the request is rejected by header
    ' validation.
    InternalRequestURL = RequestURL
    InternalRequestMethod = Method

    ' This is a process-wide ServicePointManager setting, so it limits every HTTPS connection
    ' opened afterwards in the application to TLS 1.2, not just this one.
    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

    'Make the WebRequest object and specify its URI
    MyRequest = WebRequest.Create(RequestURL)

    'If this property is left Nothing, the default behavior will be observed.
    'If this property contains a reference to a procedure, that procedure will be called to 
    '  validate the certificate of this request alone
    If InternalIgnoreSSLCertificateErrors Then
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Setting ServerCertificateValidationCallback" & vbNewLine
      MyRequest.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf SydaRex.S3.SharedModule.CertificateValidationCallBack)
    End If

    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Method=" & Method & vbNewLine

    'Set up some properties on the web request
    MyRequest.AllowAutoRedirect = InternalAllowAutoRedirect
    ' Method is sent exactly as given, so its case must already be what the server expects.
    MyRequest.Method = Method
    MyRequest.KeepAlive = True
    ' ConnectionLimit belongs to the ServicePoint shared by all requests to the same host, so this
    ' raises the limit for every request to that host.
    MyRequest.ServicePoint.ConnectionLimit = 20
    ' An Integer overflow here would throw before any request is sent.
    MyRequest.Timeout = InternalTimeoutSeconds * 1000
    MyRequest.ReadWriteTimeout = InternalReadWriteTimeoutSeconds * 1000

    ' Default credentials are always assigned first and then replaced below when Credentials is
    ' set.
    MyRequest.Credentials = CredentialCache.DefaultCredentials
    If InternalCredentials IsNot Nothing Then
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Setting credentials" & vbNewLine
      MyRequest.Credentials = InternalCredentials
    End If

    'ExtraRequestHeaders is a key/value list of headers to add to the request
    'For example:
    ' Name   Value
    ' x-amz-date   Thu, 01 Dec 2005 19:34:21 GMT

    If ExtraRequestHeaders IsNot Nothing Then

      'Add the extra request headers to the request
      Const ValidCharacters As String = " !""#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_`abcdefghijklmnopqrstuvwxyz{|}~"
      ' Headers are processed in the dictionary's enumeration order, and the first bad header ends
      ' the whole call.
      For Each ExtraRequestHeader In ExtraRequestHeaders

        'Make sure that the header value meets AWS requirements
        For ValueIndex = 1 To Len(ExtraRequestHeader.Value)
          ' Every character must be printable ASCII from space to tilde; a tab or "é" in a value
          ' fails with 1001, while an empty value passes because the loop does not run.
          If InStr(ValidCharacters, Mid(ExtraRequestHeader.Value, ValueIndex, 1)) = 0 Then
            InternalErrorNumber = 1001
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Key=" & ExtraRequestHeader.Key & "   Value=" & ExtraRequestHeader.Value & "   Invalid Character=" & Mid(ExtraRequestHeader.Value, ValueIndex, 1))
            ReturnValue = False
            GoTo ErrorWasEncountered_MakeGetRequest
          End If
        Next
        ' HttpWebRequest rejects these standard headers when set through its Headers collection,
        ' so they are routed to their matching properties instead; the key is compared in lower
        ' case, so "Content-Type" and "content-type" are treated alike.
        Select Case LCase(ExtraRequestHeader.Key)
          ' A later duplicate key of a different case overwrites the earlier value, since the
          ' property simply takes the last one.
          Case "content-type" : MyRequest.ContentType = ExtraRequestHeader.Value
          Case "user-agent" : MyRequest.UserAgent = ExtraRequestHeader.Value
          Case "referer" : MyRequest.Referer = ExtraRequestHeader.Value
          Case "accept" : MyRequest.Accept = ExtraRequestHeader.Value
          Case "if-modified-since" : MyRequest.IfModifiedSince = ExtraRequestHeader.Value
          ' Host is dropped because HttpWebRequest derives it from the URL.
          Case "host" 'don't add this header
          Case Else
            Try
              ' Any other restricted header, such as Content-Length or Connection, makes this
              ' assignment throw, which the Catch turns into error 1002.
              MyRequest.Headers(ExtraRequestHeader.Key) = ExtraRequestHeader.Value
            Catch ex As Exception
              InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error adding request header" & _
                                                  "   RequestHeader=" & ExtraRequestHeader.Key & ":" & ExtraRequestHeader.Value & _
                                                  "   Message=" & ex.Message & _
                                                  vbNewLine
              ' Jumping to the exit label skips sending entirely; ReturnValue is False and no
              ' response fields are set.
              InternalErrorNumber = 1002
              InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message & "   Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
              ReturnValue = False
              GoTo ErrorWasEncountered_MakeGetRequest
            End Try
        End Select

      Next

    End If

    'Set a default User-Agent header
    If MyRequest.UserAgent = "" Then MyRequest.UserAgent = "SydaRex/" & Version

    'Set a web proxy, if we have one
    If Not IsNothing(InternalProxy) Then
      ' The proxy is assigned even when it would bypass this address; the comparison below only
      ' decides whether to log it.
      MyRequest.Proxy = InternalProxy
      ' GetProxy returns the destination URI itself when the proxy is bypassed, so equal addresses
      ' mean a direct connection.
      Dim MyProxy As Uri = InternalProxy.GetProxy(MyRequest.Address)
      If MyRequest.Address <> MyProxy Then
        'A proxy server is required
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Proxy server set" & _
                                            "   Proxy.Address=" & MyProxy.AbsoluteUri & _
                                            vbNewLine
      End If
    End If

    'Log the request headers
    For Each HeaderKey In MyRequest.Headers
      ' HeaderKey is an Object because enumerating the header collection yields its keys untyped.
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & _
                                          "   RequestHeader=" & HeaderKey & ":" & MyRequest.Headers.Item(HeaderKey) & _
                                          vbNewLine
      ' The header collection has unique keys, so Add into the fresh dictionary cannot meet a
      ' duplicate here.
      InternalRequestHeaders.Add(HeaderKey, MyRequest.Headers.Item(HeaderKey))
    Next

    Try

      'Get the response
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response" & vbNewLine
      ' HttpWebRequest throws a WebException for non-2xx statuses, so this line only completes for
      ' successful replies.
      Response = MyRequest.GetResponse()
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response was successful" & vbNewLine

    Catch ex As System.Net.WebException
      'A WebException will be thrown if any response received is not a 2xx
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response failed" & _
                                          "   Message=" & ex.Message & _
                                          vbNewLine
      ' The error number is set before the server's reply is examined, so even a readable 404
      ' leaves ErrorNumber 1003 and MakeRequest returns False.
      ReturnValue = False
      InternalErrorNumber = 1003
      InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      ' The exception's Response is Nothing when no reply arrived, for example on a timeout, a DNS
      ' failure or Abort, and then only the message is kept.
      Dim exResponse As HttpWebResponse = ex.Response
      If Not IsNothing(exResponse) Then
        ' Copying status, headers and body from the error reply lets callers read the server's own
        ' error document through ResponseString.
        InternalResponseStatusCode = exResponse.StatusCode
        InternalResponseStatusDescription = exResponse.StatusDescription
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & exResponse.StatusCode & vbNewLine
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & exResponse.StatusDescription & vbNewLine
        ' These headers go into the same ResponseHeaders dictionary a successful reply would fill.
        For Each HeaderKey In exResponse.Headers
          InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & HeaderKey & ":" & exResponse.Headers.Item(HeaderKey) & vbNewLine
          InternalResponseHeaders.Add(HeaderKey, exResponse.Headers.Item(HeaderKey))
        Next
        MyStream = exResponse.GetResponseStream()
        Try
          InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream" & vbNewLine
          ' The reader detects the encoding from a byte-order mark when one is present; a failure
          ' here is only logged and does not replace error 1003.
          Dim errResponseString As String = New System.IO.StreamReader(MyStream, True).ReadToEnd
          InternalResponseString = errResponseString
          InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream was successful" & vbNewLine
          InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   StreamData=" & errResponseString & vbNewLine
        Catch ex2 As Exception
          InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the error response stream" & _
                                       "   Message=" & ex2.Message & vbNewLine
        End Try
        ' Closing the error response releases its connection back to the ServicePoint pool.
        exResponse.Close()
      End If
      ' The request is aborted before leaving so that nothing further is read on it.
      MyRequest.Abort()
      GoTo ErrorWasEncountered_MakeGetRequest
    Catch ex As Exception
      ' Any non-web exception from GetResponse, such as an invalid operation, also becomes error
      ' 1003 but with no response data to copy.
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the response" & _
                                          "   Message=" & ex.Message & _
                                          vbNewLine
      ReturnValue = False
      InternalErrorNumber = 1003
      InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      MyRequest.Abort()
      GoTo ErrorWasEncountered_MakeGetRequest
    End Try

    ' Reached only after a successful GetResponse, so Response is known to be set here.
    InternalResponseStatusCode = Response.StatusCode
    InternalResponseStatusDescription = Response.StatusDescription
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & Response.StatusCode & vbNewLine
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & Response.StatusDescription & vbNewLine

    'Log the response status code and response headers
    For Each HeaderKey In Response.Headers
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & HeaderKey & ":" & Response.Headers.Item(HeaderKey) & vbNewLine
      ' Add works because ResponseHeaders was replaced with an empty dictionary at the start of
      ' MakeRequest.
      InternalResponseHeaders.Add(HeaderKey, Response.Headers.Item(HeaderKey))
    Next

    'Build a stream for the response
    MyStream = Response.GetResponseStream

    Try
      'Get the stream data
      'Leaves the stream position at the end of the data
      'Returns "" if there is no data
      'Throws an error an on a communication error
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response stream" & vbNewLine
      ' The whole body is read into memory as one string, so very large responses are held
      ' entirely in ResponseString and the log.
      Dim StreamData As String = New System.IO.StreamReader(MyStream, True).ReadToEnd
      InternalResponseString = StreamData
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response stream was successful" & vbNewLine
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   StreamData=" & StreamData & vbNewLine
    Catch ex As Exception
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the response stream" & _
                                          "   Message=" & ex.Message & _
                                          vbNewLine
      ' A failed body read still keeps the status and headers already stored, but MakeRequest
      ' returns False with 1006.
      ReturnValue = False
      InternalErrorNumber = 1006
      InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      ' Response.Close below still runs after this Abort.
      MyRequest.Abort()
    End Try

    'Close the response to free resources.
    Response.Close()

' Common exit for every path: it logs the final error pair, returns State to 0 and raises the
' event before returning.
ErrorWasEncountered_MakeGetRequest:

    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ErrorNumber=" & InternalErrorNumber & "   ErrorDescription=" & InternalErrorDescription & vbNewLine

    ' State returns to 0 before the event is raised, so a handler may call MakeRequest again from
    ' there.
    InternalState = 0
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & InternalState & vbNewLine
    RaiseEvent StateChangedEvent()
    Return ReturnValue

  End Function

  ''' <summary>
  ''' Same structure as MakeGetRequest, plus writing SendData as a UTF-8 body; the shared exit label
  ''' sits before the response phase, so failures while opening the stream skip the response, while
  ''' a failed write still tries to read it.
  ''' </summary>
  Private Function MakePostRequest(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal SendData As String) As Boolean

    Dim ReturnValue As Boolean = True
    Dim Response As HttpWebResponse = Nothing
    Dim MyStream As Stream
    ' Records whether GetRequestStream succeeded; the response is requested only in that case,
    ' since without an open stream the request was never sent.
    Dim RequestStreamOpened As Boolean = False
    Dim ExtraRequestHeader As KeyValuePair(Of String, String)
    Dim ValueIndex As Integer
    Dim HeaderKey As Object
    Dim SendDataBytes() As Byte

    ' As in MakeGetRequest, handlers see State 1 before anything is built.
    InternalState = 1
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & InternalState & vbNewLine
    RaiseEvent StateChangedEvent()

    InternalRequestURL = RequestURL
    InternalRequestMethod = Method

    ' Process-wide, as in MakeGetRequest.
    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

    'Make the WebRequest object and specify its URI
    MyRequest = WebRequest.Create(RequestURL)

    'The callback is set on this request alone, so other HTTPS requests keep their validation
    If InternalIgnoreSSLCertificateErrors Then
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Setting ServerCertificateValidationCallback" & vbNewLine
      MyRequest.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf SydaRex.S3.SharedModule.CertificateValidationCallBack)
    End If

    'Set up some properties on the web request
    MyRequest.AllowAutoRedirect = InternalAllowAutoRedirect
    MyRequest.Method = Method
    MyRequest.KeepAlive = True
    ' Expect100Continue is a ServicePoint setting, so the client first waits for a 100 Continue
    ' before sending the body, and this applies to all requests to this host.
    MyRequest.ServicePoint.Expect100Continue = True
    MyRequest.ServicePoint.ConnectionLimit = 20
    MyRequest.Timeout = InternalTimeoutSeconds * 1000
    MyRequest.ReadWriteTimeout = InternalReadWriteTimeoutSeconds * 1000
    ' ContentLength must equal the byte count written below; "é" is one character but two UTF-8
    ' bytes, so "é1" gives 3, not 2.
    MyRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(SendData)
    ' Same credential choice as the GET path: defaults first, replaced when Credentials is set.
    MyRequest.Credentials = CredentialCache.DefaultCredentials
    If InternalCredentials IsNot Nothing Then
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Setting credentials" & vbNewLine
      MyRequest.Credentials = InternalCredentials
    End If

    'ExtraRequestHeaders is a key/value list of headers to add to the request
    'For example:
    ' Name   Value
    ' x-amz-date   Thu, 01 Dec 2005 19:34:21 GMT

    If ExtraRequestHeaders IsNot Nothing Then

      'Add the extra request headers to the request
      Const ValidCharacters As String = " !""#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_`abcdefghijklmnopqrstuvwxyz{|}~"
      ' Validation and routing match MakeGetRequest exactly; changing one header rule means
      ' changing both copies.
      For Each ExtraRequestHeader In ExtraRequestHeaders

        'Make sure that the header value meets AWS requirements
        For ValueIndex = 1 To Len(ExtraRequestHeader.Value)
          If InStr(ValidCharacters, Mid(ExtraRequestHeader.Value, ValueIndex, 1)) = 0 Then
            InternalErrorNumber = 1001
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Key=" & ExtraRequestHeader.Key & "   Value=" & ExtraRequestHeader.Value & "   Invalid Character=" & Mid(ExtraRequestHeader.Value, ValueIndex, 1))
            ReturnValue = False
            GoTo ErrorWasEncountered_MakePostRequest
          End If
        Next
        ' A "content-length" entry would fall to Case Else and be rejected with 1002; the length
        ' always comes from SendData instead.
        Select Case LCase(ExtraRequestHeader.Key)
          Case "content-type" : MyRequest.ContentType = ExtraRequestHeader.Value
          Case "user-agent" : MyRequest.UserAgent = ExtraRequestHeader.Value
          Case "referer" : MyRequest.Referer = ExtraRequestHeader.Value
          Case "accept" : MyRequest.Accept = ExtraRequestHeader.Value
          Case "if-modified-since" : MyRequest.IfModifiedSince = ExtraRequestHeader.Value
          Case "host" 'don't add this header
          Case Else
            Try
              MyRequest.Headers(ExtraRequestHeader.Key) = ExtraRequestHeader.Value
            Catch ex As Exception
              InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error adding request header" & _
                                                  "   RequestHeader=" & ExtraRequestHeader.Key & ":" & ExtraRequestHeader.Value & _
                                                  "   Message=" & ex.Message & _
                                                  vbNewLine
              InternalErrorNumber = 1002
              InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message & "   Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
              ReturnValue = False
              GoTo ErrorWasEncountered_MakePostRequest
            End Try
        End Select

      Next

    End If

    'Set a default User-Agent header
    If MyRequest.UserAgent = "" Then MyRequest.UserAgent = "SydaRex/" & Version

    'Set a web proxy, if we have one
    If Not IsNothing(InternalProxy) Then
      ' As in the GET path, the proxy is assigned whether or not it applies to this address.
      MyRequest.Proxy = InternalProxy
      Dim MyProxy As Uri = InternalProxy.GetProxy(MyRequest.Address)
      If MyRequest.Address <> MyProxy Then
        'A proxy server is required
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Proxy server set" & _
                                            "   Proxy.Address=" & MyProxy.AbsoluteUri & _
                                            vbNewLine
      End If
    End If

    'Log the request headers
    For Each HeaderKey In MyRequest.Headers
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & _
                                          "   RequestHeader=" & HeaderKey & ":" & MyRequest.Headers.Item(HeaderKey) & _
                                          vbNewLine
      ' Content-Length appears here because it was set through the ContentLength property above.
      InternalRequestHeaders.Add(HeaderKey, MyRequest.Headers.Item(HeaderKey))
    Next

    Try
      'Open the request stream
      'Throws: 
      '   System.Net.WebException    The stream is closed. 
      '   System.Net.WebException    No write stream is available. 
      '   System.Net.WebException    An error occurred while opening the stream. or There was an error communicating with the 
      '      Internet resource. The HttpStatusCode member of the WebException property's Response property is set to ServiceUnavailable. 
      '      This error occurs while communicating with the ServicePoint.
      '      The maximum request queue size for the ServicePoint class has been exceeded. 
      '      To increase the queue size, set the MaxIdleTime property to a greater value. 
      '   System.Net.ProtocolViolationException

      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the request stream" & vbNewLine
      ' Opening the request stream is the point where the connection is made, so DNS, connection
      ' and TLS failures surface here as 1004.
      MyStream = MyRequest.GetRequestStream
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the request stream was successful" & vbNewLine

    Catch ex As Exception
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the request stream failed" & _
                                          "   Message=" & ex.Message & _
                                          vbNewLine
      ' Error 1004 jumps past the write, and because RequestStreamOpened stays False no response
      ' is requested.
      InternalErrorNumber = 1004
      InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      ReturnValue = False
      GoTo ErrorWasEncountered_MakePostRequest
    End Try

    ' Set only after GetRequestStream returns, so the response phase runs only when the body could
    ' be sent.
    RequestStreamOpened = True

    'Write the data to the request stream
    SendDataBytes = System.Text.Encoding.UTF8.GetBytes(SendData)
    Try

      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Sending the request" & vbNewLine
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   SendData=" & SendData & vbNewLine
      ' The full body is written in one call; SendData is also logged in full above.
      MyStream.Write(SendDataBytes, 0, SendDataBytes.Length)
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Sending the request was successful" & vbNewLine

    Catch ex As Exception
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Sending the request failed" & _
                                          "   Message=" & ex.Message & _
                                          vbNewLine
      ' No jump follows, so the code still closes the stream and asks for a response while keeping
      ' 1142 as the error.
      InternalErrorNumber = 1142
      InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      ReturnValue = False
    End Try

' Reached by both jumps and normal flow; VB locals start as Nothing, so MyStream is Nothing when
' the jump came from header validation.
ErrorWasEncountered_MakePostRequest:

    ' Closing the request stream finishes the body, which HttpWebRequest needs before GetResponse
    ' can complete; a failure while closing is swallowed so the response can still be tried.
    If Not IsNothing(MyStream) Then
      Try
        MyStream.Close()
      Catch ex As Exception
      End Try
      MyStream = Nothing
    End If

    ' With no opened stream there is nothing to wait for, so Response stays Nothing and the block
    ' below is skipped.
    If RequestStreamOpened Then
      Try

        'Get the response
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response" & vbNewLine
        ' Same rule as the GET path: any non-2xx status arrives as a WebException.
        Response = MyRequest.GetResponse()
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response was successful" & vbNewLine

      Catch ex As System.Net.WebException
        'A WebException will be thrown if any response received is not a 2xx
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response failed" & _
                                            "   Message=" & ex.Message & _
                                            vbNewLine
        If ReturnValue Then 'Read the response from the exception unless we have already encountered an error
          ReturnValue = False
          InternalErrorNumber = 1003
          InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
          ' Reached only when no earlier error is recorded, so an earlier 1142 is kept and the
          ' error body is not copied.
          Dim exResponse As HttpWebResponse = ex.Response
          If Not IsNothing(exResponse) Then
            InternalResponseStatusCode = exResponse.StatusCode
            InternalResponseStatusDescription = exResponse.StatusDescription
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & exResponse.StatusCode & vbNewLine
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & exResponse.StatusDescription & vbNewLine
            For Each HeaderKey In exResponse.Headers
              InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & HeaderKey & ":" & exResponse.Headers.Item(HeaderKey) & vbNewLine
              InternalResponseHeaders.Add(HeaderKey, exResponse.Headers.Item(HeaderKey))
            Next
            ' Reusing MyStream for the error body is safe because the request stream was already
            ' closed and set to Nothing above.
            MyStream = exResponse.GetResponseStream()
            Try
              InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream" & vbNewLine
              Dim errResponseString As String = New System.IO.StreamReader(MyStream, True).ReadToEnd
              InternalResponseString = errResponseString
              InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream was successful" & vbNewLine
              InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   StreamData=" & errResponseString & vbNewLine
            Catch ex2 As Exception
              InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the error response stream" & _
                                           "   Message=" & ex2.Message & vbNewLine
            End Try
            exResponse.Close()
          End If
        End If
        ' Abort runs whether or not the error reply was read, and Response stays Nothing, so the
        ' success block below is skipped.
        MyRequest.Abort()
      Catch ex As Exception
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the response" & _
                                            "   Message=" & ex.Message & _
                                            vbNewLine
        ' Unlike the WebException branch, this replaces any earlier error number such as 1142.
        ReturnValue = False
        InternalErrorNumber = 1003
        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
        MyRequest.Abort()
      End Try
    End If

    ' Response is set only when GetResponse succeeded, so this block handles 2xx replies alone.
    If Not Response Is Nothing Then
      InternalResponseStatusCode = Response.StatusCode
      InternalResponseStatusDescription = Response.StatusDescription
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & Response.StatusCode & vbNewLine
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & Response.StatusDescription & vbNewLine

      'Log the response status code and response headers
      For Each HeaderKey In Response.Headers
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & HeaderKey & ":" & Response.Headers.Item(HeaderKey) & vbNewLine
        InternalResponseHeaders.Add(HeaderKey, Response.Headers.Item(HeaderKey))
      Next

      'Build a stream for the response
      MyStream = Response.GetResponseStream

      Try
        'Get the stream data
        'Leaves the stream position at the end of the data
        'Returns "" if there is no data
        'Throws an error an on a communication error
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response stream" & vbNewLine
        ' The body is read the same way as in the GET path, using BOM detection and holding the
        ' whole body in memory.
        Dim StreamData As String = New System.IO.StreamReader(MyStream, True).ReadToEnd
        InternalResponseString = StreamData
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response stream was successful" & vbNewLine
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   StreamData=" & StreamData & vbNewLine
      Catch ex As Exception
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the response stream" & _
                                            "   Message=" & ex.Message & _
                                            vbNewLine
        ' A read failure keeps the status and headers already stored and returns False with 1006;
        ' the response is still closed below.
        ReturnValue = False
        InternalErrorNumber = 1006
        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      End Try

      'Close the response to free resources.
      Response.Close()

    End If

    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ErrorNumber=" & InternalErrorNumber & "   ErrorDescription=" & InternalErrorDescription & vbNewLine

    ' As in MakeGetRequest, State is reset before the event so handlers can start a new request.
    InternalState = 0
    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & InternalState & vbNewLine
    RaiseEvent StateChangedEvent()
    Return ReturnValue

  End Function

  ''' <summary>
  ''' Aborts the request currently held in MyRequest, which makes a pending GetResponse,
  ''' GetRequestStream or read on that request throw, so the running call ends through its usual
  ''' error handling with 1003, 1004, 1006 or 1142.
  ''' </summary>
  Public Sub Abort()

    ' MyRequest is Nothing only before the first request; after that it keeps the last request
    ' even when idle.
    If MyRequest IsNot Nothing Then
      InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting the request" & vbNewLine
      MyRequest.Abort()
    End If

  End Sub

  ''' <summary>
  ''' Replaced by each Make*Request and kept afterwards so that Abort can reach it from another
  ''' thread or an event handler.
  ''' </summary>
  Private MyRequest As HttpWebRequest


  ''' <summary>
  ''' This and the overloads below only forward to shared functions; the variants without a ByRef
  ''' argument pass an empty string in place of the signed text, so nothing is returned to the
  ''' caller besides the result.
  ''' </summary>
  Public Function GetSignatureVersion2Value(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal SendData As String, ByVal AWSSecretAccessKey As String) As String
    Return GetSignatureVersion2ValueShared(RequestURL, RequestMethod, SendData, AWSSecretAccessKey, "")
  End Function

  ''' <summary>
  ''' StringThatWasSigned is passed ByRef through to the shared function, so whatever it assigns
  ''' there is visible to the caller.
  ''' </summary>
  Public Function GetSignatureVersion2Value(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal SendData As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetSignatureVersion2ValueShared(RequestURL, RequestMethod, SendData, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Forwards the key pair and date unchanged; no request state of this instance is used.
  ''' </summary>
  Public Function GetCloudFrontAuthorizationValue(ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByVal AmzDate As String) As String
    Return GetCloudFrontAuthorizationValueShared(AWSAccessKeyId, AWSSecretAccessKey, AmzDate)
  End Function

  ''' <summary>
  ''' Uses the same shared function as the Alexa methods below, so both produce the same value for
  ''' the same URL and key.
  ''' </summary>
  Public Function GetFulfillmentWebServiceSignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String) As String
    Return GetActionTimestampSignatureValueShared(RequestURL, AWSSecretAccessKey, "")
  End Function

  Public Function GetFulfillmentWebServiceSignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetActionTimestampSignatureValueShared(RequestURL, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Identical in behaviour to GetFulfillmentWebServiceSignatureValue, since both call
  ''' GetActionTimestampSignatureValueShared.
  ''' </summary>
  Public Function GetAlexaSignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String) As String
    Return GetActionTimestampSignatureValueShared(RequestURL, AWSSecretAccessKey, "")
  End Function

  Public Function GetAlexaSignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetActionTimestampSignatureValueShared(RequestURL, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Forwards to its own shared function, with an empty string in place of the signed text.
  ''' </summary>
  Public Function GetMechanicalTurkSignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String) As String
    Return GetMechanicalTurkSignatureValueShared(RequestURL, AWSSecretAccessKey, "")
  End Function

  Public Function GetMechanicalTurkSignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetMechanicalTurkSignatureValueShared(RequestURL, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Forwards to its own shared function, with an empty string in place of the signed text.
  ''' </summary>
  Public Function GetDevPaySignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String) As String
    Return GetDevPaySignatureValueShared(RequestURL, AWSSecretAccessKey, "")
  End Function

  Public Function GetDevPaySignatureValue(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetDevPaySignatureValueShared(RequestURL, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Takes the whole URL and the same header dictionary a caller would later pass to MakeRequest.
  ''' </summary>
  Public Function GetS3AuthorizationValue(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String) As String
    Return GetS3AuthorizationValueShared(RequestURL, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, "")
  End Function

  Public Function GetS3AuthorizationValue(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetS3AuthorizationValueShared(RequestURL, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Same as GetS3AuthorizationValue but takes bucket, key and query string separately instead of a
  ''' finished URL.
  ''' </summary>
  Public Function GetS3AuthorizationValueByParts(ByVal BucketName As String, ByVal KeyName As String, ByVal QueryString As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String) As String
    Return GetS3AuthorizationValueByPartsShared(BucketName, KeyName, QueryString, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, "")
  End Function

  Public Function GetS3AuthorizationValueByParts(ByVal BucketName As String, ByVal KeyName As String, ByVal QueryString As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetS3AuthorizationValueByPartsShared(BucketName, KeyName, QueryString, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' The argument order differs from BuildAmazonURL, which takes bucket and key first and then
  ''' UseSSL, endpoint and query string, so both lists must be kept aligned when either changes.
  ''' </summary>
  Public Function BuildS3RequestURL(ByVal UseSSL As Boolean, ByVal RequestEndpoint As String, ByVal BucketName As String, ByVal KeyName As String, ByVal QueryString As String) As String
    Return BuildAmazonURL(BucketName, KeyName, UseSSL, RequestEndpoint, QueryString)
  End Function

  ''' <summary>
  ''' Forwards the key pair and date unchanged, like GetCloudFrontAuthorizationValue but to a
  ''' different shared function.
  ''' </summary>
  Public Function GetAWS3AuthorizationValue(ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByVal AmzDate As String) As String
    Return GetAWS3AuthorizationValueShared(AWSAccessKeyId, AWSSecretAccessKey, AmzDate)
  End Function

  ''' <summary>
  ''' Passes two empty strings for the canonical string and string to sign, so neither is returned
  ''' to the caller.
  ''' </summary>
  Public Function GetAWSSignatureVersion4Value(ByVal RequestHeaders As Dictionary(Of String, String), ByVal ServiceURL As String, ByVal ServiceName As String, ByVal Region As String, ByVal RequestMethod As String, ByVal PostDataHash As String, ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String) As String
    Return GetAWSSignatureVersion4ValueShared(RequestHeaders, ServiceURL, ServiceName, Region, RequestMethod, PostDataHash, AWSAccessKeyId, AWSSecretAccessKey, "", "")
  End Function

  ''' <summary>
  ''' Both CanonicalString and StringToSign are ByRef and passed straight through, so the caller
  ''' receives whatever the shared function puts in them.
  ''' </summary>
  Public Function GetAWSSignatureVersion4Value(ByVal RequestHeaders As Dictionary(Of String, String), ByVal ServiceURL As String, ByVal ServiceName As String, ByVal Region As String, ByVal RequestMethod As String, ByVal PostDataHash As String, ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByRef CanonicalString As String, ByRef StringToSign As String) As String
    Return GetAWSSignatureVersion4ValueShared(RequestHeaders, ServiceURL, ServiceName, Region, RequestMethod, PostDataHash, AWSAccessKeyId, AWSSecretAccessKey, CanonicalString, StringToSign)
  End Function

End Class
