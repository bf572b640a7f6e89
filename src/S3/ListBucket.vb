' Lists the keys of an S3 bucket page by page through a REST object and collects them as
' BucketItemObject entries: files come from Contents and folders from CommonPrefixes. ListBucket
' runs synchronously. It moves State from 0 to 1, signs and sends one GET per page, parses the XML
' and raises ProgressChangedEvent after each page. It follows the marker until IsTruncated is
' false, then returns State to 0. The Response, Request and Error properties mirror the REST
' object after the last request, and LogData accumulates a timestamped trace of the run.
Imports System.Xml

Namespace S3
Public Class ListBucket

  ''' <summary>
  ''' Raised when State goes to 1 at the start of ListBucket and again when it goes back to 0 at the
  ''' end.
  ''' </summary>
  Public Event StateChangedEvent()
  ''' <summary>
  ''' Raised once per page after that page's items are added, so handlers can read
  ''' BucketItemsArrayList while the listing grows.
  ''' </summary>
  Public Event ProgressChangedEvent()

  ''' <summary>
  ''' Created anew by each ListBucket call; Abort uses it to reach the request in flight and does
  ''' nothing before the first call creates it.
  ''' </summary>
  Private WithEvents MyREST As REST
  ''' <summary>
  ''' Set True at the start of ListBucket and cleared by Abort; checked before each page and after a
  ''' failed request to tell an abort apart from other failures.
  ''' </summary>
  Private KeepGoing As Boolean

  ''' <summary>
  ''' One listing entry. Files carry the values read from a Contents node; folders carry IsFolder
  ''' True, Size -1, the default DateTime and empty ETag, owner and storage class.
  ''' </summary>
  Public Class BucketItemObject
    Private InternalIsFolder As Boolean
    Private InternalBucketName As String
    Private InternalKeyName As String
    Private InternalDisplayName As String
    Private InternalSize As Long
    Private InternalLastModified As DateTime
    Private InternalETag As String
    Private InternalOwnerID As String
    Private InternalOwnerName As String
    Private InternalStorageClass As String

    Public Property IsFolder As Boolean
      Get
        Return InternalIsFolder
      End Get
      Set(value As Boolean)
        InternalIsFolder = value
      End Set
    End Property

    Public Property BucketName As String
      Get
        Return InternalBucketName
      End Get
      Set(value As String)
        InternalBucketName = value
      End Set
    End Property

    Public Property KeyName As String
      Get
        Return InternalKeyName
      End Get
      Set(value As String)
        InternalKeyName = value
      End Set
    End Property

    Public Property DisplayName As String
      Get
        Return InternalDisplayName
      End Get
      Set(value As String)
        InternalDisplayName = value
      End Set
    End Property

    Public Property Size As Long
      Get
        Return InternalSize
      End Get
      Set(value As Long)
        InternalSize = value
      End Set
    End Property

    Public Property LastModified As DateTime
      Get
        Return InternalLastModified
      End Get
      Set(value As DateTime)
        InternalLastModified = value
      End Set
    End Property

    Public Property ETag As String
      Get
        Return InternalETag
      End Get
      Set(value As String)
        InternalETag = value
      End Set
    End Property

    Public Property OwnerID As String
      Get
        Return InternalOwnerID
      End Get
      Set(value As String)
        InternalOwnerID = value
      End Set
    End Property

    Public Property OwnerName As String
      Get
        Return InternalOwnerName
      End Get
      Set(value As String)
        InternalOwnerName = value
      End Set
    End Property

    Public Property StorageClass As String
      Get
        Return InternalStorageClass
      End Get
      Set(value As String)
        InternalStorageClass = value
      End Set
    End Property
  End Class

#Region " Public Properties "
  ''' <summary>
  ''' Major.Minor.Build of the executing assembly, written into LogData at the start of each run;
  ''' the revision part is left out.
  ''' </summary>
  Public ReadOnly Property Version As String
    Get
      Dim AssemblyName As System.Reflection.AssemblyName
      AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName
      Return AssemblyName.Version.Major & "." & AssemblyName.Version.Minor & "." & AssemblyName.Version.Build
    End Get
  End Property

  ''' <summary>
  ''' 0 while idle, 1 while ListBucket runs; a nonzero value makes another ListBucket call throw.
  ''' </summary>
  Private InternalState As Integer = 0
  Public ReadOnly Property State As Integer
    Get
      Return InternalState
    End Get
  End Property

  Private InternalErrorNumber As Integer = 0
  Public ReadOnly Property ErrorNumber As Integer
    Get
      Return InternalErrorNumber
    End Get
  End Property

  Private InternalErrorDescription As String = ""
  Public ReadOnly Property ErrorDescription As String
    Get
      Return InternalErrorDescription
    End Get
  End Property

  Private InternalProxy As System.Net.IWebProxy = Nothing
  Public Property Proxy As System.Net.IWebProxy
    Get
      Return InternalProxy
    End Get
    Set(value As System.Net.IWebProxy)
      InternalProxy = value
    End Set
  End Property

  Private InternalLogData As String = ""
  Public ReadOnly Property LogData As String
    Get
      Return InternalLogData
    End Get
  End Property

  Private InternalResponseStatusCode As Integer = 0
  Public ReadOnly Property ResponseStatusCode As Integer
    Get
      Return InternalResponseStatusCode
    End Get
  End Property

  Private InternalResponseStatusDescription As String = ""
  Public ReadOnly Property ResponseStatusDescription As String
    Get
      Return InternalResponseStatusDescription
    End Get
  End Property

  ''' <summary>
  ''' Nothing until the first run; afterwards it holds the headers of the most recent response,
  ''' replaced after each page's request.
  ''' </summary>
  Private InternalResponseHeaders As Dictionary(Of String, String) = Nothing
  Public ReadOnly Property ResponseHeaders As Dictionary(Of String, String)
    Get
      Return InternalResponseHeaders
    End Get
  End Property

  Private InternalResponseString As String = ""
  Public ReadOnly Property ResponseString As String
    Get
      Return InternalResponseString
    End Get
  End Property

  ''' <summary>
  ''' The response body reindented by FormatXML; text that is not XML comes back as it is.
  ''' </summary>
  Public ReadOnly Property ResponseStringFormatted As String
    Get
      Return FormatXML(InternalResponseString)
    End Get
  End Property

  Private InternalRequestURL As String = ""
  Public ReadOnly Property RequestURL As String
    Get
      Return InternalRequestURL
    End Get
  End Property

  Private InternalRequestMethod As String = ""
  Public ReadOnly Property RequestMethod As String
    Get
      Return InternalRequestMethod
    End Get
  End Property

  Private InternalRequestHeaders As Dictionary(Of String, String) = Nothing
  Public ReadOnly Property RequestHeaders As Dictionary(Of String, String)
    Get
      Return InternalRequestHeaders
    End Get
  End Property

  ''' <summary>
  ''' Replaced by a new list at the start of each run, so a reference taken before a run keeps the
  ''' earlier results. Within a page, files are added before folders.
  ''' </summary>
  Private InternalBucketItemsArrayList As New ArrayList
  Public ReadOnly Property BucketItemsArrayList As ArrayList
    Get
      Return InternalBucketItemsArrayList
    End Get
  End Property
#End Region


  Public Function ListBucket(ByVal UseSSL As Boolean, ByVal RequestEndpoint As String, ByVal BucketName As String, ByVal Delimiter As String, ByVal Prefix As String, ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String) As Boolean

    ' ListBucket is synchronous, so a second call during a run, for example from one of its own
    ' event handlers, throws here instead of sharing the fields.
    If InternalState <> 0 Then
      Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)
    End If
    KeepGoing = True

    ' A new REST object per run, given the proxy only when one was set.
    MyREST = New REST()
    If Not IsNothing(InternalProxy) Then
      MyREST.Proxy = InternalProxy
    End If

    ' Results of a previous run are cleared before the start is logged.
    InternalErrorNumber = 0
    InternalErrorDescription = ""
    InternalResponseString = ""
    InternalLogData = ""
    InternalResponseHeaders = New Dictionary(Of String, String)
    InternalBucketItemsArrayList = New ArrayList

    ' The secret key is masked in the log; every other argument is written as given.
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " starting   UseSSL=" & UseSSL & "   RequestEndpoint=" & RequestEndpoint & "   BucketName=" & BucketName & "   Delimiter=" & Delimiter & "   Prefix=" & Prefix & "   AWSAccessKeyId=" & AWSAccessKeyId & "   AWSSecretAccessKey=********" & vbNewLine
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbNewLine

    InternalState = 1
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbNewLine
    RaiseEvent StateChangedEvent()

    Dim KeyName As String
    Dim DisplayName As String

    Dim ItemObject As S3.ListBucket.BucketItemObject

    Dim IsTruncated As Boolean = False
    Dim Response As Boolean

    Dim Marker As String = ""
    ' At most 1000 keys are asked for per page, and the first page starts with an empty marker.
    Dim MaxKeys As Integer = 1000
    ' Delimiter, prefix and marker are percent-escaped so that characters such as '/' or '&' stay
    ' inside their parameter: Prefix "a b/" is sent as prefix=a%20b%2F.
    Dim RequestQuery = "?delimiter=" & Uri.EscapeDataString(Delimiter) & "&prefix=" & Uri.EscapeDataString(Prefix) & "&marker=" & Uri.EscapeDataString(Marker) & "&max-keys=" & MaxKeys
    Dim RequestMethod As String = "GET"

    While True
      ' Checked before each page, so an Abort between pages ends the run with error 1172 without
      ' making another request.
      If Not KeepGoing Then
        Response = False
        InternalErrorNumber = 1172
        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
        Exit While
      End If

      ' The URL carries no key name; the bucket and the listing query identify the request.
      Dim RequestURL As String = MyREST.BuildS3RequestURL(UseSSL, RequestEndpoint, BucketName, "", RequestQuery)
      Dim RequestHeaders As New Dictionary(Of String, String)
      ' The date is put in the headers in the "r" (RFC 1123) pattern before the dictionary goes to
      ' GetS3AuthorizationValue; Authorization itself is added only afterwards.
      RequestHeaders.Add("x-amz-date", Date.UtcNow.ToString("r"))
      Dim AuthorizationValue As String = MyREST.GetS3AuthorizationValue(RequestURL, RequestMethod, RequestHeaders, AWSAccessKeyId, AWSSecretAccessKey)
      RequestHeaders.Add("Authorization", AuthorizationValue)

      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Calling REST.MakeRequest   RequestURL=" & RequestURL & "   RequestMethod=" & RequestMethod & "   ExtraRequestHeaders=" & DictionaryToString(RequestHeaders) & vbNewLine
      Response = MyREST.MakeRequest(RequestURL, RequestMethod, RequestHeaders, "")
      ' Every response and request property is copied from the REST object after each page, so
      ' after the run they describe the last request made.
      InternalResponseStatusCode = MyREST.ResponseStatusCode
      InternalResponseStatusDescription = MyREST.ResponseStatusDescription
      InternalResponseHeaders = MyREST.ResponseHeaders
      InternalResponseString = MyREST.ResponseString
      InternalRequestURL = MyREST.RequestURL
      InternalRequestMethod = MyREST.RequestMethod
      InternalRequestHeaders = MyREST.RequestHeaders
      InternalErrorNumber = MyREST.ErrorNumber
      InternalErrorDescription = MyREST.ErrorDescription
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   GetOperation complete   ReturnValue=" & Response & "   LogData=" & vbNewLine & vbNewLine & MyREST.LogData & vbNewLine
      ' A failed request ends the run. If Abort caused it, error 1172 replaces the REST object's
      ' error and the body is dropped; otherwise the REST object's error and body are kept for the
      ' caller.
      If Response = False Then
        If Not KeepGoing Then
          InternalErrorNumber = 1172
          InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
          InternalResponseString = ""
        Else
          InternalResponseString = MyREST.ResponseString
        End If
        Exit While
      End If

      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Processing ResponseString" & vbNewLine

      ' Parsing errors are caught below and reported as error 1171 with the exception message;
      ' these include a missing element and element text that fails to convert.
      Try
      Dim xdoc As XmlDocument = New XmlDocument()
      xdoc.LoadXml(MyREST.ResponseString)
      Dim xnsm As XmlNamespaceManager = New XmlNamespaceManager(xdoc.NameTable)
      xnsm.AddNamespace("amz", "http://s3.amazonaws.com/doc/2006-03-01/")
      Dim xn As XmlNode
      Dim xnl As XmlNodeList

      'initial check, make sure ListBucketResult node exists or something wrong with the response
      xn = xdoc.SelectSingleNode("/amz:ListBucketResult", xnsm)
      ' A well-formed body without the root ListBucketResult ends the run with error 1171.
      If IsNothing(xn) Then
        InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   The ListBucketResult node does not exist in the response XML" & vbNewLine
        Response = False
        InternalErrorNumber = 1171
        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
        Exit While
      End If
      xn = xdoc.SelectSingleNode("/amz:ListBucketResult/amz:NextMarker", xnsm)
      ' When NextMarker is absent, Marker keeps its previous value unless the Contents loop below
      ' sets it.
      If IsNothing(xn) = False Then Marker = xn.InnerText
      xn = xdoc.SelectSingleNode("/amz:ListBucketResult/amz:IsTruncated", xnsm)
      ' The element text "true" or "false" is converted implicitly to Boolean; a missing
      ' IsTruncated element throws and lands in the Catch.
      IsTruncated = (xn.InnerText)

      'Process the contents nodes
      xnl = xdoc.SelectNodes("/amz:ListBucketResult/amz:Contents", xnsm)
      For Each xn1 As XmlNode In xnl
        ' Key, LastModified, ETag, Size and StorageClass are read without a null check, and their
        ' text is converted implicitly to DateTime and Long; a missing element or bad value ends
        ' the run through the Catch.
        xn = xn1.SelectSingleNode("./amz:Key", xnsm)
        KeyName = xn.InnerText

        xn = xn1.SelectSingleNode("./amz:LastModified", xnsm)
        Dim LastModified As DateTime = xn.InnerText

        xn = xn1.SelectSingleNode("./amz:ETag", xnsm)
        Dim ETag As String = xn.InnerText

        xn = xn1.SelectSingleNode("./amz:Size", xnsm)
        Dim Size As Long = xn.InnerText

        Dim OwnerId As String
        xn = xn1.SelectSingleNode("./amz:Owner/amz:ID", xnsm)
        ' Owner is optional; a Contents node without it gets an empty owner ID and name.
        If IsNothing(xn) Then
          OwnerId = ""
        Else
          OwnerId = xn.InnerText
        End If

        Dim OwnerName As String
        xn = xn1.SelectSingleNode("./amz:Owner/amz:DisplayName", xnsm)
        If IsNothing(xn) Then
          OwnerName = ""
        Else
          OwnerName = xn.InnerText
        End If

        xn = xn1.SelectSingleNode("./amz:StorageClass", xnsm)
        Dim StorageClass As String = xn.InnerText

        ' A key equal to the prefix itself, such as a placeholder "photos/" when listing with
        ' Prefix "photos/", is not added.
        If KeyName <> Prefix Then
          DisplayName = KeyName
          ' The prefix is cut from the front: key "photos/cat.jpg" (14 characters) with Prefix
          ' "photos/" (7) keeps the rightmost 7, "cat.jpg".
          If Prefix <> "" Then DisplayName = Right(DisplayName, Len(DisplayName) - Len(Prefix))

          ItemObject = New S3.ListBucket.BucketItemObject
          ItemObject.IsFolder = False
          ItemObject.BucketName = BucketName
          ItemObject.KeyName = KeyName
          ItemObject.DisplayName = DisplayName
          ItemObject.Size = Size
          ItemObject.LastModified = LastModified
          ItemObject.ETag = ETag
          ItemObject.OwnerID = OwnerId
          ItemObject.OwnerName = OwnerName
          ItemObject.StorageClass = StorageClass
          Me.InternalBucketItemsArrayList.Add(ItemObject)
        End If

        ' Without a delimiter, the marker for the next page becomes the last key of this page,
        ' overriding any NextMarker read above; with a delimiter, Marker comes only from
        ' NextMarker.
        If Delimiter = "" Then
          Marker = KeyName
        End If

      Next

      'Process the directory nodes
      xnl = xdoc.SelectNodes("/amz:ListBucketResult/amz:CommonPrefixes", xnsm)
      ' Each CommonPrefixes entry becomes a folder item; its Prefix element is read without a
      ' check, so a missing one ends the run through the Catch.
      For Each xn1 As XmlNode In xnl
        xn = xn1.SelectSingleNode("./amz:Prefix", xnsm)
        KeyName = xn.InnerText

        DisplayName = KeyName
        If Prefix <> "" Then DisplayName = Right(DisplayName, Len(DisplayName) - Len(Prefix))
        ' The trailing delimiter is cut as well: "photos/trips/" with Prefix "photos/" and
        ' Delimiter "/" becomes "trips/" and then "trips".
        DisplayName = Left(DisplayName, Len(DisplayName) - Len(Delimiter))

        ItemObject = New S3.ListBucket.BucketItemObject
        ItemObject.IsFolder = True
        ItemObject.BucketName = BucketName
        ItemObject.KeyName = KeyName
        ItemObject.DisplayName = DisplayName
        ' Size -1 marks a folder, and assigning Nothing gives LastModified the default DateTime
        ' value.
        ItemObject.Size = -1
        ItemObject.LastModified = Nothing
        ItemObject.ETag = ""
        ItemObject.OwnerID = ""
        ItemObject.OwnerName = ""
        ItemObject.StorageClass = ""
        Me.InternalBucketItemsArrayList.Add(ItemObject)

      Next
      Catch ex As Exception
        ' A body that is not XML, or lacks an element read above, ends the listing here.
        InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Processing ResponseString failed   Message=" & ex.Message & vbNewLine
        Response = False
        InternalErrorNumber = 1171
        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
        Exit While
      End Try

      'notify the developer of our progress
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BucketItemsArrayList.Count=" & InternalBucketItemsArrayList.Count & vbNewLine
      ' Raised after every parsed page before the truncation test, so the final page raises it
      ' too.
      RaiseEvent ProgressChangedEvent()

      'if there are more pages, setup for another loop
      If IsTruncated = False Then
        ' IsTruncated False means this was the last page.
        Exit While
      Else
        InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Another page exists   IsTruncated=True" & vbNewLine
        ' The next page starts after Marker, with the same delimiter, prefix and page size.
        RequestQuery = "?delimiter=" & Uri.EscapeDataString(Delimiter) & "&prefix=" & Uri.EscapeDataString(Prefix) & "&marker=" & Uri.EscapeDataString(Marker) & "&max-keys=" & MaxKeys
      End If

    End While

    ' Every Exit While leads here, whether the run finished, failed or was aborted, so State
    ' returns to 0 and StateChangedEvent fires in each of those cases.
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   ErrorNumber=" & InternalErrorNumber & "   ErrorDescription=" & InternalErrorDescription & vbNewLine
    InternalState = 0
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbNewLine
    RaiseEvent StateChangedEvent()
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " complete   Response=" & Response & vbNewLine
    ' True only when every page was fetched and parsed; otherwise False, with the error fields set
    ' by the step that stopped the loop.
    Return Response

  End Function

  ''' <summary>
  ''' Takes effect only during a run, called from another thread or from an event handler. The
  ''' request in flight is aborted when the REST object's State is 1, and clearing KeepGoing makes
  ''' the loop stop with error 1172 at its next check.
  ''' </summary>
  Public Sub Abort()
    If MyREST IsNot Nothing Then
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting ListBucket" & vbNewLine
      If MyREST.State = 1 Then MyREST.Abort()
      KeepGoing = False
    End If
  End Sub


End Class
End Namespace
