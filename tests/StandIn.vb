Imports SydaRex.S3

''' <summary>
''' Reaches the S3 stand-in that .ci/run starts (stubs/s3-standin.sh): Amazon-shaped URLs through
''' the classes' Proxy property, or straight HTTPS. Every request is signed as ListBucket signs.
''' </summary>
Public Module StandIn
    Public Const Id As String = "AKIAIOSFODNN7EXAMPLE"
    Public Const Secret As String = "wJalrXUtnFEMI/K7MDENG/bPxRfiCYEXAMPLEKEY"
    Public ReadOnly HttpPort As String = If(Environment.GetEnvironmentVariable("SYDAREX_S3_PORT"), "5080")
    Public ReadOnly HttpsPort As String = If(Environment.GetEnvironmentVariable("SYDAREX_S3_SSL_PORT"), "5443")

    Public Function Proxy() As Net.WebProxy
        Return New Net.WebProxy("http://localhost:" & HttpPort)
    End Function

    ''' <summary>x-amz-date and Authorization for the request, with any extra headers given.</summary>
    Public Function SignedHeaders(ByVal RequestURL As String, ByVal Method As String, Optional ByVal Extra As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, String)
        Dim Headers As New Dictionary(Of String, String)
        If Extra IsNot Nothing Then Headers = New Dictionary(Of String, String)(Extra)
        Headers.Add("x-amz-date", Date.UtcNow.ToString("r"))
        Headers.Add("Authorization", New REST().GetS3AuthorizationValue(RequestURL, Method, Headers, Id, Secret))
        Return Headers
    End Function

    Public Function NewREST() As REST
        Dim MyREST As New REST
        MyREST.Proxy = Proxy()
        Return MyREST
    End Function

    Public Function ObjectURL(ByVal BucketName As String, ByVal KeyName As String) As String
        Return "http://" & BucketName & ".s3.amazonaws.com/" & KeyName
    End Function

    ''' <summary>Creates a bucket of its own through REST and returns its name.</summary>
    Public Function NewBucket() As String
        Dim BucketName As String = "sydarex-" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim MyREST As REST = NewREST()
        Dim URL As String = ObjectURL(BucketName, "")
        If Not MyREST.MakeRequest(URL, "PUT", SignedHeaders(URL, "PUT"), "") Then Throw New Exception(MyREST.ErrorDescription)
        Return BucketName
    End Function

    Public Sub PutObject(ByVal BucketName As String, ByVal KeyName As String, ByVal Content As String)
        Dim MyREST As REST = NewREST()
        Dim URL As String = ObjectURL(BucketName, KeyName)
        If Not MyREST.MakeRequest(URL, "PUT", SignedHeaders(URL, "PUT"), Content) Then Throw New Exception(MyREST.ErrorDescription)
    End Sub

    ''' <summary>Length ASCII characters, so the object's bytes are the string's characters.</summary>
    Public Function PatternText(ByVal Length As Integer) As String
        Dim Builder As New Text.StringBuilder(Length)
        For i As Integer = 0 To Length - 1
            Builder.Append(ChrW(33 + i Mod 90))
        Next
        Return Builder.ToString()
    End Function
End Module
