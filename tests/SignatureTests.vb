Imports Xunit
Imports SydaRex.S3

Public Class SignatureTests
    Const Id As String = "AKIAIOSFODNN7EXAMPLE"
    Const Secret As String = "wJalrXUtnFEMI/K7MDENG/bPxRfiCYEXAMPLEKEY"

    Friend Shared Function Headers(ParamArray NamesAndValues() As String) As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Result.Add(NamesAndValues(i), NamesAndValues(i + 1))
        Next
        Return Result
    End Function

    <Fact>
    Public Sub S3SignatureVersion2SignsTheVirtualHostedBucketAndItsPartsAlike()
        Dim MyREST As New REST
        Dim StringThatWasSigned As String = ""
        Dim DateHeader = Headers("Date", "Tue, 27 Mar 2007 19:36:42 +0000")
        Assert.Equal("AWS " & Id & ":bWq2s1WEIj+Ydj0vQ697zp+IXMU=", MyREST.GetS3AuthorizationValue("http://johnsmith.s3.amazonaws.com/photos/puppy.jpg", "GET", DateHeader, Id, Secret, StringThatWasSigned))
        Assert.Equal("GET" & vbLf & vbLf & vbLf & "Tue, 27 Mar 2007 19:36:42 +0000" & vbLf & "/johnsmith/photos/puppy.jpg", StringThatWasSigned)
        Assert.Equal("AWS " & Id & ":MyyxeRY7whkBe+bq8fHCL/2kKUg=", MyREST.GetS3AuthorizationValue("http://johnsmith.s3.amazonaws.com/photos/puppy.jpg", "PUT", Headers("Content-Type", "image/jpeg", "Date", "Tue, 27 Mar 2007 21:15:45 +0000"), Id, Secret))

        Dim MyDownload As New Download
        Dim ByParts As String = "AWS " & Id & ":BpqpegcyCuR4j9ZIpf2kPDYBhNI="
        Assert.Equal(ByParts, MyDownload.GetS3AuthorizationValueByParts("johnsmith", "photos/puppy.jpg", "", "GET", DateHeader, Id, Secret))
        Assert.Equal(ByParts, MyREST.GetS3AuthorizationValueByParts("johnsmith", "photos/puppy.jpg", "", "GET", DateHeader, Id, Secret))
        Dim RequestURL As String = MyDownload.BuildS3RequestURL(False, "s3.amazonaws.com", "johnsmith", "photos/puppy.jpg", "")
        Assert.Equal(ByParts, MyDownload.GetS3AuthorizationValue(RequestURL, "GET", DateHeader, Id, Secret))
    End Sub

    <Fact>
    Public Sub S3SignatureVersion2KeepsOnlyValuelessSubResources()
        Dim MyREST As New REST
        Assert.Equal("AWS " & Id & ":htDYFYduRNen8P9ZfE/s9SuKy0U=", MyREST.GetS3AuthorizationValue("http://johnsmith.s3.amazonaws.com/?prefix=photos&max-keys=50&marker=puppy", "GET", Headers("Date", "Tue, 27 Mar 2007 19:42:41 +0000"), Id, Secret))
        Assert.Equal("AWS " & Id & ":c2WLPFtWHVgbEmeEG93a4cG37dM=", MyREST.GetS3AuthorizationValue("http://johnsmith.s3.amazonaws.com/?acl", "GET", Headers("Date", "Tue, 27 Mar 2007 19:44:46 +0000"), Id, Secret))
    End Sub

    <Fact>
    Public Sub S3SignatureVersion2OnPathStyleBlanksDateForXAmzDate()
        Dim StringThatWasSigned As String = ""
        Assert.Equal("AWS " & Id & ":R4dJ53KECjStyBO5iTBJZ4XVOaI=", New REST().GetS3AuthorizationValue("http://s3.amazonaws.com/johnsmith/photos/puppy.jpg", "DELETE", Headers("x-amz-date", "Tue, 27 Mar 2007 21:20:26 +0000"), Id, Secret, StringThatWasSigned))
        Assert.Equal("DELETE" & vbLf & vbLf & vbLf & vbLf & "x-amz-date:Tue, 27 Mar 2007 21:20:26 +0000" & vbLf & "/johnsmith/photos/puppy.jpg", StringThatWasSigned)
    End Sub

    <Fact>
    Public Sub S3SignatureVersion2OnACNAMESortsAndLowersTheAmzHeaders()
        Dim MyHeaders = Headers("Content-MD5", "4gJE4saaMU4BqNR0kLY+lw==", "Content-Type", "application/x-download", "Date", "Tue, 27 Mar 2007 21:06:08 +0000", "x-amz-acl", "public-read",
                                "X-Amz-Meta-ReviewedBy", "joe@johnsmith.net,jane@johnsmith.net", "X-Amz-Meta-FileChecksum", "0x02661779", "X-Amz-Meta-ChecksumAlgorithm", "crc32")
        Assert.Equal("AWS " & Id & ":ilyl83RwaSoYIEdixDQcA4OnAnc=", New REST().GetS3AuthorizationValue("http://static.johnsmith.net:8080/db-backup.dat.gz", "PUT", MyHeaders, Id, Secret))
    End Sub

    <Fact>
    Public Sub BuildS3RequestURLPutsValidBucketsInTheHostAndOthersInThePath()
        Assert.Equal("http://johnsmith.s3.amazonaws.com/photos%2Fpuppy.jpg", New REST().BuildS3RequestURL(False, "s3.amazonaws.com", "johnsmith", "photos/puppy.jpg", ""))
        Assert.Equal("http://s3.amazonaws.com/My_Bucket/a%20b.txt", New Download().BuildS3RequestURL(False, "s3.amazonaws.com", "My_Bucket", "a b.txt", ""))
        Assert.Equal("http://s3.amazonaws.com/192.168.5.4/k", New REST().BuildS3RequestURL(False, "s3.amazonaws.com", "192.168.5.4", "k", ""))
        Assert.Equal("http://s3.amazonaws.com/my..bucket/k", New REST().BuildS3RequestURL(False, "s3.amazonaws.com", "my..bucket", "k", ""))
        Assert.Equal("https://s3.amazonaws.com/", New REST().BuildS3RequestURL(True, "s3.amazonaws.com", "", "", ""))
    End Sub

    <Fact>
    Public Sub SignatureVersion4SignsTheGivenHeaders()
        Dim MyHeaders = Headers("content-type", "application/x-www-form-urlencoded; charset=utf-8", "host", "iam.amazonaws.com", "x-amz-date", "20150830T123600Z")
        Dim Expected As String = "AWS4-HMAC-SHA256 Credential=AKIDEXAMPLE/20150830/us-east-1/iam/aws4_request, SignedHeaders=content-type;host;x-amz-date, Signature=5d672d79c15b13162d9279b0855cfba6789a8edb4c82c400e06b5924a6f2b5d7"
        Dim CanonicalString As String = "", StringToSign As String = ""
        Assert.Equal(Expected, New REST().GetAWSSignatureVersion4Value(MyHeaders, "https://iam.amazonaws.com/?Action=ListUsers&Version=2010-05-08", "iam", "us-east-1", "GET", "e3b0c44298fc1c149afbf4c8996fb92427ae41e4649b934ca495991b7852b855", "AKIDEXAMPLE", "wJalrXUtnFEMI/K7MDENG+bPxRfiCYEXAMPLEKEY", CanonicalString, StringToSign))
        Assert.StartsWith("GET" & vbLf & "/" & vbLf & "Action=ListUsers&Version=2010-05-08" & vbLf, CanonicalString)
        Assert.Equal("AWS4-HMAC-SHA256" & vbLf & "20150830T123600Z" & vbLf & "20150830/us-east-1/iam/aws4_request" & vbLf & "f536975d06c0309214f805bb90ccff089219ecd68b2577efef23edd43b7e1a59", StringToSign)
        Assert.Equal(Expected, New Download().GetAWSSignatureVersion4Value(MyHeaders, "https://iam.amazonaws.com/?Version=2010-05-08&Action=ListUsers", "iam", "us-east-1", "GET", "e3b0c44298fc1c149afbf4c8996fb92427ae41e4649b934ca495991b7852b855", "AKIDEXAMPLE", "wJalrXUtnFEMI/K7MDENG+bPxRfiCYEXAMPLEKEY"))
    End Sub

    <Fact>
    Public Sub QuerySignatureVersion2SignsSortedParametersOfTheURLOrThePostData()
        Const Parameters As String = "Action=DescribeJobFlows&Version=2009-03-31&AWSAccessKeyId=AKIAIOSFODNN7EXAMPLE&SignatureVersion=2&SignatureMethod=HmacSHA256&Timestamp=2011-10-03T15:19:30"
        Dim MyREST As New REST
        Dim StringThatWasSigned As String = ""
        Assert.Equal("i91nKc4PWAt0JJIdXwz9HxZCJDdiy6cf/Mj6vPxyYIs=", MyREST.GetSignatureVersion2Value("https://elasticmapreduce.amazonaws.com/?" & Parameters, "GET", "", Secret, StringThatWasSigned))
        Assert.Equal("GET" & vbLf & "elasticmapreduce.amazonaws.com" & vbLf & "/" & vbLf & "AWSAccessKeyId=AKIAIOSFODNN7EXAMPLE&Action=DescribeJobFlows&SignatureMethod=HmacSHA256&SignatureVersion=2&Timestamp=2011-10-03T15%3A19%3A30&Version=2009-03-31", StringThatWasSigned)
        Assert.Equal("wseguMzBRgA/4/fan8ZwEa0PIF+ws4WFbTJcG1ts5RY=", MyREST.GetSignatureVersion2Value("https://elasticmapreduce.amazonaws.com/", "POST", Parameters, Secret))
        Assert.Equal("lfFHkzuzsvqoHr8bDOMDY/xAqP8=", MyREST.GetSignatureVersion2Value("https://elasticmapreduce.amazonaws.com/?" & Replace(Parameters, "HmacSHA256", "HmacSHA1"), "GET", "", Secret))
    End Sub

    <Fact>
    Public Sub CloudFrontAndAWS3AuthorizationSignTheDate()
        Dim MyREST As New REST
        Assert.Equal("AWS " & Id & ":Zp1xP8JGwwP07VmXPQVgpAoVJZU=", MyREST.GetCloudFrontAuthorizationValue(Id, Secret, "Thu, 14 Aug 2008 17:08:48 GMT"))
        Assert.Equal("AWS3-HTTPS AWSAccessKeyId=" & Id & ",Algorithm=HmacSHA256,Signature=PjAJ6buiV6l4WyzmmuwtKE59NJXVg5Dr3Sn4PCMZ0Yk=", MyREST.GetAWS3AuthorizationValue(Id, Secret, "Thu, 14 Aug 2008 17:08:48 GMT"))
    End Sub

    <Fact>
    Public Sub ActionTimestampSignaturesSignTheDecodedActionAndTimestamp()
        Const URL As String = "https://fba-inventory.amazonaws.com/?Action=ListInventorySupply&Timestamp=2009-08-12T12%3A00%3A00Z&AWSAccessKeyId=AKIAIOSFODNN7EXAMPLE"
        Dim MyREST As New REST
        Dim StringThatWasSigned As String = ""
        Assert.Equal("pHp2wqYmhvnwuZI/BybvKfuIaQY=", MyREST.GetFulfillmentWebServiceSignatureValue(URL, Secret, StringThatWasSigned))
        Assert.Equal("ListInventorySupply2009-08-12T12:00:00Z", StringThatWasSigned)
        Assert.Equal("pHp2wqYmhvnwuZI/BybvKfuIaQY=", MyREST.GetAlexaSignatureValue(URL, Secret))
    End Sub

    <Fact>
    Public Sub MechanicalTurkSignatureSignsServiceOperationAndTimestamp()
        Assert.Equal("vY5WcHOMzgLqkDCCIoILIGfZwHk=", New REST().GetMechanicalTurkSignatureValue("https://mechanicalturk.amazonaws.com/?Service=AWSMechanicalTurkRequester&Operation=GetAccountBalance&Timestamp=2005-01-31T23%3A59%3A59Z&AWSAccessKeyId=AKIAIOSFODNN7EXAMPLE", Secret))
    End Sub

    <Fact>
    Public Sub DevPaySignatureSignsEveryParameterSortedWithoutRegardToCase()
        Dim StringThatWasSigned As String = ""
        Assert.Equal("QNBcZwcLAN9OQ+iZ/L7IsaSGTpg=", New REST().GetDevPaySignatureValue("https://ls.amazonaws.com/?Action=ActivateHostedProduct&ActivationKey=ABCD&AWSAccessKeyId=AKIAIOSFODNN7EXAMPLE&ProductToken=%7BProductToken%7DXYZ&SignatureVersion=1&Timestamp=2008-02-08T12%3A00%3A00Z&Version=2008-04-28", Secret, StringThatWasSigned))
        Assert.StartsWith("ActionActivateHostedProductActivationKeyABCDAWSAccessKeyId", StringThatWasSigned)
    End Sub
End Class
