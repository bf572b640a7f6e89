Namespace S3
Public Class Download

    ''' <summary>
    ''' Raised when State becomes 1 at the start of an operation and again when it returns to 0, on
    ''' the thread that called the download.
    ''' </summary>
    Public Event StateChangedEvent()
    ''' <summary>
    ''' Raised after each buffer is written to the file, so BytesTransfered and BytesTotal are
    ''' current inside the handler.
    ''' </summary>
    Public Event ProgressChangedEvent()
    Private MyRequest As Net.HttpWebRequest
    Private KeepGoing As Boolean

    Private InternalState As Integer = 0
    Private InternalBytesTransfered As Long = 0
    Private InternalBytesTotal As Long = 0
    Private InternalLimitKBpsSpeed As Single = 0
    Private InternalErrorNumber As Integer = 0
    Private InternalErrorDescription As String = ""
    Private InternalProxy As Net.IWebProxy = Nothing
    Private InternalBufferLength As Integer = 16384 '16KB
    Private InternalTimeoutSeconds As Integer = 100
    Private InternalReadWriteTimeoutSeconds As Integer = 300
    Private InternalResponseString As String = ""
    Private InternalResponseStatusCode As Integer = 0
    Private InternalResponseStatusDescription As String = ""
    Private InternalResponseHeaders As Generic.Dictionary(Of String, String) = Nothing
    Private InternalLogData As String = ""
    Private InternalRequestURL As String = ""
    Private InternalRequestMethod As String = ""
    Private InternalRequestHeaders As Generic.Dictionary(Of String, String) = Nothing
    Private InternalAllowWin32 As Boolean = True
    ''' <summary>
    ''' Field initializers run in declaration order, so InternalAllowWin32 already holds True when
    ''' this caller is built.
    ''' </summary>
    Private MyFileSystemCaller As New FileSystemCaller(InternalAllowWin32)
    Private InternalIgnoreSSLCertificateErrors As Boolean = False

    ''' <summary>
    ''' This is Major.Minor.Build of this assembly, with Revision left out. It also forms the
    ''' default User-Agent.
    ''' </summary>
    ReadOnly Property Version() As String
        Get
            Dim ThisAssemblyName As Reflection.AssemblyName = Reflection.Assembly.GetExecutingAssembly.GetName()
            Return ThisAssemblyName.Version.Major & "." & ThisAssemblyName.Version.Minor & "." & ThisAssemblyName.Version.Build
        End Get
    End Property

    ReadOnly Property State() As Integer
        Get
            'States are
            '   0 (Idle)
            '   1 (Downloading)
            Return InternalState
        End Get
    End Property

    Enum DownloadState
        Idle = 0
        InProgress = 1
    End Enum

    ReadOnly Property BytesTransfered() As Long
        Get
            Return InternalBytesTransfered
        End Get
    End Property

    ReadOnly Property BytesTotal() As Long
        Get
            Return InternalBytesTotal
        End Get
    End Property

    ''' <summary>
    ''' The limit is in KB per second, with 1 KB = 1024 bytes. Zero or a negative value means no
    ''' limit.
    ''' </summary>
    Property LimitKBpsSpeed() As Single
        Get
            Return InternalLimitKBpsSpeed
        End Get
        Set(ByVal Value As Single)
            InternalLimitKBpsSpeed = Value
        End Set
    End Property

    ReadOnly Property ErrorNumber() As Integer
        Get
            Return InternalErrorNumber
        End Get
    End Property

    ReadOnly Property ErrorDescription() As String
        Get
            Return InternalErrorDescription
        End Get
    End Property

    Property Proxy() As Net.IWebProxy
        Get
            Return InternalProxy
        End Get
        Set(ByVal Value As Net.IWebProxy)
            InternalProxy = Value
        End Set
    End Property

    ''' <summary>
    ''' Each read asks for up to BufferLength + 1 bytes, and this value is also added to the byte
    ''' target when throttling. A change takes effect at the next download.
    ''' </summary>
    Property BufferLength() As Integer
        Get
            Return InternalBufferLength
        End Get
        Set(ByVal Value As Integer)
            InternalBufferLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole seconds, multiplied by 1000 for the request, so values above 2147483 overflow.
    ''' </summary>
    Property TimeoutSeconds() As Integer
        Get
            Return InternalTimeoutSeconds
        End Get
        Set(ByVal Value As Integer)
            InternalTimeoutSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole seconds per single read, multiplied by 1000, so values above 2147483 overflow.
    ''' </summary>
    Property ReadWriteTimeoutSeconds() As Integer
        Get
            Return InternalReadWriteTimeoutSeconds
        End Get
        Set(ByVal Value As Integer)
            InternalReadWriteTimeoutSeconds = Value
        End Set
    End Property

    ReadOnly Property ResponseString() As String
        Get
            Return InternalResponseString
        End Get
    End Property

    ''' <summary>
    ''' FormatXML runs on every get, while ResponseString keeps the raw text.
    ''' </summary>
    ReadOnly Property ResponseStringFormatted() As String
        Get
            'Format the response string for easy viewing.
            Return FormatXML(InternalResponseString)
        End Get
    End Property

    ReadOnly Property ResponseStatusCode() As Integer
        Get
            Return InternalResponseStatusCode
        End Get
    End Property

    ReadOnly Property ResponseStatusDescription() As String
        Get
            Return InternalResponseStatusDescription
        End Get
    End Property

    ''' <summary>
    ''' This is filled from the response, or from the error response when the server answered with
    ''' an error status. A new dictionary is made at the start of each operation, so a reference
    ''' kept from an earlier call is not updated.
    ''' </summary>
    ReadOnly Property ResponseHeaders() As Generic.Dictionary(Of String, String)
        Get
            Return InternalResponseHeaders
        End Get
    End Property

    ReadOnly Property LogData() As String
        Get
            Return InternalLogData
        End Get
    End Property

    ReadOnly Property RequestURL() As String
        Get
            Return InternalRequestURL
        End Get
    End Property

    ReadOnly Property RequestMethod() As String
        Get
            Return InternalRequestMethod
        End Get
    End Property

    ReadOnly Property RequestHeaders() As Generic.Dictionary(Of String, String)
        Get
            Return InternalRequestHeaders
        End Get
    End Property

    Property AllowWin32() As Boolean
        Get
            Return InternalAllowWin32
        End Get
        Set(ByVal Value As Boolean)
            InternalAllowWin32 = Value
            ' The caller is built from the flag, so a new one is made whenever AllowWin32 changes.
            MyFileSystemCaller = New FileSystemCaller(InternalAllowWin32)
        End Set
     End Property

    ''' <summary>
    ''' The flag is read at the start of each download. When True, that request alone installs
    ''' CertificateValidationCallBack as its certificate callback.
    ''' </summary>
    Property IgnoreSSLCertificateErrors() As Boolean
        Get
            Return InternalIgnoreSSLCertificateErrors
        End Get
        Set(ByVal Value As Boolean)
            InternalIgnoreSSLCertificateErrors = Value
        End Set
    End Property

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' This is the public entry. It throws while State is not 0, clears every result from the
    ''' previous call, then runs DownloadFileFunction. On a False return, ErrorNumber,
    ''' ErrorDescription and LogData hold the reason.
    ''' </summary>
    <Security.SecurityCritical()> _
    Function DownloadFile(ByVal RequestURL As String, _
                    ByVal Method As String, _
                    ByVal ExtraRequestHeaders As Generic.Dictionary(Of String, String), _
                    ByVal LocalFileName As String, _
                    ByVal AppendToFile As Boolean) As Boolean
        'This function downloads data to a file using streams.

        If InternalState <> DownloadState.Idle Then Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.Name() & "." & System.Reflection.MethodBase.GetCurrentMethod.Name & "   " & "An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)

        ' The reset comes after the state check, so a call rejected during a running operation
        ' does not wipe that operation's results.
        KeepGoing = True
        InternalBytesTransfered = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalResponseString = ""
        InternalLogData = ""
        InternalResponseStatusCode = 0
        InternalResponseStatusDescription = ""
        InternalResponseHeaders = New Generic.Dictionary(Of String, String)
        InternalRequestURL = ""
        InternalRequestMethod = ""
        InternalRequestHeaders = New Generic.Dictionary(Of String, String)

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod.Name & " starting   RequestURL=" & RequestURL & "   Method=" & Method & "   ExtraRequestHeaders=" & DictionaryToString(ExtraRequestHeaders) & "   LocalFileName=" & LocalFileName & "   AppendToFile=" & AppendToFile & vbCrLf
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        DownloadFile = DownloadFileFunction(RequestURL, Method, ExtraRequestHeaders, LocalFileName, AppendToFile)

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod.Name & " complete   Response=" & DownloadFile & vbCrLf
    End Function

    ''' <summary>
    ''' This does the work for DownloadFile in this order: validate and apply extra headers, send,
    ''' record status and headers, open the file, copy ContentLength bytes with optional throttling,
    ''' then close everything at the label.
    ''' </summary>
    <Security.SecurityCritical()> _
    Private Function DownloadFileFunction(ByVal RequestURL As String, _
                    ByVal Method As String, _
                    ByVal ExtraRequestHeaders As Generic.Dictionary(Of String, String), _
                    ByVal LocalFileName As String, _
                    ByVal AppendToFile As Boolean) As Boolean
        'This function downloads data to a file using streams.

        Dim ValidCharacters As String
        Dim ValueIndex As Integer
        Dim HeaderKey As Object
        Dim ResponseStream As IO.Stream
        Dim FileStream As IO.Stream
        Dim ResponseHeaderKey As Object
        Dim ErrorResponseStream As IO.Stream
        Dim StreamData As String
        Dim ExtraRequestHeader As Generic.KeyValuePair(Of String, String)
        Dim RangeArray As String()
        Dim RangeElementTemp As String()
        Dim i As Integer
        Dim j As Integer
        Dim RangeStartTemp As String
        Dim RangeEndTemp As String
        Dim TempStart As Long
        Dim TempEnd As Long
        Dim ThisMethod As Reflection.MethodInfo = Nothing
        Dim ThisParams As Object() = Nothing
        Dim LCaseExtraRequestHeader As String
        Dim Response As Net.HttpWebResponse
        Dim WebExceptionResponse As Net.HttpWebResponse
        Dim ProxyCalculatedAddress As Uri
        Dim DownloadBuffer() As Byte
        Dim BytesRead As Integer
        Dim InternalLog As ArrayList
        Dim TotalBytesCountdown As Long
        Dim ByteCounterSum As Long
        Dim ArrayListTicks As ArrayList
        Dim ArrayListBytes As ArrayList
        Dim ThisLogMessage
        Dim FirstTicks As Long
        Dim FirstBytes As Long
        Dim LastTicks As Long
        Dim LastBytes As Long
        Dim ElapsedTime As TimeSpan
        Dim NumberOfBytes As Long
        Dim DesiredBytes As Long
        Dim DesiredTime As Double
        Dim DesiredTimeTicks As Long


        ' The result starts as True. Each failure path sets it False and an error number before
        ' jumping to the cleanup label.
        DownloadFileFunction = True
        ' State stays 1 until the cleanup label, so the check in DownloadFile and
        ' DownloadFileToStream rejects an overlapping call on this instance.
        InternalState = DownloadState.InProgress

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalRequestURL = RequestURL
        InternalRequestMethod = Method

        ' ServicePointManager settings apply to the whole process: from here on, every request in
        ' the process is limited to TLS 1.2.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        MyRequest = Net.HttpWebRequest.Create(RequestURL)
        ' The certificate callback is set on this request alone, so every other HTTPS request in
        ' the process keeps its certificate checks.
        If InternalIgnoreSSLCertificateErrors Then
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Setting ServerCertificateValidationCallback" & vbCrLf
            MyRequest.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf CertificateValidationCallBack)
        End If
        ' The ServicePoint is shared by all requests to the same host, so this limit of 50
        ' connections applies to them too.
        MyRequest.ServicePoint.ConnectionLimit = 50
        MyRequest.AllowWriteStreamBuffering = True
        MyRequest.AllowAutoRedirect = True
        ' Seconds are converted to milliseconds, so 100 becomes 100000. Values above 2147483
        ' overflow the Integer multiplication.
        MyRequest.Timeout = InternalTimeoutSeconds * 1000
        ' Unlike Timeout, this limit applies to each single read, so a long but steady transfer
        ' does not hit it.
        MyRequest.ReadWriteTimeout = InternalReadWriteTimeoutSeconds * 1000 'Reading from stream is the elapsed time per 1 read command.
        MyRequest.Method = Method
        MyRequest.KeepAlive = True
        MyRequest.Credentials = Net.CredentialCache.DefaultCredentials

        If ExtraRequestHeaders IsNot Nothing Then
            ValidCharacters = " !""#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_`abcdefghijklmnopqrstuvwxyz{|}~"

            For Each ExtraRequestHeader In ExtraRequestHeaders
                'Each line in the extra request headers is a keyvaluepair of one header.
                'Scan the value of each header for invalid characters.
                For ValueIndex = 1 To Len(ExtraRequestHeader.Value)
                    ' Every character of the value must be in ValidCharacters, the printable
                    ' ASCII characters from space to tilde. Tab, CR, LF and any non-ASCII
                    ' character fail with 1001. An empty value passes, header names are not
                    ' checked, and the check runs before the name is looked at, so it applies to
                    ' Range and Host too.
                    If InStr(ValidCharacters, Mid(ExtraRequestHeader.Value, ValueIndex, 1)) = 0 Then
                        InternalErrorNumber = 1001
                        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Key=" & ExtraRequestHeader.Key & "   Value=" & ExtraRequestHeader.Value & "   Invalid Character=" & Mid(ExtraRequestHeader.Value, ValueIndex, 1))
                        DownloadFileFunction = False
                        GoTo DownloadFileFunctionCloseAndExit
                    End If
                Next

                ' Names are compared lowercased. Content-Type, User-Agent, Referer, Accept,
                ' If-Modified-Since and Range are restricted headers that HttpWebRequest accepts
                ' only through its properties or AddRange, so they are routed there. Any other
                ' restricted name falls to the indexer below, throws, and is reported as 1002.
                LCaseExtraRequestHeader = LCase(ExtraRequestHeader.Key)
                If LCaseExtraRequestHeader = "content-type" Then
                    MyRequest.ContentType = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "user-agent" Then
                    MyRequest.UserAgent = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "referer" Then
                    MyRequest.Referer = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "accept" Then
                    MyRequest.Accept = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "if-modified-since" Then
                    ' CDate parses the value using the current culture's date rules.
                    MyRequest.IfModifiedSince = CDate(ExtraRequestHeader.Value)
                ElseIf LCaseExtraRequestHeader = "host" Then
                    'Do nothing if host is set.  Let the framework handle the header for us.
                ElseIf LCaseExtraRequestHeader = "range" Then
                    'There can be 1 or more integers in the range.
                    'bytes=10-200
                    'bytes=0-0,251-260,262-270
                    RangeStartTemp = LCase(ExtraRequestHeader.Value)

                    ' The value must begin with "bytes=" and contain a dash, and is checked after
                    ' lowercasing. "Bytes=0-9" passes, while "items=0-9" or "bytes=5" fail with
                    ' 1111.
                    If InStr(RangeStartTemp, "bytes=") <> 1 Or InStr(RangeStartTemp, "-") = 0 Then
                        'There was no range.   Log and return an error.
                        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   The range value is not valid.      Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value & vbCrLf
                        InternalErrorNumber = 1111
                        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                        DownloadFileFunction = False
                        GoTo DownloadFileFunctionCloseAndExit
                    End If

                    'There is a valid range.  Add the range.
                    RangeStartTemp = Replace(RangeStartTemp, "bytes=", "")
                    RangeArray = Split(RangeStartTemp, ",")
                    For i = 0 To RangeArray.Length - 1
                        ' Each comma-separated element is split on the dash. A suffix range such
                        ' as "-500" has an empty start, fails IsNumeric and is reported as 1111,
                        ' and so is an element without a dash, such as the "7" of "0-5,7". An open
                        ' range such as "500-" has an empty end and takes the single-value path.
                        RangeElementTemp = Split(Trim(RangeArray(i)), "-")
                        RangeStartTemp = Trim(RangeElementTemp(0))
                        RangeEndTemp = If(UBound(RangeElementTemp) > 0, Trim(RangeElementTemp(1)), "")

                        If RangeEndTemp = "" Then
                            If Not IsNumeric(RangeStartTemp) Or UBound(RangeElementTemp) = 0 Then
                                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   The range value is not valid.      Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value & vbCrLf
                                InternalErrorNumber = 1111
                                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                                DownloadFileFunction = False
                                GoTo DownloadFileFunctionCloseAndExit
                            End If
                            TempStart = CLng(RangeStartTemp)
                            ' AddRange is called through CInt, which overflows above 2147483647,
                            ' so larger offsets go around it. Range is a restricted header that
                            ' the Headers indexer rejects, so the whole original header value, not
                            ' just this element, is added through the non-public
                            ' WebHeaderCollection.AddWithoutValidate.
                            If TempStart > Integer.MaxValue Then
                                'Create a long range header
                                ThisMethod = GetType(Net.WebHeaderCollection).GetMethod("AddWithoutValidate", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                ThisParams = New Object() {ExtraRequestHeader.Key, ExtraRequestHeader.Value}
                                ThisMethod.Invoke(MyRequest.Headers, ThisParams)
                            Else
                                ' AddRange with one positive value requests from that offset to
                                ' the end of the object, for example "bytes=500-".
                                MyRequest.AddRange(CInt(TempStart))
                            End If
                        Else
                            If (Not IsNumeric(RangeStartTemp)) Or (Not IsNumeric(RangeEndTemp)) Then
                                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   The range value is not valid.      Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value & vbCrLf
                                InternalErrorNumber = 1111
                                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                                DownloadFileFunction = False
                                GoTo DownloadFileFunctionCloseAndExit
                            End If
                            TempStart = CLng(RangeStartTemp)
                            TempEnd = CLng(RangeEndTemp)
                            ' If either bound is above 2147483647, the whole original header value
                            ' is added the same way as in the single-value case.
                            If TempStart > Integer.MaxValue Or TempEnd > Integer.MaxValue Then
                                'Create a long range header
                                ThisMethod = GetType(Net.WebHeaderCollection).GetMethod("AddWithoutValidate", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                ThisParams = New Object() {ExtraRequestHeader.Key, ExtraRequestHeader.Value}
                                ThisMethod.Invoke(MyRequest.Headers, ThisParams)
                            Else
                                ' Each AddRange call appends "from-to" to the same Range header,
                                ' so several elements build one multi-range header such as
                                ' "bytes=0-0,251-260".
                                MyRequest.AddRange(CInt(TempStart), CInt(TempEnd))
                            End If
                        End If
                    Next

                Else
                    'Add the extra request headers scanning for invalid characters.
                    Try
                        ' The indexer replaces any value already set under the same name.
                        MyRequest.Headers(ExtraRequestHeader.Key) = ExtraRequestHeader.Value
                    Catch ExceptionTemp As Exception
                        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error adding request header   RequestHeader=" & ExtraRequestHeader.Key & ":" & ExtraRequestHeader.Value & "   Message=" & ExceptionTemp.Message & vbCrLf
                        InternalErrorNumber = 1002
                        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp.Message & "   Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                        DownloadFileFunction = False
                        GoTo DownloadFileFunctionCloseAndExit
                    End Try
                End If
            Next
        End If

        'The framework automatically adds user-agent if it is NOTHING.  However, if it is ""
        'then the header is not sent.  For S3 signature purposes, set it to a valid value if
        'it is ""
        If MyRequest.UserAgent = "" Then MyRequest.UserAgent = "SydaRex/" & Version

        ' A proxy that bypasses this address returns the address itself from GetProxy, so the log
        ' line appears only when a proxy is actually used.
        If Not IsNothing(InternalProxy) Then
            MyRequest.Proxy = InternalProxy
            'Determine the current proxy address to log.
            ProxyCalculatedAddress = InternalProxy.GetProxy(MyRequest.Address)
            If MyRequest.Address <> ProxyCalculatedAddress Then
                'The proxy is set.
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Proxy server set   " & "Proxy.Address=" & ProxyCalculatedAddress.AbsoluteUri & vbCrLf
            End If
        End If

        ' This runs after all extra headers, the ranges and the User-Agent default are applied, so
        ' RequestHeaders and the log show those values. InternalRequestHeaders is new for each
        ' call and header names in the collection are unique, so Add does not meet a duplicate
        ' key.
        For Each HeaderKey In MyRequest.Headers
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   RequestHeader=" & HeaderKey & ":" & MyRequest.Headers.Item(HeaderKey) & vbCrLf
            InternalRequestHeaders.Add(HeaderKey, MyRequest.Headers.Item(HeaderKey))
        Next

        Try
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response" & vbCrLf
            Response = MyRequest.GetResponse
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response was successful" & vbCrLf
        Catch ExceptionTemp As Net.WebException
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response failed   Message=" & ExceptionTemp.Message & vbCrLf
            DownloadFileFunction = False
            InternalErrorNumber = 1003
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp.Message)
            'Check for a different response from the server in the error response.
            WebExceptionResponse = ExceptionTemp.Response
            ' For an HTTP error status the WebException still carries the server's response. Its
            ' status, headers and body are kept so callers can read the service's error text from
            ' ResponseString.
            If Not IsNothing(WebExceptionResponse) Then
                'The response object is available.  Populate the status and headers.
                InternalResponseStatusCode = WebExceptionResponse.StatusCode
                InternalResponseStatusDescription = WebExceptionResponse.StatusDescription

                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & WebExceptionResponse.StatusCode & vbCrLf
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & WebExceptionResponse.StatusDescription & vbCrLf
                For Each ResponseHeaderKey In WebExceptionResponse.Headers
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & ResponseHeaderKey & ":" & WebExceptionResponse.Headers.Item(ResponseHeaderKey) & vbCrLf
                    InternalResponseHeaders.Add(ResponseHeaderKey, WebExceptionResponse.Headers.Item(ResponseHeaderKey))
                Next

                'Get the error response stream and store.
                ErrorResponseStream = WebExceptionResponse.GetResponseStream

                Try
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream" & vbCrLf
                    ' The reader detects the encoding from a byte order mark and otherwise uses
                    ' UTF-8.
                    StreamData = New IO.StreamReader(ErrorResponseStream, True).ReadToEnd
                    InternalResponseString = StreamData
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream was successful" & vbCrLf
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   StreamData=" & StreamData & vbCrLf
                Catch ExceptionTemp3 As Exception
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the error response stream   Message=" & ExceptionTemp3.Message & vbCrLf
                End Try

                ' Closing the error response releases its connection.
                WebExceptionResponse.Close()
            End If

            MyRequest.Abort()
            GoTo DownloadFileFunctionCloseAndExit
        Catch ExceptionTemp As Exception
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response failed   Message=" & ExceptionTemp.Message & vbCrLf
            InternalErrorNumber = 1003
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp.Message)
            DownloadFileFunction = False
            MyRequest.Abort()
            GoTo DownloadFileFunctionCloseAndExit
        End Try

        ' This is reached only after a successful GetResponse; every failure above jumps to the
        ' cleanup label.
        InternalResponseStatusCode = Response.StatusCode
        InternalResponseStatusDescription = Response.StatusDescription

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & Response.StatusCode & vbCrLf
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & Response.StatusDescription & vbCrLf

        For Each ResponseHeaderKey In Response.Headers
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & ResponseHeaderKey & ":" & Response.Headers.Item(ResponseHeaderKey) & vbCrLf
            InternalResponseHeaders.Add(ResponseHeaderKey, Response.Headers.Item(ResponseHeaderKey))
        Next

        ' ContentLength is -1 when there is no Content-Length header, and BytesTotal reports that
        ' value unchanged.
        InternalBytesTotal = Response.ContentLength
        ResponseStream = Response.GetResponseStream

        ' The local file is opened only after a successful response, so a failed request leaves an
        ' existing file untouched. FileMode.Create replaces an existing file. FileMode.Append
        ' writes after the current end, which together with a Range header lets a partial download
        ' continue.
        If AppendToFile Then
            Try
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the local file   FileMode=Append   LocalFileName=" & LocalFileName & vbCrLf
                FileStream = MyFileSystemCaller.FileOpen(LocalFileName, IO.FileMode.Append)
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the local file was successful" & vbCrLf
            Catch ExceptionTemp4 As Exception
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the local file failed   Message=" & ExceptionTemp4.Message & vbCrLf
                InternalErrorNumber = 1112
                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp4.Message)
                DownloadFileFunction = False
                MyRequest.Abort()
                GoTo DownloadFileFunctionCloseAndExit
            End Try
        Else
            Try
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the local file   FileMode=Create   LocalFileName=" & LocalFileName & vbCrLf
                FileStream = MyFileSystemCaller.FileOpen(LocalFileName, IO.FileMode.Create)
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the local file was successful" & vbCrLf
            Catch ExceptionTemp4 As Exception
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the local file failed   Message=" & ExceptionTemp4.Message & vbCrLf
                InternalErrorNumber = 1112
                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp4.Message)
                DownloadFileFunction = False
                MyRequest.Abort()
                GoTo DownloadFileFunctionCloseAndExit
            End Try
        End If

        ' ReDim with an upper bound of InternalBufferLength makes the array one byte longer than
        ' BufferLength. Each read therefore asks for up to BufferLength + 1 bytes, which is 16385
        ' with the default.
        ReDim DownloadBuffer(0 To InternalBufferLength)
        ' Progress messages collect here and are copied into LogData only when the transfer ends
        ' or fails, so LogData shows none of them while a download is running.
        InternalLog = New ArrayList  'This is a log within the LogData
        'Download the file
        TotalBytesCountdown = Response.ContentLength
        ByteCounterSum = 0

        'ArrayList to hold previous download activity (timestamp and bytes)
        ArrayListTicks = New ArrayList
        ArrayListBytes = New ArrayList
        'Initialize the ArrayLists
        ArrayListTicks.Add(Now.Ticks)
        ' The history is seeded with the start time and 0 bytes, so the first speed measurement
        ' includes the wait for the first read.
        ArrayListBytes.Add(InternalBytesTransfered)

        ' The loop runs until exactly ContentLength bytes have been read. With a ContentLength of
        ' 0 no body is read. With -1, when the response has no length header, the countdown stays
        ' negative and the loop runs until the stream ends.
        Do While TotalBytesCountdown <> 0
            Try
                ' A read interrupted by Abort or by ReadWriteTimeout throws and ends here as error
                ' 1113.
                BytesRead = ResponseStream.Read(DownloadBuffer, 0, DownloadBuffer.Length)
            Catch ExceptionTemp2 As Exception
                For Each ThisLogMessage In InternalLog
                    InternalLogData = InternalLogData & ThisLogMessage & vbCrLf
                Next
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Reading the source stream failed   " & "Message=" & ExceptionTemp2.Message & vbCrLf
                InternalErrorNumber = 1113
                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp2.Message)
                DownloadFileFunction = False
                MyRequest.Abort()
                GoTo DownloadFileFunctionCloseAndExit
            End Try

            ' A read of zero bytes while bytes are still expected means the connection closed
            ' early. It is reported as 1005 instead of looping again.
            If BytesRead > 0 Then
                Try
                    FileStream.Write(DownloadBuffer, 0, BytesRead)
                Catch Exception2 As Exception
                    For Each ThisLogMessage In InternalLog
                        InternalLogData = InternalLogData & ThisLogMessage & vbCrLf
                    Next
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Writing to stream failed   Message=" & Exception2.Message & vbCrLf
                    InternalErrorNumber = 1114
                    InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & Exception2.Message)
                    DownloadFileFunction = False
                    MyRequest.Abort()
                    GoTo DownloadFileFunctionCloseAndExit
                End Try
            ElseIf TotalBytesCountdown < 0 Then
                'Without a length header the end of the stream is the end of the file.
                Exit Do
            Else
                'The read didn't return any bytes.  We didn't reach the end of the file.
                'We also can't get to the stream any more.  This is a problem!
                For Each ThisLogMessage In InternalLog
                    InternalLogData = InternalLogData & ThisLogMessage & vbCrLf
                Next
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Nothing to write.  Unexpected end of file." & vbCrLf
                InternalErrorNumber = 1005
                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
                DownloadFileFunction = False
                MyRequest.Abort()
                GoTo DownloadFileFunctionCloseAndExit
            End If

            ByteCounterSum = ByteCounterSum + BytesRead

            InternalBytesTransfered = ByteCounterSum

            TotalBytesCountdown = TotalBytesCountdown - BytesRead

            'Update ArrayLists
            ArrayListTicks.Add(Now.Ticks)
            ArrayListBytes.Add(InternalBytesTransfered)

            ' RaiseEvent runs handlers synchronously on this thread. A slow ProgressChangedEvent
            ' handler therefore slows the download and also counts in the measured speed.
            RaiseEvent ProgressChangedEvent()
            InternalLog.Add(Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BytesTransfered=" & InternalBytesTransfered)

            ' InternalLog keeps the first 10 progress messages, one truncation marker at index 10,
            ' and the last 20 messages. When the count first reaches 31, the 11th message is
            ' overwritten by the marker. From then on each new message raises the count to 32, and
            ' the oldest of the last-20 block at index 11 is removed, holding the count at 31.
            If InternalLog.Count = 31 Then
                'Replace 11th item with a message that the log data was truncated.
                'Items 1 through 10 are left as is.
                'Items 12 through 30 will be removed one by one.
                InternalLog(10) = "... The log data was truncated.  Only the first 10 and last 20 events were logged.  Monitor the ProgressChangedEvent for all values."
            ElseIf InternalLog.Count > 31 Then
                InternalLog.RemoveAt(11)
            End If

            ' Zero or a negative LimitKBpsSpeed turns throttling off.
            If InternalLimitKBpsSpeed > 0 Then
                'If the transfer speed is being limited, measure the time and the transfer speed.
                'If the speed is too fast, sleep the thread for a period of time.
                'To aid in process scheduling one wait time is 50ms.
                'What the wait time is depends on whether the entire download is faster than the
                'limit or not based on the total transfer so far.
                'If the overall transfer to this point is too fast, the wait will be longer
                'sothat if the rest of the transfer is too fast, the overall speed will slow down.


                'Remove history of highest-speed buffer transfers if the history is > 60.
                'This makes sure the speed is not fast for long instances only.
                For i = 0 To ArrayListTicks.Count - 1
                    FirstTicks = CLng(ArrayListTicks(i))
                    FirstBytes = CLng(ArrayListBytes(i))
                    ElapsedTime = New TimeSpan(Now.Ticks - ArrayListTicks(i))
                    ' History entries are in time order. The first entry younger than 60 seconds
                    ' marks the window start: everything before it is removed, and FirstTicks and
                    ' FirstBytes keep that entry's values. The entry just added is normally inside
                    ' the window.
                    If ElapsedTime.TotalSeconds < 60 Then
                        For j = 0 To i - 1
                            ArrayListTicks.RemoveAt(0)
                            ArrayListBytes.RemoveAt(0)
                        Next
                        Exit For
                    End If
                Next

                LastTicks = Now.Ticks
                LastBytes = ArrayListBytes(ArrayListBytes.Count - 1)

                ' Elapsed time runs from the window start to now, and NumberOfBytes is what
                ' arrived in that span. Their ratio in KB per second is compared with
                ' LimitKBpsSpeed.
                ElapsedTime = New TimeSpan(LastTicks - FirstTicks)
                NumberOfBytes = LastBytes - FirstBytes

                'Is the actual speed too fast?   The actual speed is the number of bytes / the elapsed time.
                'The actual speed is therefore too fast if
                'Actual speed > desired speed
                'number of bytes / elapsed time > desired KBps * 1024 Bps / K * 1 second / 10000000 Ticks
                'number of bytes > desired KBps * 1024 Bps / KB * elapsed time
                'number of bytes > desired KBps * 1024 Bps / KB * elapsed time
                'number of bytes > desired KBps * elapsed time / 10000000 Ticks
                If CSng(NumberOfBytes / 1024.0 / ElapsedTime.TotalSeconds) > InternalLimitKBpsSpeed Then
                    'The speed being used to transfer the file is too fast.  Slow down and allow other processes to run.
                    DesiredBytes = NumberOfBytes + InternalBufferLength
                    ' Worked example with a 100 KBps limit and the default 16384-byte buffer. If
                    ' 1048576 bytes arrived in the current window over 5 seconds (204.8 KBps),
                    ' DesiredBytes is 1064960 and DesiredTime is 1064960 / 1024 / 100 = 10.4
                    ' seconds. The wait therefore runs until 10.4 seconds after FirstTicks, about
                    ' 5.4 seconds from now. One buffer length is added so the wait also covers the
                    ' next read.
                    DesiredTime = DesiredBytes / 1024.0 / InternalLimitKBpsSpeed 'Desired time in seconds
                    ' The target is measured from the start of the 60-second window, not from now.
                    ' Seconds are converted at 10000000 ticks per second.
                    DesiredTimeTicks = CLng(DesiredTime * TimeSpan.TicksPerSecond + FirstTicks)

                    Do While Now.Ticks < DesiredTimeTicks
                        ' Abort clears KeepGoing, so a throttling wait ends within about 50 ms
                        ' instead of running to DesiredTimeTicks.
                        If Not KeepGoing Then Exit Do
                        Threading.Thread.Sleep(50)
                    Loop
                End If
            End If

        Loop

        For Each ThisLogMessage In InternalLog
            InternalLogData = InternalLogData & ThisLogMessage & vbCrLf
        Next


' Every exit passes through here. The file is flushed only on success but always closed, so after
' a failure the partly written file stays on disk. State returns to 0 here, which allows the next
' call on this instance.
DownloadFileFunctionCloseAndExit:
        If Not IsNothing(FileStream) Then
            If DownloadFileFunction Then
                FileStream.Flush()
            End If
            FileStream.Close()
        End If
        If Not IsNothing(ResponseStream) Then ResponseStream.Close()
        If Not IsNothing(Response) Then Response.Close()
        ' With MyRequest cleared, Abort does nothing until the next operation starts.
        MyRequest = Nothing
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ErrorNumber=" & InternalErrorNumber & "   ErrorDescription=" & InternalErrorDescription & vbCrLf
        InternalState = DownloadState.Idle
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()

    End Function
    ''' <summary>
    ''' This sends the request and hands back the open response stream through ResponseStream. The
    ''' body is not read here, so BytesTransfered stays 0, ProgressChangedEvent is never raised and
    ''' LimitKBpsSpeed has no effect. Closing the stream is left to the caller.
    ''' </summary>
    <Security.SecurityCritical()> _
    Function DownloadFileToStream(ByVal RequestURL As String, _
                    ByVal Method As String, _
                    ByVal ExtraRequestHeaders As Generic.Dictionary(Of String, String), _
                    ByRef ResponseStream As IO.Stream) As Boolean
        'This function returns the response data as a stream.

        If InternalState <> DownloadState.Idle Then Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.Name() & "." & System.Reflection.MethodBase.GetCurrentMethod.Name & "   " & "An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)

        KeepGoing = True
        InternalBytesTransfered = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalResponseString = ""
        InternalLogData = ""
        InternalResponseStatusCode = 0
        InternalResponseStatusDescription = ""
        InternalResponseHeaders = New Generic.Dictionary(Of String, String)
        InternalRequestURL = ""
        InternalRequestMethod = ""
        InternalRequestHeaders = New Generic.Dictionary(Of String, String)

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod.Name & " starting   RequestURL=" & RequestURL & "   Method=" & Method & "   ExtraRequestHeaders=" & DictionaryToString(ExtraRequestHeaders) & vbCrLf
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        DownloadFileToStream = DownloadFileToStreamFunction(RequestURL, Method, ExtraRequestHeaders, ResponseStream)

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod.Name & " complete   Response=" & DownloadFileToStream & vbCrLf
    End Function

    ''' <summary>
    ''' It uses the same request setup and header rules as DownloadFileFunction, and stops once the
    ''' response headers are recorded.
    ''' </summary>
    <Security.SecurityCritical()> _
    Private Function DownloadFileToStreamFunction(ByVal RequestURL As String, _
                    ByVal Method As String, _
                    ByVal ExtraRequestHeaders As Generic.Dictionary(Of String, String), _
                    ByRef ResponseStream As IO.Stream) As Boolean
        'This function returns the response data as a stream.

        Dim ValidCharacters As String
        Dim ValueIndex As Integer
        Dim HeaderKey As Object
        Dim ResponseHeaderKey As Object
        Dim ErrorResponseStream As IO.Stream
        Dim StreamData As String
        Dim ExtraRequestHeader As Generic.KeyValuePair(Of String, String)
        Dim RangeArray As String()
        Dim RangeElementTemp As String()
        Dim i As Integer
        Dim RangeStartTemp As String
        Dim RangeEndTemp As String
        Dim TempStart As Long
        Dim TempEnd As Long
        Dim ThisMethod As Reflection.MethodInfo = Nothing
        Dim ThisParams As Object() = Nothing
        Dim LCaseExtraRequestHeader As String
        Dim Response As Net.HttpWebResponse
        Dim WebExceptionResponse As Net.HttpWebResponse
        Dim ProxyCalculatedAddress As Uri

        DownloadFileToStreamFunction = True
        InternalState = DownloadState.InProgress

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalRequestURL = RequestURL
        InternalRequestMethod = Method

        ' These are the same settings as in DownloadFileFunction.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12


        MyRequest = Net.HttpWebRequest.Create(RequestURL)
        If InternalIgnoreSSLCertificateErrors Then
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Setting ServerCertificateValidationCallback" & vbCrLf
            MyRequest.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf CertificateValidationCallBack)
        End If
        MyRequest.ServicePoint.ConnectionLimit = 50
        MyRequest.AllowWriteStreamBuffering = True
        MyRequest.AllowAutoRedirect = True
        MyRequest.Timeout = InternalTimeoutSeconds * 1000
        MyRequest.ReadWriteTimeout = InternalReadWriteTimeoutSeconds * 1000 'Reading from stream is the elapsed time per 1 read command.
        MyRequest.Method = Method
        MyRequest.KeepAlive = True
        MyRequest.Credentials = Net.CredentialCache.DefaultCredentials

        If ExtraRequestHeaders IsNot Nothing Then
            ValidCharacters = " !""#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\]^_`abcdefghijklmnopqrstuvwxyz{|}~"

            For Each ExtraRequestHeader In ExtraRequestHeaders
                'Each line in the extra request headers is a keyvaluepair of one header.
                'Scan the value of each header for invalid characters.
                For ValueIndex = 1 To Len(ExtraRequestHeader.Value)
                    If InStr(ValidCharacters, Mid(ExtraRequestHeader.Value, ValueIndex, 1)) = 0 Then
                        InternalErrorNumber = 1001
                        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Key=" & ExtraRequestHeader.Key & "   Value=" & ExtraRequestHeader.Value & "   Invalid Character=" & Mid(ExtraRequestHeader.Value, ValueIndex, 1))
                        DownloadFileToStreamFunction = False
                        GoTo DownloadFileToStreamFunctionCloseAndExit
                    End If
                Next

                LCaseExtraRequestHeader = LCase(ExtraRequestHeader.Key)
                If LCaseExtraRequestHeader = "content-type" Then
                    MyRequest.ContentType = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "user-agent" Then
                    MyRequest.UserAgent = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "referer" Then
                    MyRequest.Referer = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "accept" Then
                    MyRequest.Accept = ExtraRequestHeader.Value
                ElseIf LCaseExtraRequestHeader = "if-modified-since" Then
                    MyRequest.IfModifiedSince = CDate(ExtraRequestHeader.Value)
                ElseIf LCaseExtraRequestHeader = "host" Then
                    'Do nothing if host is set.  Let the framework handle the header for us.
                ElseIf LCaseExtraRequestHeader = "range" Then
                    'There can be 1 or more integers in the range.
                    'bytes=10-200
                    'bytes=0-0,251-260,262-270
                    RangeStartTemp = LCase(ExtraRequestHeader.Value)

                    If InStr(RangeStartTemp, "bytes=") <> 1 Or InStr(RangeStartTemp, "-") = 0 Then
                        'There was no range.   Log and return an error.
                        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   The range value is not valid.      Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value & vbCrLf
                        InternalErrorNumber = 1111
                        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                        DownloadFileToStreamFunction = False
                        GoTo DownloadFileToStreamFunctionCloseAndExit
                    End If

                    'There is a valid range.  Add the range.
                    RangeStartTemp = Replace(RangeStartTemp, "bytes=", "")
                    RangeArray = Split(RangeStartTemp, ",")
                    For i = 0 To RangeArray.Length - 1
                        RangeElementTemp = Split(Trim(RangeArray(i)), "-")
                        RangeStartTemp = Trim(RangeElementTemp(0))
                        RangeEndTemp = If(UBound(RangeElementTemp) > 0, Trim(RangeElementTemp(1)), "")

                        If RangeEndTemp = "" Then
                            If Not IsNumeric(RangeStartTemp) Or UBound(RangeElementTemp) = 0 Then
                                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   The range value is not valid.      Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value & vbCrLf
                                InternalErrorNumber = 1111
                                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                                DownloadFileToStreamFunction = False
                                GoTo DownloadFileToStreamFunctionCloseAndExit
                            End If
                            TempStart = CLng(RangeStartTemp)
                            If TempStart > Integer.MaxValue Then
                                'Create a long range header
                                ThisMethod = GetType(Net.WebHeaderCollection).GetMethod("AddWithoutValidate", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                ThisParams = New Object() {ExtraRequestHeader.Key, ExtraRequestHeader.Value}
                                ThisMethod.Invoke(MyRequest.Headers, ThisParams)
                            Else
                                MyRequest.AddRange(CInt(TempStart))
                            End If
                        Else
                            If (Not IsNumeric(RangeStartTemp)) Or (Not IsNumeric(RangeEndTemp)) Then
                                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   The range value is not valid.      Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value & vbCrLf
                                InternalErrorNumber = 1111
                                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                                DownloadFileToStreamFunction = False
                                GoTo DownloadFileToStreamFunctionCloseAndExit
                            End If
                            TempStart = CLng(RangeStartTemp)
                            TempEnd = CLng(RangeEndTemp)
                            If TempStart > Integer.MaxValue Or TempEnd > Integer.MaxValue Then
                                'Create a long range header
                                ThisMethod = GetType(Net.WebHeaderCollection).GetMethod("AddWithoutValidate", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                ThisParams = New Object() {ExtraRequestHeader.Key, ExtraRequestHeader.Value}
                                ThisMethod.Invoke(MyRequest.Headers, ThisParams)
                            Else
                                MyRequest.AddRange(CInt(TempStart), CInt(TempEnd))
                            End If
                        End If
                    Next

                Else
                    'Add the extra request headers scanning for invalid characters.
                    Try
                        MyRequest.Headers(ExtraRequestHeader.Key) = ExtraRequestHeader.Value
                    Catch ExceptionTemp As Exception
                        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error adding request header   RequestHeader=" & ExtraRequestHeader.Key & ":" & ExtraRequestHeader.Value & "   Message=" & ExceptionTemp.Message & vbCrLf
                        InternalErrorNumber = 1002
                        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp.Message & "   Header Name=" & ExtraRequestHeader.Key & "   Header Value=" & ExtraRequestHeader.Value)
                        DownloadFileToStreamFunction = False
                        GoTo DownloadFileToStreamFunctionCloseAndExit
                    End Try
                End If
            Next
        End If

        'The framework automatically adds user-agent if it is NOTHING.  However, if it is ""
        'then the header is not sent.  For S3 signature purposes, set it to a valid value if
        'it is ""
        If MyRequest.UserAgent = "" Then MyRequest.UserAgent = "SydaRex/" & Version

        If Not IsNothing(InternalProxy) Then
            MyRequest.Proxy = InternalProxy
            'Determine the current proxy address to log.
            ProxyCalculatedAddress = InternalProxy.GetProxy(MyRequest.Address)
            If MyRequest.Address <> ProxyCalculatedAddress Then
                'The proxy is set.
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Proxy server set   " & "Proxy.Address=" & ProxyCalculatedAddress.AbsoluteUri & vbCrLf
            End If
        End If

        For Each HeaderKey In MyRequest.Headers
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   RequestHeader=" & HeaderKey & ":" & MyRequest.Headers.Item(HeaderKey) & vbCrLf
            InternalRequestHeaders.Add(HeaderKey, MyRequest.Headers.Item(HeaderKey))
        Next

        Try
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response" & vbCrLf
            Response = MyRequest.GetResponse
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response was successful" & vbCrLf
        Catch ExceptionTemp As Net.WebException
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response failed   Message=" & ExceptionTemp.Message & vbCrLf
            DownloadFileToStreamFunction = False
            InternalErrorNumber = 1003
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp.Message)
            'Check for a different response from the server in the error response.
            WebExceptionResponse = ExceptionTemp.Response
            If Not IsNothing(WebExceptionResponse) Then
                'The response object is available.  Populate the status and headers.
                InternalResponseStatusCode = WebExceptionResponse.StatusCode
                InternalResponseStatusDescription = WebExceptionResponse.StatusDescription

                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & WebExceptionResponse.StatusCode & vbCrLf
                InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & WebExceptionResponse.StatusDescription & vbCrLf
                For Each ResponseHeaderKey In WebExceptionResponse.Headers
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & ResponseHeaderKey & ":" & WebExceptionResponse.Headers.Item(ResponseHeaderKey) & vbCrLf
                    InternalResponseHeaders.Add(ResponseHeaderKey, WebExceptionResponse.Headers.Item(ResponseHeaderKey))
                Next

                'Get the error response stream and store.
                ErrorResponseStream = WebExceptionResponse.GetResponseStream

                Try
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream" & vbCrLf
                    StreamData = New IO.StreamReader(ErrorResponseStream, True).ReadToEnd
                    InternalResponseString = StreamData
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the error response stream was successful" & vbCrLf
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   StreamData=" & StreamData & vbCrLf
                Catch ExceptionTemp3 As Exception
                    InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error getting the error response stream   Message=" & ExceptionTemp3.Message & vbCrLf
                End Try

                WebExceptionResponse.Close()
            End If

            MyRequest.Abort()
            GoTo DownloadFileToStreamFunctionCloseAndExit
        Catch ExceptionTemp3 As Exception
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Getting the response failed   Message=" & ExceptionTemp3.Message & vbCrLf
            InternalErrorNumber = 1003
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ExceptionTemp3.Message)
            DownloadFileToStreamFunction = False
            MyRequest.Abort()
            GoTo DownloadFileToStreamFunctionCloseAndExit
        End Try

        InternalResponseStatusCode = Response.StatusCode
        InternalResponseStatusDescription = Response.StatusDescription

        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusCode=" & Response.StatusCode & vbCrLf
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseStatusDescription=" & Response.StatusDescription & vbCrLf

        For Each ResponseHeaderKey In Response.Headers
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ResponseHeader=" & ResponseHeaderKey & ":" & Response.Headers.Item(ResponseHeaderKey) & vbCrLf
            InternalResponseHeaders.Add(ResponseHeaderKey, Response.Headers.Item(ResponseHeaderKey))
        Next

        InternalBytesTotal = Response.ContentLength
        ' The Response is not closed here, because closing it would also close the stream handed
        ' to the caller.
        ResponseStream = Response.GetResponseStream

' On failure, ResponseStream is never assigned and keeps whatever the caller passed in.
DownloadFileToStreamFunctionCloseAndExit:
        MyRequest = Nothing
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ErrorNumber=" & InternalErrorNumber & "   ErrorDescription=" & InternalErrorDescription & vbCrLf
        ' State returns to 0 while the caller may still be reading the stream. Abort cannot reach
        ' that transfer, and a new operation may start on this instance.
        InternalState = DownloadState.Idle
        InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()
    End Function

    ''' <summary>
    ''' The downloads block the calling thread, so Abort is called from another thread or from an
    ''' event handler. It cancels the request, which makes a pending GetResponse or read fail, and
    ''' clears KeepGoing to end a throttling wait. Outside an operation MyRequest is Nothing and
    ''' nothing happens.
    ''' </summary>
    Sub Abort()
        If MyRequest IsNot Nothing Then
            InternalLogData = InternalLogData & Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting the request" & vbCrLf
            MyRequest.Abort()
            KeepGoing = False
        End If
    End Sub

    ''' <summary>
    ''' The work is done in GetS3AuthorizationValueShared; this overload discards
    ''' StringThatWasSigned.
    ''' </summary>
    Function GetS3AuthorizationValue(RequestURL As String, RequestMethod As String, ExtraRequestHeaders As Generic.Dictionary(Of String, String), AWSAccessKeyId As String, AWSSecretAccessKey As String) As String
        'This function can be called by an external program that needs to know how to sign a request.
        GetS3AuthorizationValue = GetS3AuthorizationValueShared(RequestURL, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, "")
    End Function

    Function GetS3AuthorizationValue(RequestURL As String, RequestMethod As String, ExtraRequestHeaders As Generic.Dictionary(Of String, String), AWSAccessKeyId As String, AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
        'This function can be called by an external program that needs to know how to sign a request.
        'StringThatWasSigned can be optionally returned by this function, but is only populated if the return is not 0.
        GetS3AuthorizationValue = GetS3AuthorizationValueShared(RequestURL, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, StringThatWasSigned)
    End Function

    ''' <summary>
    ''' The work is done in GetS3AuthorizationValueByPartsShared; this overload discards
    ''' StringThatWasSigned.
    ''' </summary>
    Function GetS3AuthorizationValueByParts(BucketName As String, KeyName As String, QueryString As String, RequestMethod As String, ExtraRequestHeaders As Generic.Dictionary(Of String, String), AWSAccessKeyId As String, AWSSecretAccessKey As String) As String
        'This function can be called by an external program that needs to know how to sign a request.
        GetS3AuthorizationValueByParts = GetS3AuthorizationValueByPartsShared(BucketName, KeyName, QueryString, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, "")
    End Function
    Function GetS3AuthorizationValueByParts(BucketName As String, KeyName As String, QueryString As String, RequestMethod As String, ExtraRequestHeaders As Generic.Dictionary(Of String, String), AWSAccessKeyId As String, AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
        'This function can be called by an external program that needs to know how to sign a request.
        'StringThatWasSigned can be optionally returned by this function, but is only populated if the return is not 0.
        GetS3AuthorizationValueByParts = GetS3AuthorizationValueByPartsShared(BucketName, KeyName, QueryString, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, StringThatWasSigned)
    End Function

    Function BuildS3RequestURL(UseSSL As Boolean, RequestEndpoint As String, BucketName As String, KeyName As String, QueryString As String) As String
        'This function can be called by an external program that needs to know how to sign a request.
        BuildS3RequestURL = BuildAmazonURL(BucketName, KeyName, UseSSL, RequestEndpoint, QueryString)
    End Function

    ''' <summary>
    ''' The work is done in GetAWSSignatureVersion4ValueShared; this overload discards
    ''' CanonicalString and StringToSign.
    ''' </summary>
    Function GetAWSSignatureVersion4Value(RequestHeaders As Generic.Dictionary(Of String, String), ServiceURL As String, ServiceName As String, Region As String, RequestMethod As String, PostDataHash As String, AWSAccessKeyId As String,
                                          AWSSecretAccessKey As String) As String
        'This function can be called by an external program that needs to know how to sign a request.
        GetAWSSignatureVersion4Value = GetAWSSignatureVersion4ValueShared(RequestHeaders, ServiceURL, ServiceName, Region, RequestMethod, PostDataHash, AWSAccessKeyId, AWSSecretAccessKey, "", "")
    End Function

    Function GetAWSSignatureVersion4Value(RequestHeaders As Generic.Dictionary(Of String, String), ServiceURL As String, ServiceName As String, Region As String, RequestMethod As String, PostDataHash As String, AWSAccessKeyId As String,
                                           AWSSecretAccessKey As String, ByRef CanonicalString As String, ByRef StringToSign As String) As String
        'This function can be called by an external program that needs to know how to sign a request.
        'CanonicalString and StringToSign can be optionally returned by this function, but will only be populated upon a successful return.
        GetAWSSignatureVersion4Value = GetAWSSignatureVersion4ValueShared(RequestHeaders, ServiceURL, ServiceName, Region, RequestMethod, PostDataHash, AWSAccessKeyId, AWSSecretAccessKey, CanonicalString, StringToSign)
    End Function

End Class
End Namespace
