Imports System.IO
Imports Xunit
Imports SydaRex.S3

Public Class DownloadTests
    Private Shared ReadOnly Content As String = PatternText(150000)
    Private Shared ReadOnly BucketName As String = NewBucketWithObject()

    Private Shared Function NewBucketWithObject() As String
        Dim Name As String = NewBucket()
        PutObject(Name, "object.bin", Content)
        Return Name
    End Function

    Private Shared Function NewDownload() As Download
        Dim MyDownload As New Download
        MyDownload.Proxy = Proxy()
        Return MyDownload
    End Function

    Private Shared Function Fetch(ByVal MyDownload As Download, ByVal LocalFileName As String, Optional ByVal Range As String = "", Optional ByVal AppendToFile As Boolean = False, Optional ByVal KeyName As String = "object.bin") As Boolean
        Dim URL As String = ObjectURL(BucketName, KeyName)
        Dim Extra As New Dictionary(Of String, String)
        If Range <> "" Then Extra.Add("Range", Range)
        Return MyDownload.DownloadFile(URL, "GET", SignedHeaders(URL, "GET", Extra), LocalFileName, AppendToFile)
    End Function

    Private Shared Function Text(ByVal LocalFileName As String) As String
        Return File.ReadAllText(LocalFileName)
    End Function

    <Fact>
    Public Sub AWholeObjectLandsByteForByte()
        Dim LocalFileName As String = NewName()
        Dim MyDownload As Download = NewDownload()
        Assert.True(Fetch(MyDownload, LocalFileName), MyDownload.ErrorDescription)
        Assert.Equal(Content, Text(LocalFileName))
        Assert.Equal(150000, MyDownload.BytesTransfered)
    End Sub

    <Fact>
    Public Sub RangesGiveTheirBytesAndAppendRebuildsTheObject()
        Dim LocalFileName As String = NewName()
        Dim MyDownload As Download = NewDownload()
        Assert.True(Fetch(MyDownload, LocalFileName, "bytes=2-5"), MyDownload.ErrorDescription)
        Assert.Equal(Content.Substring(2, 4), Text(LocalFileName))
        Assert.True(Fetch(MyDownload, LocalFileName, "bytes=0-9"), MyDownload.ErrorDescription)
        Assert.True(Fetch(MyDownload, LocalFileName, "bytes=10-", True), MyDownload.ErrorDescription)
        Assert.Equal(Content, Text(LocalFileName))
    End Sub

    <Fact>
    Public Sub ARangeOtherThanBytesGivesFalseAnd1111()
        Dim MyDownload As Download = NewDownload()
        Assert.False(Fetch(MyDownload, NewName(), "items=0-9"))
        Assert.Equal(1111, MyDownload.ErrorNumber)
        Assert.False(Fetch(MyDownload, NewName(), "bytes=0-5,7"))
        Assert.Equal(1111, MyDownload.ErrorNumber)
        Dim URL As String = ObjectURL(BucketName, "object.bin")
        Assert.False(MyDownload.DownloadFileToStream(URL, "GET", New Dictionary(Of String, String) From {{"Range", "bytes=0-5,7"}}, Nothing))
        Assert.Equal(1111, MyDownload.ErrorNumber)
    End Sub

    <Fact>
    Public Sub AChunkedBodyWithoutContentLengthIsReadToItsEnd()
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Server As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Using Client As Net.Sockets.TcpClient = Listener.AcceptTcpClient(), Stream As Net.Sockets.NetworkStream = Client.GetStream()
                    Stream.Read(New Byte(65535) {}, 0, 65536)
                    Dim Reply() As Byte = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "5" & vbCrLf & "Hello" & vbCrLf & "7" & vbCrLf & ", world" & vbCrLf & "0" & vbCrLf & vbCrLf)
                    Stream.Write(Reply, 0, Reply.Length)
                End Using
            End Sub)
        Dim LocalFileName As String = NewName()
        Dim MyDownload As New Download
        Assert.True(MyDownload.DownloadFile("http://127.0.0.1:" & CType(Listener.LocalEndpoint, Net.IPEndPoint).Port & "/", "GET", Nothing, LocalFileName, False), MyDownload.ErrorDescription)
        Assert.Equal("Hello, world", Text(LocalFileName))
        Server.Wait()
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub AMissingKeyGivesFalse1003AndLeavesTheLocalFileUntouched()
        Dim LocalFileName As String = NewFile(New Byte() {65, 66, 67})
        Dim MyDownload As Download = NewDownload()
        Assert.False(Fetch(MyDownload, LocalFileName, KeyName:="missing.bin"))
        Assert.Equal(1003, MyDownload.ErrorNumber)
        Assert.Contains("<Code>NoSuchKey</Code>", MyDownload.ResponseString)
        Assert.Equal("ABC", Text(LocalFileName))
    End Sub

    <Fact>
    Public Sub AbortFromProgressChangedGivesFalse()
        Dim MyDownload As Download = NewDownload()
        AddHandler MyDownload.ProgressChangedEvent, Sub() MyDownload.Abort()
        Assert.False(Fetch(MyDownload, NewName()))
        Assert.True(MyDownload.BytesTransfered < 150000)
    End Sub

    <Fact>
    Public Sub LimitKBpsSpeedSlowsTheDownload()
        Dim MyDownload As Download = NewDownload()
        MyDownload.LimitKBpsSpeed = 50
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Assert.True(Fetch(MyDownload, NewName(), "bytes=0-102399"), MyDownload.ErrorDescription)
        Assert.True(Watch.Elapsed.TotalSeconds >= 1, "took " & Watch.Elapsed.TotalSeconds & " s")
    End Sub

    <Fact>
    Public Sub DownloadFileToStreamHandsBackTheObjectsBytes()
        Dim URL As String = ObjectURL(BucketName, "object.bin")
        Dim ResponseStream As Stream = Nothing
        Dim MyDownload As Download = NewDownload()
        Assert.True(MyDownload.DownloadFileToStream(URL, "GET", SignedHeaders(URL, "GET"), ResponseStream), MyDownload.ErrorDescription)
        Using Reader As New StreamReader(ResponseStream)
            Assert.Equal(Content, Reader.ReadToEnd())
        End Using
        Dim MyEstimate As New DownloadEstimate With {.Proxy = Proxy()}
        Assert.True(MyEstimate.DownloadFileToStream(URL, "GET", SignedHeaders(URL, "GET"), ResponseStream), MyEstimate.ErrorDescription)
        ResponseStream.Close()
    End Sub

    <Fact>
    Public Sub DownloadEstimateReportsProgressOfAThrottledDownload()
        Dim MyDownload As New DownloadEstimate
        MyDownload.Proxy = Proxy()
        MyDownload.LimitKBpsSpeed = 50
        MyDownload.ProgressUpdateMilliseconds = 100
        Dim Updates As Integer = 0
        AddHandler MyDownload.ProgressUpdateEvent, Sub() Threading.Interlocked.Increment(Updates)
        Dim URL As String = ObjectURL(BucketName, "object.bin")
        Assert.True(MyDownload.DownloadFile(URL, "GET", SignedHeaders(URL, "GET", New Dictionary(Of String, String) From {{"Range", "bytes=0-102399"}}), NewName(), False), MyDownload.ErrorDescription)
        Assert.True(Updates > 0)
        Assert.True(MyDownload.SecondsElapsed > 0)
        Assert.True(MyDownload.CurrentKBpsSpeed > 0)
    End Sub

    <Fact>
    Public Sub DownloadEstimateAbortsWhenProgressStalls()
        Dim MyDownload As New DownloadEstimate
        MyDownload.Proxy = Proxy()
        MyDownload.LimitKBpsSpeed = 1
        MyDownload.AbortIfNoProgressChangedSeconds = 1
        Dim URL As String = ObjectURL(BucketName, "object.bin")
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Assert.False(MyDownload.DownloadFile(URL, "GET", SignedHeaders(URL, "GET"), NewName(), False))
        Assert.True(Watch.Elapsed.TotalSeconds < 10, "took " & Watch.Elapsed.TotalSeconds & " s")
    End Sub

    <Fact>
    Public Sub IgnoreSSLCertificateErrorsAcceptsTheSelfSignedStandIn()
        Dim URL As String = "https://localhost:" & HttpsPort & "/"
        Dim MyREST As New REST, MyDownload As New Download
        Dim PlainRequestFails = Sub() Assert.Throws(Of Net.WebException)(Sub() Net.WebRequest.Create(URL).GetResponse())
        Assert.False(MyREST.MakeRequest(URL, "GET", SignedHeaders(URL, "GET")))
        Assert.Equal(1003, MyREST.ErrorNumber)
        Assert.False(MyDownload.DownloadFile(URL, "GET", SignedHeaders(URL, "GET"), NewName(), False))
        Assert.Equal(1003, MyDownload.ErrorNumber)
        MyREST.IgnoreSSLCertificateErrors = True
        MyDownload.IgnoreSSLCertificateErrors = True
        Assert.True(MyREST.MakeRequest(URL, "GET", SignedHeaders(URL, "GET")), MyREST.ErrorDescription)
        Assert.Contains("ListAllMyBucketsResult", MyREST.ResponseString)
        PlainRequestFails()
        Assert.True(MyDownload.DownloadFile(URL, "GET", SignedHeaders(URL, "GET"), NewName(), False), MyDownload.ErrorDescription)
        PlainRequestFails()
    End Sub
End Class
