Imports System.Security
Imports System.Security.Permissions
Imports System.IO


Namespace S3
Public Class EncryptDecrypt
    ''' <summary>
    ''' Neither event carries arguments, so handlers read State, BytesProcessed and BytesTotal from
    ''' the instance when the event fires.
    ''' </summary>
    Public Event StateChangedEvent() ' States 0=idle,1=busy
    Public Event ProgressChangedEvent()
    ''' <summary>
    ''' Set True at the start of each public operation and cleared by Abort. Only the file loop in
    ''' EncryptDecryptTripleDESFromFile reads it, before each chunk, so the string methods run to
    ''' completion regardless.
    ''' </summary>
    Private KeepGoing As Boolean

    ''' <summary>
    ''' Guard for every public operation: each one throws if this is not 0, so one instance runs one
    ''' operation at a time. It is set to 1 and back to 0 around the work.
    ''' </summary>
    Private InternalState As Integer = 0
    Public ReadOnly Property State() As Integer
        Get
            Return InternalState
        End Get
    End Property
    Private InternalBytesProcessed As Long = 0
    Public ReadOnly Property BytesProcessed() As Long
        Get
            Return InternalBytesProcessed
        End Get
    End Property
    Private InternalBytesTotal As Long = 0
    Public ReadOnly Property BytesTotal() As Long
        Get
            Return InternalBytesTotal
        End Get
    End Property
    ''' <summary>
    ''' Codes set in this class are 1007 when a file cannot be opened, 1008 after an abort, 1151 for
    ''' an encryption failure and 1161 for a decryption failure. It is 0 after a run with no error.
    ''' </summary>
    Private InternalErrorNumber As Integer = 0
    Public ReadOnly Property ErrorNumber() As Integer
        Get
            Return InternalErrorNumber
        End Get
    End Property
    Private InternalErrorDescription As String = ""
    Public ReadOnly Property ErrorDescription() As String
        Get
            Return InternalErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' Each public operation restarts this log from empty, so it describes only the most recent
    ''' run. The key and clear text are masked, but the initialization vector is written in full.
    ''' </summary>
    Private InternalLogData As String = ""
    Public ReadOnly Property LogData() As String
        Get
            Return InternalLogData
        End Get
    End Property

    Private InternalAllowWin32 As Boolean = True
    Public Property AllowWin32() As Boolean
        Get
            Return InternalAllowWin32
        End Get
        Set(ByVal Value As Boolean)
            InternalAllowWin32 = Value
            ' This class passes the flag only to the FileSystemCaller constructor, so a fresh
            ' caller is built on every change.
            MyFileSystemCaller = New FileSystemCaller(InternalAllowWin32)
        End Set
    End Property

    ''' <summary>
    ''' Fields initialize in declaration order, so InternalAllowWin32 already holds True when this
    ''' first caller is built.
    ''' </summary>
    Private MyFileSystemCaller As FileSystemCaller = New FileSystemCaller(InternalAllowWin32)

    Public ReadOnly Property Version() As String
        Get
            Dim MyAssemblyName As System.Reflection.AssemblyName
            MyAssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName()
            Return MyAssemblyName.Version.Major & "." & MyAssemblyName.Version.Minor & "." & MyAssemblyName.Version.Build
        End Get
    End Property
    ''' <summary>
    ''' Generates a random TripleDES initialization vector of 8 bytes and returns it as 12 Base64
    ''' characters, the form the encrypt and decrypt methods decode.
    ''' </summary>
    Public Function CreateInitializationVector() As String

        Dim MySymmetricAlgorithm As System.Security.Cryptography.SymmetricAlgorithm
        MySymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create("TripleDES")
        MySymmetricAlgorithm.GenerateIV()

        Return Convert.ToBase64String(MySymmetricAlgorithm.IV)
    End Function
    ''' <summary>
    ''' Generates a random TripleDES key, 24 bytes at the default key size, and returns it as 32
    ''' Base64 characters. The same key and initialization vector must be passed to the matching
    ''' decrypt call.
    ''' </summary>
    Public Function CreateSecretKey() As String

        Dim MySymmetricAlgorithm As System.Security.Cryptography.SymmetricAlgorithm
        MySymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create("TripleDES")
        MySymmetricAlgorithm.GenerateKey()

        Return Convert.ToBase64String(MySymmetricAlgorithm.Key())
    End Function

    <SecurityCritical()> _
    Public Function EncryptTripleDESFromFile(ByVal SourceFileName As String, ByVal DestinationFileName As String, ByVal SecretKey As String, ByVal InitializationVector As String) As Boolean
        ' Throws instead of returning False because the running operation's progress, error fields
        ' and log must not be reset underneath it.
        If InternalState <> 0 Then Throw New System.Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)

        ' Counters, error fields and log are cleared before the work starts, so after the call
        ' they describe only this run.
        KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " starting   SourceFileName=" & SourceFileName & "   DestinationFileName=" & DestinationFileName & "   SecretKey=********" & "   InitializationVector=" & InitializationVector & vbCrLf
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        ' The shared worker handles the state change, streaming and cleanup. True means the whole
        ' source was processed and the final block written.
        Dim DoneAnswer As Boolean = EncryptDecryptTripleDESFromFile(SourceFileName, DestinationFileName, SecretKey, InitializationVector, True)

        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " complete   Response=" & DoneAnswer & vbCrLf


        Return DoneAnswer
    End Function
    <SecurityCritical()> _
    Public Function DecryptTripleDESFromFile(ByVal SourceFileName As String, ByVal DestinationFileName As String, ByVal SecretKey As String, ByVal InitializationVector As String) As Boolean
        If InternalState <> 0 Then Throw New System.Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)

        KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " starting   SourceFileName=" & SourceFileName & "   DestinationFileName=" & DestinationFileName & "   SecretKey=********" & "   InitializationVector=" & InitializationVector & vbCrLf
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        ' Same guard, reset and logging as the encrypt entry point; only the direction flag passed
        ' to the worker differs.
        Dim DoneAnswer As Boolean = EncryptDecryptTripleDESFromFile(SourceFileName, DestinationFileName, SecretKey, InitializationVector, False)

        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " complete   Response=" & DoneAnswer & vbCrLf

        Return DoneAnswer
    End Function

    ''' <summary>
    ''' Streams the source through a TripleDES CryptoStream into a new destination file in chunks,
    ''' raising progress and honouring Abort between chunks. On failure it records an error code and
    ''' returns False. Every early exit jumps to CleanUp, so the streams are closed and State
    ''' returns to 0.
    ''' </summary>
    <SecurityCritical()> _
    Private Function EncryptDecryptTripleDESFromFile(ByVal SourceFileName As String, ByVal DestinationFileName As String, ByVal SecretKey As String, ByVal InitializationVector As String, ByVal ShouldEncrypt As Boolean) As Boolean
        Dim Done As Boolean = True

        ' State becomes 1 before any file is touched, so a second call on this instance throws
        ' instead of interleaving.
        InternalState = 1
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()


        'Set the file stream for the reading and writing of the file
        Dim SourceFileStream As FileStream = Nothing
        Dim DestinationFileStream As FileStream = Nothing
        Dim MyCryptoStream As System.Security.Cryptography.CryptoStream = Nothing
        Try
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the file   SourceFileName=" & SourceFileName & vbCrLf
            SourceFileStream = MyFileSystemCaller.FileOpenRead(SourceFileName)
        Catch ex As Exception
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file   Message=" & ex.Message & vbCrLf
            InternalErrorNumber = 1007
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            Done = False
            GoTo CleanUp
        End Try
        Try
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the file   DestinationFileName=" & DestinationFileName & vbCrLf
            ' FileMode.CreateNew fails if the destination already exists, giving error 1007
            ' instead of overwriting the file.
            DestinationFileStream = MyFileSystemCaller.FileOpen(DestinationFileName, FileMode.CreateNew, FileAccess.Write, FileShare.Write)
        Catch ex As Exception
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file   Message=" & ex.Message & vbCrLf
            InternalErrorNumber = 1007
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            Done = False
            GoTo CleanUp
        End Try

        ' New Byte(262143) declares an upper bound, so the buffer holds 262144 bytes.
        Dim BytesBuffer() As Byte = New Byte(262143) {} ' 256 k
        Dim BytesCountTotal As Long = 0
        ' The source length alone decides when the loop stops. The output length differs:
        ' encryption pads to a multiple of 8 bytes, so a 1,000,000-byte file encrypts to 1,000,008
        ' bytes, and decryption strips that padding again.
        Dim BytesTotal As Long = SourceFileStream.Length


        Try
        'Create the symmetric algorithm with key and init vector
        Dim MySymmetricAlgorithm As System.Security.Cryptography.SymmetricAlgorithm
        MySymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create("TripleDES")
        ' A key or vector that is not valid Base64, or has the wrong size for TripleDES, throws
        ' here and is reported as 1151 or 1161.
        MySymmetricAlgorithm.Key = Convert.FromBase64String(SecretKey)
        MySymmetricAlgorithm.IV = Convert.FromBase64String(InitializationVector)


        'Create the transform type - encrypt/decrypt
        Dim MyICryptoTransform As System.Security.Cryptography.ICryptoTransform
        MyICryptoTransform = MySymmetricAlgorithm.CreateEncryptor()
        InternalBytesTotal = BytesTotal
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   BytesTotal=" & InternalBytesTotal & vbCrLf

        'Create the crypto stream
        If ShouldEncrypt = True Then
            ' In write mode the transform runs on the data pushed into the stream, and the result
            ' is written to DestinationFileStream.
            MyCryptoStream = New System.Security.Cryptography.CryptoStream(DestinationFileStream, MyICryptoTransform, System.Security.Cryptography.CryptoStreamMode.Write)
        Else
            MyCryptoStream = New System.Security.Cryptography.CryptoStream(DestinationFileStream, MySymmetricAlgorithm.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Write)
        End If


        ' Progress lines are buffered here and appended to LogData only when the loop ends or is
        ' aborted, so the log does not grow with every chunk.
        Dim LogDataAL As New ArrayList
        Do While BytesCountTotal < BytesTotal
            ' Abort is noticed only between chunks. The partly written destination is closed and
            ' deleted so no truncated output is left behind.
            If KeepGoing = False Then
                If IsNothing(DestinationFileStream) = False Then DestinationFileStream.Close()
                If MyFileSystemCaller.FileExists(DestinationFileName) = True Then MyFileSystemCaller.FileDelete(DestinationFileName)

                For Each LogItem In LogDataAL
                    InternalLogData &= LogItem & vbCrLf
                Next LogItem

                Done = False
                InternalErrorNumber = 1008
                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
                GoTo CleanUp
            End If
            ' Each read asks for at most 262143 bytes, so a 1,000,000-byte file needs at least
            ' four passes. The loop ends once the running total reaches the length taken when the
            ' file was opened.
            Dim BytesCountThisTime As Integer = SourceFileStream.Read(BytesBuffer, 0, 262143)
            MyCryptoStream.Write(BytesBuffer, 0, BytesCountThisTime)

            BytesCountTotal += BytesCountThisTime
            InternalBytesProcessed = BytesCountTotal
            RaiseEvent ProgressChangedEvent()
            LogDataAL.Add(Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BytesProcessed=" & InternalBytesProcessed)
            ' Keeps the list at 31 entries. At the 31st event, index 10 is replaced by a marker,
            ' leaving events 1 to 10, the marker, then events 12 to 31. Each later event removes
            ' the oldest entry after the marker, so after event 40 the tail holds events 21 to 40.
            If LogDataAL.Count = 31 Then
                LogDataAL.Item(10) = "... The log data was truncated.  Only the first 10 and last 20 events were logged.  Monitor the ProgressChangedEvent for all values."
            ElseIf LogDataAL.Count > 31 Then
                LogDataAL.RemoveAt(11)
            End If
        Loop
        For Each LogItem In LogDataAL
            InternalLogData &= LogItem & vbCrLf
        Next LogItem
        'The last block is written here, so a bad key or padding is reported and not lost in the clean up
        MyCryptoStream.FlushFinalBlock()
        Catch ex As Exception
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error during " & If(ShouldEncrypt, "encryption", "decryption") & "   Message=" & ex.Message & vbCrLf
            ' Any failure in this block is reported by direction, including a bad key or padding
            ' found when the final block is written. Unlike the abort path, this path leaves the
            ' partly written destination file in place.
            InternalErrorNumber = If(ShouldEncrypt, 1151, 1161)
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            Done = False
        End Try

' Every GoTo and the normal path meet here. Each Close has its own Try because any of the streams
' may still be Nothing after an open failure, and one failing close must not skip the others.
CleanUp:
        'file stream clean up
        Try
            MyCryptoStream.Close()
        Catch ex As Exception
        End Try
        Try
            SourceFileStream.Close()
        Catch ex As Exception
        End Try
        'destination stream clean up
        Try
            DestinationFileStream.Close()
        Catch ex As Exception
        End Try


        ' State is reset only after the streams are closed, so a handler reacting to this event
        ' can start a new operation on the same instance.
        InternalState = 0
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()


        Return Done
    End Function

    ''' <summary>
    ''' Only clears the flag. The file loop acts on it before its next chunk, while the string
    ''' methods never read it.
    ''' </summary>
    Public Sub Abort()
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting the request" & vbCrLf
        KeepGoing = False
    End Sub


    ''' <summary>
    ''' Encrypts the UTF-8 bytes of ClearString and returns Base64, or an empty string with
    ''' ErrorNumber 1151 on failure. For example, "abc" is 3 bytes, padded to one 8-byte block,
    ''' giving 12 Base64 characters.
    ''' </summary>
    Public Function EncryptTripleDESFromString(ByVal ClearString As String, ByVal SecretKey As String, ByVal InitializationVector As String) As String
        If InternalState <> 0 Then Throw New System.Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)

        KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " starting   ClearString=********" & "   SecretKey=********" & "   InitializationVector=" & InitializationVector & vbCrLf
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim ReturnString As String = ""

        InternalState = 1
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()


        ' Len counts characters, not UTF-8 bytes: "é" gives 1 here though it encodes to 2 bytes.
        ' Len returns 0 for Nothing, and the later GetBytes call throws for Nothing, which is
        ' reported as 1151.
        InternalBytesTotal = Len(ClearString)
        Try
            'Create the symmetric algorithm with key and init vector
            Dim MySymmetricAlgorithm As System.Security.Cryptography.SymmetricAlgorithm
            MySymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create("TripleDES")
            MySymmetricAlgorithm.Key = Convert.FromBase64String(SecretKey)
            MySymmetricAlgorithm.IV = Convert.FromBase64String(InitializationVector)

            Dim InputBytesBuffer() As Byte = System.Text.Encoding.UTF8.GetBytes(ClearString)

            Dim OutputMemoryStream As New System.IO.MemoryStream
            Dim MyICryptoTransform As System.Security.Cryptography.ICryptoTransform
            MyICryptoTransform = MySymmetricAlgorithm.CreateEncryptor()

            'Create the crypto stream
            Dim MyCryptoStream As System.Security.Cryptography.CryptoStream
            MyCryptoStream = New System.Security.Cryptography.CryptoStream(OutputMemoryStream, MyICryptoTransform, System.Security.Cryptography.CryptoStreamMode.Write)

            MyCryptoStream.Write(InputBytesBuffer, 0, InputBytesBuffer.Length)
            ' FlushFinalBlock writes the padded last block into the MemoryStream before ToArray
            ' reads it; without it the result would lack its final block.
            MyCryptoStream.FlushFinalBlock()
            ReturnString = Convert.ToBase64String(OutputMemoryStream.ToArray())

            InternalBytesProcessed = Len(ClearString)
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BytesProcessed=" & InternalBytesProcessed
            RaiseEvent ProgressChangedEvent()
        Catch ex As Exception
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error during encryption   Message=" & ex.Message & vbCrLf
            InternalErrorNumber = 1151
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            ReturnString = ""
        End Try


        InternalState = 0
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()


        ' The Base64 result is logged in full, whereas the decrypt method masks its clear-text
        ' result.
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " complete   Response=" & ReturnString & vbCrLf
        Return ReturnString
    End Function
    ''' <summary>
    ''' Reverses EncryptTripleDESFromString: Base64 decode, TripleDES decrypt, then UTF-8 decode. An
    ''' empty result alone is ambiguous, because encrypting "" yields one padding block that
    ''' decrypts back to "", so callers must check ErrorNumber, which is 1161 on failure.
    ''' </summary>
    Public Function DecryptTripleDESFromString(ByVal EncryptedString As String, ByVal SecretKey As String, ByVal InitializationVector As String) As String
        If InternalState <> 0 Then Throw New System.Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)

        KeepGoing = True
        InternalBytesProcessed = 0
        InternalBytesTotal = 0
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " starting   EncryptedString=" & EncryptedString & "   SecretKey=********" & "   InitializationVector=" & InitializationVector & vbCrLf
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

        Dim ReturnString As String = ""

        InternalState = 1
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()


        InternalBytesTotal = Len(EncryptedString)
        Try
            'Create the symmetric algorithm with key and init vector
            Dim MySymmetricAlgorithm As System.Security.Cryptography.SymmetricAlgorithm
            MySymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create("TripleDES")
            MySymmetricAlgorithm.Key = Convert.FromBase64String(SecretKey)
            MySymmetricAlgorithm.IV = Convert.FromBase64String(InitializationVector)



            Dim InputMemoryStream As New System.IO.MemoryStream
            InputMemoryStream.Write(Convert.FromBase64String(EncryptedString), 0, Convert.FromBase64String(EncryptedString).Length)
            ' The ciphertext is decoded into a MemoryStream and rewound so the read-mode
            ' CryptoStream starts at its first byte.
            InputMemoryStream.Position = 0


            ' In read mode, decryption happens as bytes are pulled. The final read strips the
            ' padding and throws on a wrong key or bad padding, which lands in the Catch.
            Dim InputCryptoStream As New System.Security.Cryptography.CryptoStream(InputMemoryStream, MySymmetricAlgorithm.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Read)
            Dim OutputMemoryStream As New System.IO.MemoryStream
            Dim BytesBuffer() As Byte = New Byte(2048) {} ' 2 k
            Dim BytesCountThisTime As Integer = InputCryptoStream.Read(BytesBuffer, 0, BytesBuffer.Length)
            ' Read returns 0 only at the end of the decrypted data, so chunks of up to 2049 bytes
            ' are copied until then.
            Do While BytesCountThisTime > 0
                OutputMemoryStream.Write(BytesBuffer, 0, BytesCountThisTime)
                BytesCountThisTime = InputCryptoStream.Read(BytesBuffer, 0, BytesBuffer.Length)
            Loop
            ReturnString = System.Text.Encoding.UTF8.GetString(OutputMemoryStream.ToArray)


            ' Progress is reported as the Base64 length of the input, not the number of decrypted
            ' bytes.
            InternalBytesProcessed = Len(EncryptedString)
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BytesProcessed=" & InternalBytesProcessed
            RaiseEvent ProgressChangedEvent()
        Catch ex As Exception
            InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error during decryption   Message=" & ex.Message & vbCrLf
            InternalErrorNumber = 1161
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            ReturnString = ""
        End Try


        InternalState = 0
        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
        RaiseEvent StateChangedEvent()


        InternalLogData &= Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " complete   Response=********" & vbCrLf
        Return ReturnString

    End Function

End Class ' EncryptDecrypt
End Namespace
