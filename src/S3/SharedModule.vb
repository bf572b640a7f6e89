' Shared helpers for the S3 classes. They build S3 URLs, decide whether a bucket can be addressed
' by host name, produce Authorization or signature values for several AWS signing schemes, and
' turn error numbers, header dictionaries and XML into text. The signing functions share a
' pipeline: GetQueryParameters decodes a query, GetCanonicalQueryString or GetS3SubResources picks
' and orders what is signed, and GetHMACBase64 or GetHex encodes the keyed hash. Functions with a
' ByRef StringThatWasSigned, CanonicalString or StringToSign hand back the exact text that went
' into the signature so callers can log it. The module keeps no state between calls.
Namespace S3
Module SharedModule

	Public Function BuildAmazonURL(ByVal BucketName As String, ByVal AmazonFileName As String, ByVal UseSSL As Boolean, ByVal DomainName As String, ByVal QueryString As String) As String
		BucketName = Trim(BucketName)

		'build the URL
		Dim URL As String = ""
		If UseSSL Then
			URL &= "https://"
		Else
			URL &= "http://"
		End If
		Dim IsVirtualHostedBucket As Boolean = GetIsVirtualHostedBucket(BucketName)
		' An empty bucket counts as virtual-hosted but adds nothing, so the URL is just the domain
		' followed by the escaped file name.
		If IsVirtualHostedBucket = True AndAlso BucketName <> "" Then URL &= BucketName & "."
		URL &= DomainName & "/"
		If IsVirtualHostedBucket = False Then URL &= BucketName & "/"
		' The whole file name is escaped, '/' included, so "dir/a.txt" becomes "dir%2Fa.txt".
		URL &= Uri.EscapeDataString(AmazonFileName)
    ' QueryString is appended verbatim, so it has to bring its own leading '?'.
    If QueryString <> "" Then URL &= QueryString

		Return URL
	End Function
  ''' <summary>
  ''' Builds the S3 string to sign from the request itself, then sets the request's Authorization
  ''' header to "AWS ", the key ID, ':' and the Base64 HMAC-SHA1 of that string.
  ''' </summary>
  Public Sub AddAuthorizationRequestHeader(ByRef OrigRequest As System.Net.HttpWebRequest, ByVal BucketName As String, ByVal AmazonAccessKeyID As String, ByVal AmazonSecretAccessKey As String)
    Dim Signature = ""

    Signature &= OrigRequest.Method & vbLf

    Signature &= OrigRequest.Headers.Item(System.Net.HttpRequestHeader.ContentMd5) & vbLf
    Signature &= OrigRequest.ContentType & vbLf
    ' The date line stays empty, so the request time can reach the signature only through an
    ' x-amz-date header.
    Signature &= vbLf 'date

    '--- begin special logic to deal with the fact that we can have multiple values for the lists x-amz- headers ---
    Dim AmzRequestHeaders As New Specialized.NameValueCollection
    ' Header names are matched as x-amz- in any case, and every value of a repeated name is
    ' collected. The collection's indexer later joins them with commas, so values "a" and "b" sign
    ' as "name:a,b".
    For Each x As String In OrigRequest.Headers
      If InStr(LCase(x), "x-amz-") = 1 Then
        Dim Y() As String = OrigRequest.Headers.GetValues(x)
        For Each z As String In Y
          AmzRequestHeaders.Add(x, z)
        Next
      End If
    Next
    ' Names are sorted with the StringComparer built from the invariant culture's compare info and
    ' StringSort, then written in lowercase.
    Dim myComparer As New StringComparer(Globalization.CompareInfo.GetCompareInfo(""), Globalization.CompareOptions.StringSort)
    Dim myHashTable As SortedList = New SortedList(myComparer)
    For Each x As String In AmzRequestHeaders.Keys
      myHashTable.Add(x, AmzRequestHeaders(x))
    Next
    For Each myDE As DictionaryEntry In myHashTable
      Signature = Signature & LCase(myDE.Key) & ":" & myDE.Value & vbLf
    Next

    ' A virtual-hosted bucket is not in the path, so "/bucket" is put in front of it; a path-style
    ' URL already holds the bucket.
    If GetIsVirtualHostedBucket(BucketName) = True AndAlso BucketName <> "" Then Signature = Signature & "/" & BucketName
    Signature = Signature & OrigRequest.RequestUri.AbsolutePath ' url
    Dim Queries As String = OrigRequest.RequestUri.Query
    If Queries <> "" Then
      ' Only valueless subresources and versionId parameters are kept, after one '?'. For
      ' example, "?acl&max-keys=5" and "?max-keys=5&acl" both sign as "?acl".
      Dim myqueries() As String = Split(Mid(Queries, 2), "&")
      Dim SubResources As String = ""
      For i = LBound(myqueries) To UBound(myqueries)
        If myqueries(i) <> "" AndAlso (InStr(myqueries(i), "=") = 0 Or InStr(myqueries(i), "versionId") > 0) Then SubResources = SubResources & myqueries(i) & "&"
      Next
      If SubResources <> "" Then SubResources = "?" & Left(SubResources, Len(SubResources) - 1)
      Signature = Signature & SubResources ' canonical resource
    End If

    '--- calculate the request signture ---
    Dim HMACSHA1_Provider = New System.Security.Cryptography.HMACSHA1(System.Text.Encoding.UTF8.GetBytes(AmazonSecretAccessKey))
    ' The UTF-8 bytes of the secret key are the HMAC-SHA1 key; the hash of the UTF-8 string to
    ' sign is Base64-encoded.
    Dim StringSignature As String = Convert.ToBase64String(HMACSHA1_Provider.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Signature)))

    '--- add the authorization header ---
    OrigRequest.Headers("Authorization") = "AWS " & AmazonAccessKeyID & ":" & StringSignature
  End Sub
  Public Function CertificateValidationCallBack(ByVal sender As Object, ByVal cert As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal SslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
    ' This is installed only when IgnoreSSLCertificateErrors is True, so every server certificate
    ' is accepted, whatever its SSL policy errors.
    Return True
  End Function

  Public Function GetIsVirtualHostedBucket(ByVal BucketName As String) As Boolean
    ' A bucket can stand in front of the endpoint only as a host name: lowercase letters, digits,
    ' '.' and '-', at most 63 characters, no empty or dash-edged label, and not shaped like an IP
    ' address. "" stands for the service itself.
    If BucketName = "" Then Return True
    If Len(BucketName) > 63 OrElse Not Text.RegularExpressions.Regex.IsMatch(BucketName, "^[a-z0-9]([a-z0-9.-]*[a-z0-9])?$") Then Return False
    Return Not Text.RegularExpressions.Regex.IsMatch(BucketName, "\.\.|\.-|-\.|^\d+\.\d+\.\d+\.\d+$")
  End Function

  ''' <summary>
  ''' Numbers not listed get the generic text. ExtraInformation follows after three spaces, so 1171
  ''' with "Message=x" gives "The response holds no ListBucketResult.   Message=x".
  ''' </summary>
  Public Function GetErrorDescriptionFromErrorNumber(ByVal ErrorNumber As Integer, ByVal ExtraInformation As String) As String
    Dim Description As String
    Select Case ErrorNumber
      Case 1001 : Description = "A request header value holds an invalid character."
      Case 1002 : Description = "A request header could not be added."
      Case 1003 : Description = "Getting the response failed."
      Case 1004 : Description = "Opening the request stream failed."
      Case 1005 : Description = "The response ended unexpectedly."
      Case 1006 : Description = "Reading the response stream failed."
      Case 1007 : Description = "Opening a file failed."
      Case 1008 : Description = "The operation was aborted."
      Case 1009 : Description = "The byte range is not valid."
      Case 1111 : Description = "The Range header is not valid."
      Case 1112 : Description = "Opening the local file failed."
      Case 1113 : Description = "Reading the source stream failed."
      Case 1114 : Description = "Writing to the local file failed."
      Case 1142 : Description = "Sending the request data failed."
      Case 1151 : Description = "Encryption failed."
      Case 1161 : Description = "Decryption failed."
      Case 1171 : Description = "The response holds no ListBucketResult."
      Case 1172 : Description = "The listing was aborted."
      Case Else : Description = "An error occurred."
    End Select
    If ExtraInformation <> "" Then Description &= "   " & ExtraInformation
    Return Description
  End Function

  ''' <summary>
  ''' Pairs come out as "key:value" separated by three spaces, in the dictionary's enumeration
  ''' order.
  ''' </summary>
  Public Function DictionaryToString(ByVal MyDictionary As Dictionary(Of String, String)) As String
    If MyDictionary Is Nothing Then Return ""
    Return JoinPairs(MyDictionary, ":", "   ")
  End Function

  ''' <summary>
  ''' Each pair is written as key, Between, value, and the pairs are joined by Separator; no pairs
  ''' give "".
  ''' </summary>
  Private Function JoinPairs(ByVal Pairs As IEnumerable(Of KeyValuePair(Of String, String)), ByVal Between As String, ByVal Separator As String) As String
    Dim Joined As New List(Of String)
    For Each Pair As KeyValuePair(Of String, String) In Pairs
      Joined.Add(Pair.Key & Between & Pair.Value)
    Next
    Return Join(Joined.ToArray, Separator)
  End Function

  Public Function FormatXML(ByVal XMLString As String) As String
    ' Text that does not parse as XML, "" included, comes back unchanged.
    Try
      ' XDocument.ToString indents the elements and leaves out any XML declaration.
      Return System.Xml.Linq.XDocument.Parse(XMLString).ToString()
    Catch ex As Exception
      Return XMLString
    End Try
  End Function

  Public Function GetS3AuthorizationValueShared(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Dim MyUri As New Uri(RequestURL)
    ' The bucket is in the host for <bucket>.s3....amazonaws.com, and a host outside amazonaws.com
    ' is itself the bucket (a CNAME). s3....amazonaws.com carries the bucket in the path.
    Dim Resource As String = ""
    If Not MyUri.Host.EndsWith("amazonaws.com") Then
      Resource = "/" & MyUri.Host
    ElseIf InStrRev(MyUri.Host, ".s3") > 0 Then
      Resource = "/" & Left(MyUri.Host, InStrRev(MyUri.Host, ".s3") - 1)
    End If
    Return GetS3AuthorizationValueFromResource(Resource & MyUri.AbsolutePath & GetS3SubResources(MyUri.Query), RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' The resource is built from the parts with the whole key escaped: bucket "mybucket" and key
  ''' "photos/a b.jpg" give "/mybucket/photos%2Fa%20b.jpg".
  ''' </summary>
  Public Function GetS3AuthorizationValueByPartsShared(ByVal BucketName As String, ByVal KeyName As String, ByVal QueryString As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetS3AuthorizationValueFromResource("/" & BucketName & "/" & Uri.EscapeDataString(KeyName) & GetS3SubResources(QueryString), RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  Private Function GetS3SubResources(ByVal QueryString As String) As String
    ' Only valueless subresources and versionId parameters are signed: "?acl&max-keys=5" gives "?acl".
    Dim Kept As New List(Of String)
    For Each Parameter As String In Split(QueryString.TrimStart("?"c), "&")
      If Parameter <> "" AndAlso (InStr(Parameter, "=") = 0 Or InStr(Parameter, "versionId") > 0) Then Kept.Add(Parameter)
    Next
    If Kept.Count = 0 Then Return ""
    Return "?" & Join(Kept.ToArray, "&")
  End Function

  ''' <summary>
  ''' Lays out the S3 string to sign: the method, Content-MD5, Content-Type and Date lines, then the
  ''' sorted x-amz- headers as lowercase "name:value" lines, then Resource. A missing header leaves
  ''' its line empty.
  ''' </summary>
  Private Function GetS3AuthorizationValueFromResource(ByVal Resource As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    ' Header names are matched in any case.
    Dim RequestHeaders As New Specialized.NameValueCollection
    If ExtraRequestHeaders IsNot Nothing Then
      For Each Header As KeyValuePair(Of String, String) In ExtraRequestHeaders
        RequestHeaders.Add(Header.Key, Header.Value)
      Next
    End If
    Dim Signature As String = RequestMethod & vbLf & RequestHeaders("Content-MD5") & vbLf & RequestHeaders("Content-Type") & vbLf
    ' An x-amz-date header is signed below in place of the Date line.
    If RequestHeaders("x-amz-date") Is Nothing Then Signature &= RequestHeaders("Date")
    Signature &= vbLf
    ' The x-amz- headers are sorted as AddAuthorizationRequestHeader sorts them.
    Dim myHashTable As New SortedList(New StringComparer(Globalization.CompareInfo.GetCompareInfo(""), Globalization.CompareOptions.StringSort))
    For Each x As String In RequestHeaders.Keys
      If InStr(LCase(x), "x-amz-") = 1 Then myHashTable.Add(x, RequestHeaders(x))
    Next
    For Each myDE As DictionaryEntry In myHashTable
      Signature &= LCase(myDE.Key) & ":" & myDE.Value & vbLf
    Next
    StringThatWasSigned = Signature & Resource
    ' The result has the form "AWS keyId:signature", where the signature is the Base64 HMAC-SHA1
    ' of StringThatWasSigned.
    Return "AWS " & AWSAccessKeyId & ":" & GetHMACBase64(New System.Security.Cryptography.HMACSHA1, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Builds an AWS Signature Version 4 Authorization value in which every header in RequestHeaders
  ''' is signed. Names are lowercased and values trimmed, so two names that differ only in case make
  ''' SortedList.Add throw.
  ''' </summary>
  Public Function GetAWSSignatureVersion4ValueShared(ByVal RequestHeaders As Dictionary(Of String, String), ByVal ServiceURL As String, ByVal ServiceName As String, ByVal Region As String, ByVal RequestMethod As String, ByVal PostDataHash As String, ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByRef CanonicalString As String, ByRef StringToSign As String) As String
    Dim MyUri As New Uri(ServiceURL)
    Dim SortedHeaders As New SortedList(Of String, String)(System.StringComparer.Ordinal)
    For Each Header As KeyValuePair(Of String, String) In RequestHeaders
      SortedHeaders.Add(LCase(Header.Key), Trim(Header.Value))
    Next
    ' Each header becomes a "name:value" line ending in a line feed. With the separator added in
    ' CanonicalString, this leaves a blank line before SignedHeaders, such as "host;x-amz-date".
    Dim CanonicalHeaders As String = JoinPairs(SortedHeaders, ":", vbLf) & vbLf
    Dim SignedHeaders As String = Join(New List(Of String)(SortedHeaders.Keys).ToArray, ";")
    ' PostDataHash is placed as given as the last line of the canonical string.
    CanonicalString = RequestMethod & vbLf & MyUri.AbsolutePath & vbLf & GetCanonicalQueryString(MyUri.Query) & vbLf & CanonicalHeaders & vbLf & SignedHeaders & vbLf & PostDataHash

    ' A missing x-amz-date header throws here; the first eight characters of its value open the
    ' scope.
    Dim AmzDate As String = SortedHeaders("x-amz-date")
    Dim Scope As String = Left(AmzDate, 8) & "/" & Region & "/" & ServiceName & "/aws4_request"
    StringToSign = "AWS4-HMAC-SHA256" & vbLf & AmzDate & vbLf & Scope & vbLf & GetHex(System.Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(CanonicalString)))

    ' The signing key is derived through the scope's parts: date, region, service, aws4_request.
    Dim SigningKey() As Byte = Text.Encoding.UTF8.GetBytes("AWS4" & AWSSecretAccessKey)
    ' Scope splits into four parts, so the key goes through four HMAC-SHA256 rounds, each result
    ' keying the next.
    For Each ScopePart As String In Split(Scope, "/")
      SigningKey = New System.Security.Cryptography.HMACSHA256(SigningKey).ComputeHash(Text.Encoding.UTF8.GetBytes(ScopePart))
    Next
    ' This signature is lowercase hex, unlike the Base64 used by the other schemes here.
    Dim Signature As String = GetHex(New System.Security.Cryptography.HMACSHA256(SigningKey).ComputeHash(Text.Encoding.UTF8.GetBytes(StringToSign)))
    Return "AWS4-HMAC-SHA256 Credential=" & AWSAccessKeyId & "/" & Scope & ", SignedHeaders=" & SignedHeaders & ", Signature=" & Signature
  End Function

  ''' <summary>
  ''' For POST (in any case), the signed parameters come from SendData instead of the URL's query.
  ''' HMAC-SHA256 is used unless a SignatureMethod parameter equals HmacSHA1.
  ''' </summary>
  Public Function GetSignatureVersion2ValueShared(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal SendData As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Dim MyUri As New Uri(RequestURL)
    Dim QueryString As String = MyUri.Query
    If UCase(RequestMethod) = "POST" Then QueryString = SendData
    Dim MyHMAC As System.Security.Cryptography.HMAC = New System.Security.Cryptography.HMACSHA256
    For Each Parameter As KeyValuePair(Of String, String) In GetQueryParameters(QueryString)
      If Parameter.Key = "SignatureMethod" AndAlso Parameter.Value = "HmacSHA1" Then MyHMAC = New System.Security.Cryptography.HMACSHA1
    Next
    ' The lines are the method, the lowercased host, the path and the canonical query without
    ' Signature.
    StringThatWasSigned = RequestMethod & vbLf & LCase(MyUri.Host) & vbLf & MyUri.AbsolutePath & vbLf & GetCanonicalQueryString(QueryString)
    Return GetHMACBase64(MyHMAC, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Signs only the AmzDate text with HMAC-SHA1, giving "AWS keyId:signature".
  ''' </summary>
  Public Function GetCloudFrontAuthorizationValueShared(ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByVal AmzDate As String) As String
    Return "AWS " & AWSAccessKeyId & ":" & GetHMACBase64(New System.Security.Cryptography.HMACSHA1, AWSSecretAccessKey, AmzDate)
  End Function

  ''' <summary>
  ''' Signs only the AmzDate text with HMAC-SHA256 and places the Base64 result in an AWS3-HTTPS
  ''' header value.
  ''' </summary>
  Public Function GetAWS3AuthorizationValueShared(ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String, ByVal AmzDate As String) As String
    Return "AWS3-HTTPS AWSAccessKeyId=" & AWSAccessKeyId & ",Algorithm=HmacSHA256,Signature=" & GetHMACBase64(New System.Security.Cryptography.HMACSHA256, AWSSecretAccessKey, AmzDate)
  End Function

  ''' <summary>
  ''' Signs the decoded Action value followed by the Timestamp value.
  ''' </summary>
  Public Function GetActionTimestampSignatureValueShared(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetQueryValuesSignature(RequestURL, New String() {"Action", "Timestamp"}, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  ''' <summary>
  ''' Signs the decoded Service, Operation and Timestamp values, concatenated in that order.
  ''' </summary>
  Public Function GetMechanicalTurkSignatureValueShared(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    Return GetQueryValuesSignature(RequestURL, New String() {"Service", "Operation", "Timestamp"}, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  Public Function GetDevPaySignatureValueShared(ByVal RequestURL As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    ' Signature version 1: every parameter but Signature, sorted by name without regard to case,
    ' each name followed by its decoded value.
    Dim Parameters As List(Of KeyValuePair(Of String, String)) = GetQueryParameters(New Uri(RequestURL).Query)
    ' Sorting ignores case, so "?b=2&A=1" signs as "A1b2".
    Parameters.Sort(Function(x, y) String.Compare(x.Key, y.Key, StringComparison.OrdinalIgnoreCase))
    StringThatWasSigned = ""
    For Each Parameter As KeyValuePair(Of String, String) In Parameters
      If Parameter.Key <> "Signature" Then StringThatWasSigned &= Parameter.Key & Parameter.Value
    Next
    Return GetHMACBase64(New System.Security.Cryptography.HMACSHA1, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  Private Function GetQueryValuesSignature(ByVal RequestURL As String, ByVal Names() As String, ByVal AWSSecretAccessKey As String, ByRef StringThatWasSigned As String) As String
    ' The decoded values of the named parameters, in the order of Names, signed with HMAC-SHA1.
    Dim Parameters As List(Of KeyValuePair(Of String, String)) = GetQueryParameters(New Uri(RequestURL).Query)
    StringThatWasSigned = ""
    ' The order follows Names, not the URL: "?Timestamp=T&Action=A" with Action then Timestamp
    ' gives "AT". A missing name adds nothing, and a repeated one adds each of its values.
    For Each Name As String In Names
      For Each Parameter As KeyValuePair(Of String, String) In Parameters
        If Parameter.Key = Name Then StringThatWasSigned &= Parameter.Value
      Next
    Next
    Return GetHMACBase64(New System.Security.Cryptography.HMACSHA1, AWSSecretAccessKey, StringThatWasSigned)
  End Function

  Private Function GetQueryParameters(ByVal QueryString As String) As List(Of KeyValuePair(Of String, String))
    ' The decoded names and values of "?a=1&b=2"; a leading "?" is optional.
    Dim Parameters As New List(Of KeyValuePair(Of String, String))
    For Each Parameter As String In Split(QueryString.TrimStart("?"c), "&")
      If Parameter <> "" Then
        ' The split is at the first '=' only, so "?a=1&b=x%3Dy&c" gives (a,1), (b,x=y) and (c,"");
        ' empty pieces from "&&" are skipped.
        Dim NameValue() As String = Split(Parameter, "=", 2)
        Parameters.Add(New KeyValuePair(Of String, String)(Uri.UnescapeDataString(NameValue(0)), Uri.UnescapeDataString(If(NameValue.Length > 1, NameValue(1), ""))))
      End If
    Next
    Return Parameters
  End Function

  Private Function GetCanonicalQueryString(ByVal QueryString As String) As String
    ' The parameters but Signature, RFC 3986-encoded and sorted by name, then value, in byte order.
    Dim Encoded As New List(Of KeyValuePair(Of String, String))
    For Each Parameter As KeyValuePair(Of String, String) In GetQueryParameters(QueryString)
      If Parameter.Key <> "Signature" Then Encoded.Add(New KeyValuePair(Of String, String)(Uri.EscapeDataString(Parameter.Key), Uri.EscapeDataString(Parameter.Value)))
    Next
    ' Values break ties between equal names, so "?b=2&a=x%20y" gives "a=x%20y&b=2".
    Encoded.Sort(Function(x, y) If(String.CompareOrdinal(x.Key, y.Key) <> 0, String.CompareOrdinal(x.Key, y.Key), String.CompareOrdinal(x.Value, y.Value)))
    Return JoinPairs(Encoded, "=", "&")
  End Function

  Private Function GetHMACBase64(ByVal MyHMAC As System.Security.Cryptography.HMAC, ByVal AWSSecretAccessKey As String, ByVal Data As String) As String
    ' The key is set on the HMAC object passed in, so the caller's instance is changed; both the
    ' key and the data are encoded as UTF-8.
    MyHMAC.Key = Text.Encoding.UTF8.GetBytes(AWSSecretAccessKey)
    Return Convert.ToBase64String(MyHMAC.ComputeHash(Text.Encoding.UTF8.GetBytes(Data)))
  End Function

  Private Function GetHex(ByVal Bytes() As Byte) As String
    ' BitConverter gives "0A-FF", and removing the dashes and lowercasing gives "0aff".
    Return BitConverter.ToString(Bytes).Replace("-", "").ToLower()
  End Function

End Module
End Namespace
