Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class RESTTests
    <Fact>
    Public Sub MakeRequestPutsGetsHeadsAndDeletesAnObject()
        Dim BucketName As String = NewBucket()
        Dim URL As String = ObjectURL(BucketName, "hello.txt")
        Dim MyREST As REST = NewREST()
        Assert.True(MyREST.MakeRequest(URL, "PUT", SignedHeaders(URL, "PUT"), "Hello, stand-in"), MyREST.ErrorDescription)
        Assert.True(MyREST.MakeRequest(URL, "GET", SignedHeaders(URL, "GET")), MyREST.ErrorDescription)
        Assert.Equal(200, MyREST.ResponseStatusCode)
        Assert.Equal("Hello, stand-in", MyREST.ResponseString)
        Assert.Equal("""" & New S3.CalculateHash().CalculateETagFromString("Hello, stand-in") & """", MyREST.ResponseHeaders("ETag"))
        Assert.True(MyREST.MakeRequest(URL, "HEAD", SignedHeaders(URL, "HEAD")), MyREST.ErrorDescription)
        Assert.Equal("15", MyREST.ResponseHeaders("Content-Length"))

        Dim ListURL As String = ObjectURL(BucketName, "")
        Assert.True(MyREST.MakeRequest(ListURL, "GET", SignedHeaders(ListURL, "GET")), MyREST.ErrorDescription)
        Assert.Contains("<Key>hello.txt</Key>", MyREST.ResponseString)
        Assert.Contains(vbLf & "  <Name>" & BucketName & "</Name>", MyREST.ResponseStringFormatted.Replace(vbCr, ""))

        Assert.True(MyREST.MakeRequest(URL, "DELETE", SignedHeaders(URL, "DELETE")), MyREST.ErrorDescription)
        Assert.Equal(204, MyREST.ResponseStatusCode)
        Assert.False(MyREST.MakeRequest(URL, "GET", SignedHeaders(URL, "GET")))
        Assert.Equal(404, MyREST.ResponseStatusCode)
    End Sub

    <Fact>
    Public Sub AMissingKeyGivesFalse1003AndTheErrorXML()
        Dim URL As String = ObjectURL(NewBucket(), "missing.txt")
        Dim MyREST As REST = NewREST()
        Assert.False(MyREST.MakeRequest(URL, "GET", SignedHeaders(URL, "GET")))
        Assert.Equal(1003, MyREST.ErrorNumber)
        Assert.StartsWith("Getting the response failed.", MyREST.ErrorDescription)
        Assert.Equal(404, MyREST.ResponseStatusCode)
        Assert.Contains("<Code>NoSuchKey</Code>", MyREST.ResponseString)
    End Sub

    <Fact>
    Public Sub HeaderErrorsStopTheRequestBeforeItIsSent()
        Dim URL As String = ObjectURL("sydarex-nothing", "x")
        Dim MyREST As REST = NewREST()
        Assert.False(MyREST.MakeRequest(URL, "PUT", New Dictionary(Of String, String) From {{"x-amz-meta-name", "Grüße"}}, "data"))
        Assert.Equal(1001, MyREST.ErrorNumber)
        Assert.Equal(0, MyREST.ResponseStatusCode)
        Assert.False(MyREST.MakeRequest(URL, "GET", New Dictionary(Of String, String) From {{"Range", "bytes=0-1"}}))
        Assert.Equal(1002, MyREST.ErrorNumber)
        Assert.Equal(0, MyREST.ResponseStatusCode)
    End Sub

    <Fact>
    Public Sub BuildExpiresURLGivesALinkThatGetsTheObject()
        Dim BucketName As String = NewBucket()
        PutObject(BucketName, "shared.txt", "shared content")
        Dim Link As String = New S3.Helper().BuildExpiresURL(False, "s3.amazonaws.com", BucketName, "shared.txt", "", Date.UtcNow.AddMinutes(5), Id, Secret)
        Dim MyREST As REST = NewREST()
        Assert.True(MyREST.MakeRequest(Link, "GET", Nothing), MyREST.ErrorDescription & MyREST.ResponseString)
        Assert.Equal("shared content", MyREST.ResponseString)
    End Sub
End Class
