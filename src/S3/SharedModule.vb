Namespace S3
Module SharedModule

	Public Function BuildAmazomURL(ByVal BucketName As String, ByVal AmazonFileName As String, ByVal UseSSL As Boolean, ByVal DomainName As String, ByVal QueryString As String) As String
		BucketName = Trim(BucketName)

		'build the URL
		Dim URL As String = ""
		If UseSSL Then
			URL &= "https://"
		Else
			URL &= "http://"
		End If
		Dim IsVirtualHostedBucket As Boolean = GetIsVirtualHostedBucket(BucketName)
		If IsVirtualHostedBucket = True AndAlso BucketName <> "" Then URL &= BucketName & "."
		URL &= DomainName & "/"
		If IsVirtualHostedBucket = False Then URL &= BucketName & "/"
		URL &= Uri.EscapeDataString(AmazonFileName)
    If QueryString <> "" Then URL &= QueryString

		Return URL
	End Function
  Public Sub AddAuthorizationRequestHeader(ByRef OrigRequest As System.Net.HttpWebRequest, ByVal BucketName As String, ByVal AmazonAccessKeyID As String, ByVal AmazonSecretAccessKey As String)
    Dim Signature = ""

    ' The Date line is left empty, so the request time must be signed through an x-amz- header.
    Signature &= OrigRequest.Method & vbLf

    Signature &= OrigRequest.Headers.Item(System.Net.HttpRequestHeader.ContentMd5) & vbLf
    Signature &= OrigRequest.ContentType & vbLf
    Signature &= vbLf 'date

    '--- begin special logic to deal with the fact that we can have multiple values for the lists x-amz- headers ---
    Dim RequestHeaders2 As New Specialized.NameValueCollection
    ' Header names are matched case-insensitively. Repeated values are kept, and indexing the
    ' collection joins them with commas.
    For Each x As String In OrigRequest.Headers
      If InStr(LCase(x), "x-amz-") = 1 Then
        Dim Y() As String = OrigRequest.Headers.GetValues(x)
        For Each z As String In Y
          RequestHeaders2.Add(x, z)
        Next
      End If
    Next
    ' The empty culture name selects the invariant culture, so the header order does not depend on
    ' the machine's locale.
    Dim myComparer As New StringComparer(Globalization.CompareInfo.GetCompareInfo(""), Globalization.CompareOptions.StringSort)
    Dim myHashTable As SortedList = New SortedList(myComparer)
    For Each x As String In RequestHeaders2.Keys
      myHashTable.Add(x, RequestHeaders2(x))
    Next
    For Each myDE As DictionaryEntry In myHashTable
      Signature = Signature & LCase(myDE.Key) & ":" & myDE.Value & vbLf
    Next

    ' The bucket is in the host name, not the path, so it is added to the signed resource here.
    If GetIsVirtualHostedBucket(BucketName) = True AndAlso BucketName <> "" Then Signature = Signature & "/" & BucketName
    Signature = Signature & OrigRequest.RequestUri.AbsolutePath ' url
    Dim Queries As String = OrigRequest.RequestUri.Query
    If Queries <> "" Then
      ' Only valueless subresources and versionId parameters are kept. For example,
      ' "?acl&max-keys=5" signs as "?acl".
      Dim myqueries() As String = Split(Queries, "&")
      Dim mytempstring As String = ""
      For i = LBound(myqueries) To UBound(myqueries)
        If myqueries(i) <> "" AndAlso (InStr(myqueries(i), "=") = 0 Or InStr(myqueries(i), "versionId") > 0) Then mytempstring = mytempstring & myqueries(i) & "&"
      Next
      If mytempstring <> "" Then mytempstring = Left(mytempstring, Len(mytempstring) - 1)
      Signature = Signature & mytempstring ' canonical resource
    End If

    '--- calculate the request signture ---
    Dim HMACSHA1_Provider = New System.Security.Cryptography.HMACSHA1(System.Text.Encoding.UTF8.GetBytes(AmazonSecretAccessKey))
    Dim StringSignature As String = Convert.ToBase64String(HMACSHA1_Provider.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Signature)))

    '--- add the authorization header ---
    CType(OrigRequest.Headers, Specialized.NameValueCollection)("Authorization") = "AWS " & AmazonAccessKeyID & ":" & StringSignature
  End Sub
  Public Function CertificateValidationCallBack(ByVal sender As Object, ByVal cert As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal SslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
    ' The server certificate is accepted only when there are no SSL policy errors.
    Return SslPolicyErrors = System.Net.Security.SslPolicyErrors.None
  End Function

End Module
End Namespace
