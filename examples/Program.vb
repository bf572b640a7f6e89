' What a caller writes: create a bucket and put an object with REST, list the bucket, download the
' object, check its ETag against the listing and print a link that expires.
' Usage: mono examples/bin/Debug/net48/Example.exe STAND-IN-ADDRESS BUCKET KEY
' The stand-in's address (http://localhost:5080) is used as the proxy for Amazon-shaped URLs.
Imports SydaRex
Imports SydaRex.S3

Module Program
    ' AWS's documented example keys: the stand-in does not check signatures.
    Const AccessKeyId As String = "AKIAIOSFODNN7EXAMPLE"
    Const SecretAccessKey As String = "wJalrXUtnFEMI/K7MDENG/bPxRfiCYEXAMPLEKEY"

    Function Main(ByVal Args() As String) As Integer
        Dim Proxy As New Net.WebProxy(Args(0))
        Dim BucketName As String = Args(1), KeyName As String = Args(2)

        Dim MyREST As New REST With {.Proxy = Proxy}
        Dim BucketURL As String = MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", BucketName, "", "")
        Dim ObjectURL As String = MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", BucketName, KeyName, "")
        If Not MyREST.MakeRequest(BucketURL, "PUT", SignedHeaders(MyREST, BucketURL, "PUT")) OrElse
           Not MyREST.MakeRequest(ObjectURL, "PUT", SignedHeaders(MyREST, ObjectURL, "PUT"), "Hello from SydaRex") Then
            Console.WriteLine(MyREST.ErrorDescription)
            Return 1
        End If

        Dim MyList As New ListBucket With {.Proxy = Proxy}
        If Not MyList.ListBucket(False, "s3.amazonaws.com", BucketName, "", "", AccessKeyId, SecretAccessKey) Then
            Console.WriteLine(MyList.ErrorDescription)
            Return 1
        End If
        Dim ListedETag As String = ""
        For Each Item As ListBucket.BucketItemObject In MyList.BucketItemsArrayList
            Console.WriteLine(Item.KeyName & "   " & Item.Size & " bytes   ETag " & Item.ETag)
            If Item.KeyName = KeyName Then ListedETag = Item.ETag.Trim(""""c)
        Next

        Dim LocalFileName As String = IO.Path.GetTempFileName()
        Dim MyDownload As New Download With {.Proxy = Proxy}
        If Not MyDownload.DownloadFile(ObjectURL, "GET", SignedHeaders(MyREST, ObjectURL, "GET"), LocalFileName, False) Then
            Console.WriteLine(MyDownload.ErrorDescription)
            Return 1
        End If
        Dim ETag As String = New CalculateHash().CalculateETagFromFile(LocalFileName)
        Console.WriteLine("Downloaded ETag " & ETag & If(ETag = ListedETag, " matches the listing", " does not match the listing"))
        Console.WriteLine("Link for an hour: " & New Helper().BuildExpiresURL(False, "s3.amazonaws.com", BucketName, KeyName, "", Date.UtcNow.AddHours(1), AccessKeyId, SecretAccessKey))
        Return If(ETag = ListedETag, 0, 1)
    End Function

    Function SignedHeaders(ByVal MyREST As REST, ByVal RequestURL As String, ByVal Method As String) As Dictionary(Of String, String)
        Dim Headers As New Dictionary(Of String, String) From {{"x-amz-date", Date.UtcNow.ToString("r")}}
        Headers.Add("Authorization", MyREST.GetS3AuthorizationValue(RequestURL, Method, Headers, AccessKeyId, SecretAccessKey))
        Return Headers
    End Function
End Module
