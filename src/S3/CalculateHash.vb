Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Namespace S3
''' <summary>
''' One operation runs at a time per instance. State is 1 while a method runs and 0 otherwise, and a
''' call made while it is 1 throws. Other failures do not throw: they return "" and set ErrorNumber
''' and ErrorDescription. Each call clears the previous error, counters and log.
''' </summary>
Public Class CalculateHash
    Public Event StateChangedEvent()
    Public Event ProgressChangedEvent()
    ''' <summary>
    ''' Each operation sets this to True, and Abort clears it. The file loops check it between
    ''' chunks or parts; the string methods never read it.
    ''' </summary>
    Private KeepGoing As Boolean
    Private InternalState As Integer = 0
    Private InternalBytesProcessed As Long = 0
    Private InternalBytesTotal As Long = 0
    Private InternalErrorNumber As Integer = 0
    Private InternalErrorDescription As String = ""
    Private InternalLogData As String = ""
    Private MyFileSystemCaller As FileSystemCaller
    Private InternalAllowWin32 As Boolean = True
    ''' <summary>
    ''' 1048576 = 1024 * 1024 bytes, the part size for the tree hash.
    ''' </summary>
    Private Const MB As Long = 1048576

    ''' <summary>
    ''' Software version
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As String
        Get
            ' key off of the assembly version
            Dim AssemblyName As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName()
            ' Only major.minor.build are shown; the revision number is left out.
            Return AssemblyName.Version.Major & "." & AssemblyName.Version.Minor & "." & AssemblyName.Version.Build
        End Get
    End Property

    ''' <summary>
    ''' Current state of the class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property State() As Integer
        Get
            Return InternalState
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of bytes processed so far.  The maximum value will be BytesTotal.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BytesProcessed() As Long
        Get
            Return InternalBytesProcessed
        End Get
    End Property

    ''' <summary>
    ''' Gets the total number of bytes to process
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BytesTotal() As Long
        Get
            Return InternalBytesTotal
        End Get
    End Property

    ''' <summary>
    ''' Gets the error number of the last error or 0 for success
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ErrorNumber() As Integer
        Get
            Return InternalErrorNumber
        End Get
    End Property

    ''' <summary>
    ''' Gets the error description of the last error or "" for success
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ErrorDescription() As String
        Get
            Return InternalErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' Gets the internal log data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LogData() As String
        Get
            Return InternalLogData
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets whether this class uses Win32 APIs for handling file system operations.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AllowWin32() As Boolean
        Get
            Return (InternalAllowWin32)
        End Get
        Set(ByVal value As Boolean)
            InternalAllowWin32 = value
            ' A new caller is built so later file opens use the new setting.
            MyFileSystemCaller = New FileSystemCaller(InternalAllowWin32)
        End Set
    End Property

    ''' <summary>
    ''' The file system caller starts with the default AllowWin32 of True.
    ''' </summary>
    Public Sub New()
        MyFileSystemCaller = New FileSystemCaller(InternalAllowWin32)
    End Sub

    '=========================Begin Calculate MD5=========================

    ''' <summary>
    ''' Creates an MD5 hash sum from the file specified
    ''' </summary>
    ''' <param name="LocalFileName"></param>
    ''' <returns>Base64 encoded hash</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateMD5FromFile(ByVal LocalFileName As String) As String

        ' This throws instead of setting ErrorNumber, so the previous operation's results are left
        ' untouched.
        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        ' LogData is cleared first, so it only ever holds the latest operation.
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        ' State is set before the event is raised, so handlers see 1 on start and 0 on finish.
        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        Dim MyHashAlgorithm As HashAlgorithm
        MyHashAlgorithm = MD5.Create()
        ' The file opening, range and abort errors come back as an empty array, which
        ' Base64-encodes to "".
        Response = Convert.ToBase64String(CalculateHashFromFileFunction(LocalFileName, -1, -1, MyHashAlgorithm))

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ''' <summary>
    ''' Creates an MD5 hash sum from the file specified within a range of bytes
    ''' </summary>
    ''' <param name="LocalFileName">The file to read and calculate the MD5.</param>
    ''' <param name="ByteRangeStart">The first byte to start reading, 0 based.</param>
    ''' <param name="ByteRangeEnd">The last byte to read.</param>
    ''' <returns>Base64 encoded hash</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateMD5FromFile(ByVal LocalFileName As String, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        ' Both bounds are validated before the file is opened. ByteRangeStart equal to
        ' ByteRangeEnd is allowed and hashes one byte.
        If ByteRangeStart < 0 Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeStart is less than 0." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart))
            Response = ""
        ElseIf ByteRangeStart > ByteRangeEnd Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeEnd is less than ByteRangeStart." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart) & "   ByteRangeEnd=" & CStr(ByteRangeEnd))
            Response = ""
        Else
            Dim MyHashAlgorithm As HashAlgorithm
            MyHashAlgorithm = MD5.Create()
            Response = Convert.ToBase64String(CalculateHashFromFileFunction(LocalFileName, ByteRangeStart, ByteRangeEnd, MyHashAlgorithm))
        End If

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ''' <summary>
    ''' Creates an MD5 ETag from the file specified
    ''' </summary>
    ''' <param name="LocalFileName"></param>
    ''' <returns>Hex representation</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateETagFromFile(ByVal LocalFileName As String) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        Dim MyHashAlgorithm As HashAlgorithm
        MyHashAlgorithm = MD5.Create()
        Dim HashBytes As Byte() = CalculateHashFromFileFunction(LocalFileName, -1, -1, MyHashAlgorithm)

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As StringBuilder = New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Byte
        ' Each byte gives two lowercase hex digits, so an MD5 yields 32 characters and a SHA-256
        ' yields 64.
        For Each i In HashBytes
            sBuilder.Append(i.ToString("x2"))
        Next

        ' Return the hexadecimal string.
        Response = sBuilder.ToString()

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ''' <summary>
    ''' Creates an MD5 hash sum from the file specified within a range of bytes
    ''' </summary>
    ''' <param name="LocalFileName">The file to read and calculate the MD5.</param>
    ''' <param name="ByteRangeStart">The first byte to start reading, 0 based.</param>
    ''' <param name="ByteRangeEnd">The last byte to read.</param>
    ''' <returns>Hex representation</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateETagFromFile(ByVal LocalFileName As String, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        If ByteRangeStart < 0 Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeStart is less than 0." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart))
            Response = ""
        ElseIf ByteRangeStart > ByteRangeEnd Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeEnd is less than ByteRangeStart." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart) & "   ByteRangeEnd=" & CStr(ByteRangeEnd))
            Response = ""
        Else
            Dim MyHashAlgorithm As HashAlgorithm
            MyHashAlgorithm = MD5.Create()
            Dim HashBytes As Byte() = CalculateHashFromFileFunction(LocalFileName, ByteRangeStart, ByteRangeEnd, MyHashAlgorithm)
            ' Create a new Stringbuilder to collect the bytes
            ' and create a string.
            Dim sBuilder As StringBuilder = New StringBuilder()

            ' Loop through each byte of the hashed data 
            ' and format each one as a hexadecimal string.
            Dim i As Byte
            For Each i In HashBytes
                sBuilder.Append(i.ToString("x2"))
            Next

            ' Return the hexadecimal string.
            Response = sBuilder.ToString()
        End If

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ''' <summary>
    ''' -1/-1 means the whole file; otherwise both bounds are inclusive. The result is the digest,
    ''' or a zero-length array when opening fails (1007), the end lies past the file (1009) or the
    ''' operation is aborted (1008). The passed algorithm is finalized here, so each call needs a
    ''' fresh instance. The file is closed on every path after it is opened.
    ''' </summary>
    <Security.SecurityCritical()> Private Function CalculateHashFromFileFunction(ByVal LocalFileName As String, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long, ByVal MyHashAlgorithm As HashAlgorithm) As Byte()

        ' This zero-length array is the error result. Base64 or hex of it is "", so callers see ""
        ' plus a nonzero ErrorNumber.
        Dim Response(-1) As Byte
        ' Progress lines are held here and copied into LogData only at the end or on abort, so
        ' they can be trimmed first.
        Dim InternalLogDataLines As New ArrayList
        Dim objFile As Stream
        Try
            ' Open the file
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the file" & "   LocalFileName=" & LocalFileName & vbCrLf
            objFile = MyFileSystemCaller.FileOpenRead(LocalFileName)
        Catch ex As Exception
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file" & "   Message=" & ex.Message & vbCrLf
            InternalErrorNumber = 1007
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            Return Response
        End Try

        ' setup the ByteRange parameters
        If ByteRangeStart = -1 And ByteRangeEnd = -1 Then
            ' we are reading the whole file
            InternalBytesTotal = objFile.Length
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   BytesTotal=" & CStr(InternalBytesTotal) & vbCrLf
        Else
            ' we are reading a range of bytes based on byte_range_start and byte_range_end
            If ByteRangeEnd >= objFile.Length Then
                InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeEnd is greater than the length of the file." & vbCrLf
                InternalErrorNumber = 1009
                InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeEnd=" & CStr(ByteRangeEnd) & "   FileLength=" & CStr(objFile.Length))
                objFile.Close()
                Return Response
            Else
                ' Both bounds are inclusive: 0 to 1048575 gives 1048576 bytes.
                InternalBytesTotal = (ByteRangeEnd - ByteRangeStart) + 1
                InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   BytesTotal=" & CStr(InternalBytesTotal) & vbCrLf
                InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Seeking to " & CStr(ByteRangeStart) & vbCrLf
                objFile.Seek(ByteRangeStart, SeekOrigin.Begin)
            End If
        End If

        ' read chunks of the file to create the hash
        Dim lngReadRemaining As Long
        lngReadRemaining = InternalBytesTotal
        Dim intReadThisTime As Integer
        ' The buffer holds 262144 bytes (indices 0 to 262143), the most read per pass.
        Dim bbytesData(262143) As Byte
        ' An empty file never enters the read loop, so the hash must be closed here with a
        ' zero-length final block. Without it, the Hash property read at the end would have no
        ' value. intReadThisTime is still 0 at this point. A byte range always covers at least one
        ' byte, so only a whole empty file reaches this branch.
        If InternalBytesTotal = 0 Then
            ' if the file is totally empty, make sure to close the hash
            MyHashAlgorithm.TransformFinalBlock(bbytesData, 0, intReadThisTime)
        End If
        While lngReadRemaining > 0
            If Me.KeepGoing = False Then
                ' log the events
                For Each objTemp In InternalLogDataLines
                    InternalLogData = InternalLogData & objTemp & vbCrLf
                Next
                ' clean up the file I/O
                objFile.Close()
                ' return zero bytes
                Response = New Byte(-1) {}
                InternalErrorNumber = 1008
                InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
                Return Response
            End If
            ReDim bbytesData(262143)
            If lngReadRemaining >= bbytesData.Length Then
                intReadThisTime = objFile.Read(bbytesData, 0, bbytesData.Length)
            Else
                ' CInt cannot overflow here because remaining is below 262144 in this branch.
                intReadThisTime = objFile.Read(bbytesData, 0, CInt(lngReadRemaining))
            End If
            lngReadRemaining = lngReadRemaining - intReadThisTime
            ' Only the chunk that brings the remaining count to exactly 0 goes through
            ' TransformFinalBlock; every earlier chunk uses TransformBlock. Remaining is reduced
            ' by the bytes Read actually returned, so a short read just means another pass.
            If lngReadRemaining = 0 Then
                MyHashAlgorithm.TransformFinalBlock(bbytesData, 0, intReadThisTime)
            Else
                ' The output buffer is the input array at the same offset, so the copy
                ' TransformBlock makes leaves the data unchanged.
                MyHashAlgorithm.TransformBlock(bbytesData, 0, intReadThisTime, bbytesData, 0)
            End If
            InternalBytesProcessed = InternalBytesProcessed + intReadThisTime
            RaiseEvent ProgressChangedEvent()
            InternalLogDataLines.Add(Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent" & "   BytesProcessed=" & CStr(InternalBytesProcessed))
            ' This code prevent a large number of AddLogEvent events being fired for small chunks.
            ' Fire only the first 10 and last 20 events
            If InternalLogDataLines.Count = 31 Then
                InternalLogDataLines(10) = "... The log data was truncated.  Only the first 10 and last 20 events were logged.  Monitor the ProgressChangedEvent for all values."
            ElseIf InternalLogDataLines.Count > 31 Then
                InternalLogDataLines.RemoveAt(11)
            End If
        End While

        ' log the last of the events
        For Each objTemp In InternalLogDataLines
            InternalLogData = InternalLogData & objTemp & vbCrLf
        Next
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Closing the file" & "   LocalFileName=" & LocalFileName & vbCrLf

        ' clean up the file I/O
        objFile.Close()

        ' Hash is available only because the last chunk, or the empty-file branch, called
        ' TransformFinalBlock.
        Return MyHashAlgorithm.Hash

    End Function

    '=========================End Calculate MD5=========================

    '=========================Method: Abort=============================

    ''' <summary>
    ''' Aborts the current operation
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Abort()

        ' Do not set the state.  The state is set by the normal error
        ' handling at the end of the current process.

        ' Do not reinitialize any variables.  Those are handled by the
        ' normal error handling at the end of the current process.

        ' log the request
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting the operation" & vbCrLf

        ' clear the flag to cause the loops to stop
        Me.KeepGoing = False

    End Sub   'Abort

    '=========================End Method: Abort=========================

    Public Function CalculateMD5FromString(ByVal SourceString As String) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   SourceString=" & SourceString & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        ' Len counts UTF-16 characters, not the UTF-8 bytes hashed. "é" counts as 1 here but
        ' hashes as 2 bytes.
        InternalBytesTotal = Len(SourceString)
        Dim md5Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider
        ' The text is hashed as UTF-8, so the result matches a file holding the same text in UTF-8
        ' without a byte order mark.
        Dim Hash() As Byte = md5Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(SourceString))
        Response = Convert.ToBase64String(Hash)

        InternalBytesProcessed = Len(SourceString)
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent" & "   BytesProcessed=" & CStr(InternalBytesProcessed)
        ' Progress is raised once, after the whole string is hashed.
        RaiseEvent ProgressChangedEvent()

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function   'CalculateMD5FromString

    Public Function CalculateETagFromString(ByVal SourceString As String) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   SourceString=" & SourceString & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalBytesTotal = Len(SourceString)
        Dim md5Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim Hash() As Byte = md5Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(SourceString))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As StringBuilder = New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To Hash.Length - 1
            sBuilder.Append(Hash(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Response = sBuilder.ToString()

        InternalBytesProcessed = Len(SourceString)
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent" & "   BytesProcessed=" & CStr(InternalBytesProcessed)
        RaiseEvent ProgressChangedEvent()

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function   'CalculateETagFromString

    '=========================================================================
    '=========================Begin Calculate SHA256==========================
    '=========================================================================

    ''' <summary>
    ''' Creates an SHA256 hash sum from the file specified
    ''' </summary>
    ''' <param name="LocalFileName"></param>
    ''' <returns>Hexadecimal string</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateSHA256FromFile(ByVal LocalFileName As String) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        Dim MyHashAlgorithm As HashAlgorithm
        MyHashAlgorithm = SHA256.Create()

        Dim HashBytes As Byte() = CalculateHashFromFileFunction(LocalFileName, -1, -1, MyHashAlgorithm)
        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As StringBuilder = New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Byte
        For Each i In HashBytes
            sBuilder.Append(i.ToString("x2"))
        Next

        ' Return the hexadecimal string.
        Response = sBuilder.ToString()

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ''' <summary>
    ''' Creates an SHA256 hash sum from the file specified within a range of bytes
    ''' </summary>
    ''' <param name="LocalFileName">The file to read and calculate the SHA256.</param>
    ''' <param name="ByteRangeStart">The first byte to start reading, 0 based.</param>
    ''' <param name="ByteRangeEnd">The last byte to read.</param>
    ''' <returns>Hexadecimal string</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateSHA256FromFile(ByVal LocalFileName As String, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        If ByteRangeStart < 0 Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeStart is less than 0." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart))
            Response = ""
        ElseIf ByteRangeStart > ByteRangeEnd Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeEnd is less than ByteRangeStart." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart) & "   ByteRangeEnd=" & CStr(ByteRangeEnd))
            Response = ""
        Else

            Dim MyHashAlgorithm As HashAlgorithm
            MyHashAlgorithm = SHA256.Create()

            Dim HashBytes As Byte() = CalculateHashFromFileFunction(LocalFileName, ByteRangeStart, ByteRangeEnd, MyHashAlgorithm)
            ' Create a new Stringbuilder to collect the bytes
            ' and create a string.
            Dim sBuilder As StringBuilder = New StringBuilder()

            ' Loop through each byte of the hashed data 
            ' and format each one as a hexadecimal string.
            Dim i As Byte
            For Each i In HashBytes
                sBuilder.Append(i.ToString("x2"))
            Next

            ' Return the hexadecimal string.
            Response = sBuilder.ToString()

        End If

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    Public Function CalculateSHA256FromString(ByVal SourceString As String) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   SourceString=" & SourceString & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalBytesTotal = Len(SourceString)
        Dim sha256Hasher As HashAlgorithm = SHA256.Create()
        Dim Hash() As Byte = sha256Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(SourceString))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As StringBuilder = New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To Hash.Length - 1
            sBuilder.Append(Hash(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Response = sBuilder.ToString()

        InternalBytesProcessed = Len(SourceString)
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent" & "   BytesProcessed=" & CStr(InternalBytesProcessed)
        RaiseEvent ProgressChangedEvent()

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function   'CalculateSHA256FromString

    '=========================================================================
    '=========================End Calculate SHA256============================
    '=========================================================================

    '=========================================================================
    '=========================Begin Calculate SHA256Tree======================
    '=========================================================================

    ''' <summary>
    ''' Creates an SHA256 Tree Hash sum from the file specified
    ''' </summary>
    ''' <param name="LocalFileName"></param>
    ''' <returns>Hexadecimal Tree Hash</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateSHA256TreeHashFromFile(ByVal LocalFileName As String) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        Dim objFile As FileStream
        Try
            ' Open the file
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the file" & "   LocalFileName=" & LocalFileName & vbCrLf
            objFile = MyFileSystemCaller.FileOpenRead(LocalFileName)
        Catch ex As Exception
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file" & "   Message=" & ex.Message & vbCrLf
            InternalErrorNumber = 1007
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            ' The file was never opened, so the jump skips the close. Response is still "".
            GoTo Finish
        End Try

        InternalBytesTotal = objFile.Length
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   BytesTotal=" & CStr(InternalBytesTotal) & vbCrLf
        ' An empty file is handled here because it yields no part hashes, and computeTreeHash
        ' reads partHashsums(0). The tree hash of zero bytes is taken as the SHA-256 of empty
        ' input.
        If InternalBytesTotal = 0 Then
            ' if the file is totally empty, just return the hash of the empty string
            Dim sha256Hasher As HashAlgorithm = SHA256.Create()
            Dim Hash() As Byte = sha256Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(""))
            ' Create a new Stringbuilder to collect the bytes
            ' and create a string.
            Dim sBuilder As StringBuilder = New StringBuilder()

            ' Loop through each byte of the hashed data 
            ' and format each one as a hexadecimal string.
            Dim i As Integer
            For i = 0 To Hash.Length - 1
                sBuilder.Append(Hash(i).ToString("x2"))
            Next i

            ' Return the hexadecimal string.
            Response = sBuilder.ToString()
        Else
            Response = CalculateTreeHash(objFile, -1, -1)
        End If

        ' An abort inside the tree hash leaves a partial or empty Response, so it is cleared and
        ' 1008 is reported.
        If Me.KeepGoing = False Then
            Response = ""
            InternalErrorNumber = 1008
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
        End If

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Closing the file" & "   LocalFileName=" & LocalFileName & vbCrLf

        ' clean up the file I/O
        objFile.Close()

Finish:
        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ''' <summary>
    ''' Creates an SHA256 Tree Hash sum from the file specified within a range of bytes
    ''' </summary>
    ''' <param name="LocalFileName">The file to read and calculate the SHA256 Tree Hash.</param>
    ''' <param name="ByteRangeStart">The first byte to start reading, 0 based.</param>
    ''' <param name="ByteRangeEnd">The last byte to read.</param>
    ''' <returns>Hexadecimal Tree Hash</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateSHA256TreeHashFromFile(ByVal LocalFileName As String, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        If ByteRangeStart < 0 Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeStart is less than 0." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart))
            Response = ""
        ElseIf ByteRangeStart > ByteRangeEnd Then
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error, ByteRangeEnd is less than ByteRangeStart." & vbCrLf
            InternalErrorNumber = 1009
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "ByteRangeStart=" & CStr(ByteRangeStart) & "   ByteRangeEnd=" & CStr(ByteRangeEnd))
            Response = ""
        Else

            Dim objFile As FileStream
            Try
                ' Open the file
                InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the file" & "   LocalFileName=" & LocalFileName & vbCrLf
                objFile = MyFileSystemCaller.FileOpenRead(LocalFileName)
            Catch ex As Exception
                InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file" & "   Message=" & ex.Message & vbCrLf
                InternalErrorNumber = 1007
                InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
                GoTo Finish
            End Try

            InternalBytesTotal = objFile.Length
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   BytesTotal=" & CStr(InternalBytesTotal) & vbCrLf
            ' The empty test uses the whole file length, so an empty file gives the empty-input
            ' hash whatever range is passed.
            If InternalBytesTotal = 0 Then
                ' if the file is totally empty, just return the hash of the empty string
                Dim sha256Hasher As HashAlgorithm = SHA256.Create()
                Dim Hash() As Byte = sha256Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(""))
                ' Create a new Stringbuilder to collect the bytes
                ' and create a string.
                Dim sBuilder As StringBuilder = New StringBuilder()

                ' Loop through each byte of the hashed data 
                ' and format each one as a hexadecimal string.
                Dim i As Integer
                For i = 0 To Hash.Length - 1
                    sBuilder.Append(Hash(i).ToString("x2"))
                Next i

                ' Return the hexadecimal string.
                Response = sBuilder.ToString()
            Else
                Response = CalculateTreeHash(objFile, ByteRangeStart, ByteRangeEnd)
            End If

            If Me.KeepGoing = False Then
                Response = ""
                InternalErrorNumber = 1008
                InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
            End If

            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Closing the file" & "   LocalFileName=" & LocalFileName & vbCrLf

            ' clean up the file I/O
            objFile.Close()

        End If

Finish:
        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ' Amazon supports MultiPart uploads.  In this case each part is uploaded individually.
    ' This code collects all hashes and then creates a tree hash from the individually
    ' captured hashes for each part.
    Private Function CalculateTreeHash(ByVal stream As Stream, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As String

        ' computePartHashs returns Nothing when aborted. KeepGoing is checked before
        ' computeTreeHash so Nothing is never passed on.
        Dim partHashsums As List(Of Byte()) = computePartHashs(stream, ByteRangeStart, ByteRangeEnd)
        If Not Me.KeepGoing Then Return ""
        ' BitConverter.ToString gives uppercase bytes separated by dashes, as in "AB-CD". Removing
        ' the dashes and lowering the case matches the x2 hex used by the other methods.
        Return BitConverter.ToString(computeTreeHash(partHashsums)).Replace("-", "").ToLower()

    End Function

    ' Helper function for computing the top level hashes
    Private Function computePartHashs(ByVal stream As Stream, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As List(Of Byte())

        ' The position is saved so the caller's stream is put back where it was after a completed
        ' pass. The abort return below skips the restore.
        Dim SavedPosition As Long = stream.Position
        If ByteRangeStart > -1 Then
            stream.Seek(ByteRangeStart, SeekOrigin.Begin)
        End If

        ' initialize sha256
        Dim sha256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()

        ' the hashes for each chunksize as big as stream
        ' allows
        Dim partHashsums As New List(Of Byte())()
        ' The loop only ends when the position reaches the length or passes ByteRangeEnd. Each
        ' pass must therefore move stream.Position forward.
        While stream.Position < stream.Length

            ' if a end position is given then respect it
            If ByteRangeEnd > -1 AndAlso stream.Position > ByteRangeEnd Then Exit While

            If Not Me.KeepGoing Then Return Nothing

            ' read a part of stream, which ends at ByteRangeEnd when one is given
            Dim pstream As New PartStreamWrapper(stream, If(ByteRangeEnd > -1, Math.Min(MB, ByteRangeEnd - stream.Position + 1), MB))

            ' compute the hash of the part
            Dim PartHash() As Byte = sha256.ComputeHash(pstream)
            partHashsums.Add(PartHash)

            ' BytesProcessed is the absolute stream position. In range mode it includes the bytes
            ' before ByteRangeStart, and it is measured against BytesTotal, which is the whole
            ' file length in both tree-hash overloads.
            InternalBytesProcessed = stream.Position
            RaiseEvent ProgressChangedEvent()

        End While

        ' go to original position
        stream.Seek(SavedPosition, SeekOrigin.Begin)

        Return partHashsums

    End Function

    ' Helper function for computing intermediate hashes.
    Private Function computeTreeHash(ByVal partHashsums As List(Of Byte())) As Byte()

        Dim sha256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
        ' Adjacent hashes are combined pairwise, level by level, until one is left. An odd last
        ' hash is carried up unchanged. For 5 parts: (h0+h1, h2+h3, h4) gives 3, then (h01+h23,
        ' h4) gives 2, then 1.
        While partHashsums.Count > 1
            Dim newPartHashsums As New List(Of Byte())()

            ' The last pair index is Floor(Count / 2) - 1. With 5 hashes this gives pairs 0 and 1,
            ' and the fifth is carried by the odd-count step below.
            For i As Integer = 0 To CInt(Math.Floor(partHashsums.Count / 2.0) - 1)
                Dim firstPartHashsum As Byte() = partHashsums(2 * i)
                Dim secondPartHashsum As Byte() = partHashsums(2 * i + 1)
                Dim concat(firstPartHashsum.Length + secondPartHashsum.Length - 1) As Byte
                Array.Copy(firstPartHashsum, 0, concat, 0, firstPartHashsum.Length)
                Array.Copy(secondPartHashsum, 0, concat, firstPartHashsum.Length, secondPartHashsum.Length)
                newPartHashsums.Add(sha256.ComputeHash(concat))
            Next

            ' we need an even amout of part hashsums, add last hashsum if odd
            If partHashsums.Count Mod 2 = 1 Then
                newPartHashsums.Add(partHashsums(partHashsums.Count - 1))
            End If

            partHashsums = newPartHashsums
        End While
        ' The list must hold at least one hash here. Callers route an empty file to a plain
        ' SHA-256 of no input instead of calling this.
        Return partHashsums(0)

    End Function

    Private Function stringToByteArrayFastest(ByVal hex As String) As Byte()

        ' Every byte needs two digits, so an odd length cannot be converted.
        If hex.Length Mod 2 = 1 Then
            Throw New Exception("The binary key cannot have an odd number of digits")
        End If

        Dim arr As Byte() = New Byte((hex.Length >> 1) - 1) {}

        For i As Integer = 0 To (hex.Length >> 1) - 1
            ' Two hex digits make one byte, high digit first: "0aFF" gives 0x0A, 0xFF. The largest
            ' value, 15 << 4 + 15 = 255, fits CByte.
            arr(i) = CByte(((getHexVal(hex(i << 1)) << 4) + (getHexVal(hex((i << 1) + 1)))))
        Next

        Return arr

    End Function

    ''' <summary>
    ''' Character codes map as follows: '0'-'9' (48-57) minus 48, 'A'-'F' (65-70) minus 55, 'a'-'f'
    ''' (97-102) minus 87. For example, 'B' is 66 - 55 = 11.
    ''' </summary>
    Private Function getHexVal(ByVal hex As Char) As Integer
        Dim val As Integer = Convert.ToInt32(hex)
        ' handles both uppercase and lowercase a-f letters
        Return val - (If(val < 58, 48, If(val < 97, 55, 87)))
    End Function

    '=========================================================================
    '=========================End Calculate SHA256Tree========================
    '=========================================================================

    '=========================================================================
    '=========================Begin Calculate Multipart Hash==================
    '=========================================================================

    ''' <summary>
    ''' Creates an MD5 hash sum from the file specified
    ''' </summary>
    ''' <param name="LocalFileName"></param>
    ''' <returns>Mulitpart ETag--the MD5 of each part concatenated, then the MD5 of that result, followed by the number of parts.  Hexadecimal.</returns>
    ''' <remarks></remarks>
    <Security.SecurityCritical()> Public Function CalculateMultipartETagFromFile(ByVal LocalFileName As String, ByVal MultipartPartSizeBytes As Long) As String

        If InternalState <> 0 Then
            Throw New System.Exception(System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & CStr(State))
        End If

        Me.KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " starting" & "   LocalFileName=" & LocalFileName & vbCrLf
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim Response As String = ""

        InternalState = 1
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        Dim HashBytes() As Byte
        Dim AccumulatorHashBytes As Byte() = New Byte() {}
        Dim FileSize As Long
        Dim RangeBegin As Long
        Dim RangeEnd As Long
        ' This counts parts from 1 and, after the loop, holds the part count used in the suffix.
        Dim PartNumber As Integer
        ' Get the file length. A file that can't be read gives 1007, no part and an empty result.
        Try
            FileSize = MyFileSystemCaller.FileInfoLength(LocalFileName)
        Catch ex As Exception
            InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file" & "   Message=" & ex.Message & vbCrLf
            InternalErrorNumber = 1007
            InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
        End Try
        RangeBegin = 0
        RangeEnd = -1
        PartNumber = 0

        ' Get the MD5 of each part
        Dim MyMD5 As MD5CryptoServiceProvider
        MyMD5 = New MD5CryptoServiceProvider
        Dim MyHashAlgorithm As HashAlgorithm

        ' The loop stops once RangeEnd reaches the last byte, FileSize - 1. For an empty file no
        ' part is read, and the result is the MD5 of empty input followed by "-0".
        ' MultipartPartSizeBytes must be positive: with 0, RangeEnd stays -1 and the condition
        ' never turns false.
        While RangeEnd < FileSize - 1
            PartNumber = PartNumber + 1
            ' Part n covers bytes size*(n-1) through size*n-1, inclusive. For a 12582912-byte file
            ' with 5242880-byte parts, the parts are 0-5242879, 5242880-10485759 and
            ' 10485760-12582911, the last clipped below.
            RangeBegin = MultipartPartSizeBytes * PartNumber - MultipartPartSizeBytes
            RangeEnd = MultipartPartSizeBytes * PartNumber - 1
            If RangeEnd >= FileSize Then
                RangeEnd = FileSize - 1
            End If

            ' Read this 'part'
            MyHashAlgorithm = MD5.Create()
            ' The helper opens and closes the file for every part. It sets BytesTotal to the size
            ' of the current part but keeps adding to BytesProcessed, so across parts
            ' BytesProcessed can exceed BytesTotal. A failing part sets ErrorNumber and returns an
            ' empty array, which ends the loop.
            HashBytes = CalculateHashFromFileFunction(LocalFileName, RangeBegin, RangeEnd, MyHashAlgorithm)
            If InternalErrorNumber <> 0 Then Exit While

            ' concatenate the hashes
            AccumulatorHashBytes = CombineByteArray(AccumulatorHashBytes, HashBytes)

        End While

        ' complete the hash accumulation 
        HashBytes = MyMD5.ComputeHash(AccumulatorHashBytes)

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As StringBuilder = New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Byte
        For Each i In HashBytes
            sBuilder.Append(i.ToString("x2"))
        Next

        ' Return the hexadecimal string.
        Response = sBuilder.ToString()

        ' The suffix is the number of parts read, for example "-3" for the file above.
        Response = Response & "-" & PartNumber.ToString()
        ' A part that failed or was aborted leaves ErrorNumber set, and the result is empty.
        If InternalErrorNumber <> 0 Then Response = ""

        InternalState = 0
        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & CStr(InternalState) & vbCrLf
        RaiseEvent StateChangedEvent()

        InternalLogData = InternalLogData & Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " complete" & "   Response=" & Response & vbCrLf

        Return (Response)

    End Function

    ''' <summary>
    ''' When first is empty, second itself is returned, not a copy.
    ''' </summary>
    Private Function CombineByteArray(ByVal first As Byte(), ByVal second As Byte()) As Byte()

        If first.Length = 0 Then
            Return second
        End If

        Dim returnValue(first.Length + second.Length - 1) As Byte
        Buffer.BlockCopy(first, 0, returnValue, 0, first.Length)
        Buffer.BlockCopy(second, 0, returnValue, first.Length, second.Length)
        Return returnValue

    End Function

    '=========================================================================
    '=========================End Calculate MultiPart Hash====================
    '=========================================================================

End Class
End Namespace
