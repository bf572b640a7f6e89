Imports Xunit
Imports SydaRex.S3

Public Class HelperTests
    Const Id As String = "AKIAIOSFODNN7EXAMPLE"
    Const Secret As String = "wJalrXUtnFEMI/K7MDENG/bPxRfiCYEXAMPLEKEY"
    Private ReadOnly Expires As New Date(2007, 3, 29, 3, 40, 20, DateTimeKind.Utc)

    <Fact>
    Public Sub BuildExpiresURLSignsALinkThatExpires()
        Assert.Equal("http://johnsmith.s3.amazonaws.com/photos%2Fpuppy.jpg?AWSAccessKeyId=AKIAIOSFODNN7EXAMPLE&Expires=1175139620&Signature=yO5h94%2FL8DB8ry6soTays4woZSw%3D",
                     New Helper().BuildExpiresURL(False, "s3.amazonaws.com", "johnsmith", "photos/puppy.jpg", "", Expires, Id, Secret))
    End Sub

    <Fact>
    Public Sub BuildExpiresURLPutsAPathStyleBucketInThePathAndSignsXAmzParametersAsHeaderLines()
        Dim Link As String = New Helper().BuildExpiresURL(True, "s3.amazonaws.com", "My_Bucket", "a.txt", "?x-amz-security-token=abc&versionId=7", Expires, Id, Secret)
        Dim StringToSign As String = "GET" & vbLf & vbLf & vbLf & "1175139620" & vbLf & "x-amz-security-token:abc" & vbLf & "/My_Bucket/a.txt?versionId=7"
        Dim Signature As String = Convert.ToBase64String(New Security.Cryptography.HMACSHA1(Text.Encoding.UTF8.GetBytes(Secret)).ComputeHash(Text.Encoding.UTF8.GetBytes(StringToSign)))
        Assert.Equal("https://s3.amazonaws.com/My_Bucket/a.txt?AWSAccessKeyId=" & Id & "&Expires=1175139620&Signature=" & Uri.EscapeDataString(Signature) & "&x-amz-security-token=abc&versionId=7", Link)
    End Sub

    <Fact>
    Public Sub ETagAndMD5ConvertIntoEachOther()
        Dim MyHash As New CalculateHash
        Dim ETag As String = MyHash.CalculateETagFromString("héllo")
        Dim MD5 As String = MyHash.CalculateMD5FromString("héllo")
        Dim MyHelper As New Helper
        Assert.Equal(MD5, MyHelper.ConvertETagToMD5(ETag))
        Assert.Equal(ETag, MyHelper.ConvertMD5ToETag(MD5))
    End Sub

    <Fact>
    Public Sub DatesFormatAsRFC1123AndISO8601()
        Dim MyHelper As New Helper
        Dim MyDate As New Date(2007, 3, 27, 19, 36, 42, 5, DateTimeKind.Utc)
        Assert.Equal("Tue, 27 Mar 2007 19:36:42 GMT", MyHelper.FormatDateRFC1123(MyDate))
        Assert.Equal("2007-03-27T19:36:42.005Z", MyHelper.FormatDateISO8601(MyDate))
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
            Assert.Equal("2007-03-27T19:36:42.005Z", MyHelper.FormatDateISO8601(MyDate))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub Base64RoundTripsNonASCIIText()
        Dim MyHelper As New Helper
        Assert.Equal("w6k=", MyHelper.StringToBase64("é"))
        Assert.Equal("Grüße, 東京", MyHelper.Base64ToString(MyHelper.StringToBase64("Grüße, 東京")))
    End Sub

    <Fact>
    Public Sub ContentTypesAreFoundWithoutRegardToCase()
        Dim ContentTypes = New Helper().GetContentTypesDictionary()
        Assert.Equal("image/jpeg", ContentTypes(".JPG"))
        Assert.Equal("image/jpeg", ContentTypes(".jpg"))
        Assert.Equal("video/x-ivf", ContentTypes(".ivf"))
    End Sub

    <Fact>
    Public Sub DisplayTypesFallBackWhereTheRegistryHasNoEntry()
        Dim MyHelper As New Helper
        Assert.Equal("PDF File", MyHelper.GetDisplayTypeForFile(".pdf"))
        Assert.Equal("File", MyHelper.GetDisplayTypeForFile(""))
        Assert.Equal("File Folder", MyHelper.GetDisplayTypeForFolder())
    End Sub
End Class
