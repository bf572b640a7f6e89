Imports Xunit
Imports SydaRex.S3

''' <summary>A bucket of 1001 keys, more than one page of 1000, made once for the listing tests.</summary>
Public Class BucketOf1001Keys
    Public ReadOnly BucketName As String = NewBucket()

    Public Sub New()
        For i As Integer = 0 To 1000
            PutObject(BucketName, "key" & i.ToString("0000"), "")
        Next
    End Sub
End Class

Public Class ListBucketTests
    Implements IClassFixture(Of BucketOf1001Keys)

    Private ReadOnly LargeBucket As String

    Public Sub New(ByVal Fixture As BucketOf1001Keys)
        LargeBucket = Fixture.BucketName
    End Sub

    Private Shared Function NewListBucket() As ListBucket
        Dim MyList As New ListBucket
        MyList.Proxy = Proxy()
        Return MyList
    End Function

    <Fact>
    Public Sub EveryPageIsListedAndEveryKeyOnce()
        Dim MyList As ListBucket = NewListBucket()
        Assert.True(MyList.ListBucket(False, "s3.amazonaws.com", LargeBucket, "", "", Id, Secret), MyList.ErrorDescription)
        Dim Keys As New List(Of String)
        For Each Item As ListBucket.BucketItemObject In MyList.BucketItemsArrayList
            Keys.Add(Item.KeyName)
        Next
        Assert.Equal(1001, Keys.Count)
        Assert.Equal(1001, New HashSet(Of String)(Keys).Count)
    End Sub

    <Fact>
    Public Sub ADelimiterGivesFilesAndFoldersUnderThePrefix()
        Dim BucketName As String = NewBucket()
        For Each KeyName As String In {"photos/", "photos/a.jpg", "photos/2020/b.jpg", "photos/2021/c.jpg", "other.txt"}
            PutObject(BucketName, KeyName, "x")
        Next
        Dim MyList As ListBucket = NewListBucket()
        Assert.True(MyList.ListBucket(False, "s3.amazonaws.com", BucketName, "/", "photos/", Id, Secret), MyList.ErrorDescription)
        Dim Items As New Dictionary(Of String, ListBucket.BucketItemObject)
        For Each Item As ListBucket.BucketItemObject In MyList.BucketItemsArrayList
            Items.Add(Item.DisplayName, Item)
        Next
        Assert.Equal({"2020", "2021", "a.jpg"}, Items.Keys.OrderBy(Function(Name) Name))
        Assert.False(Items("a.jpg").IsFolder)
        Assert.Equal("photos/a.jpg", Items("a.jpg").KeyName)
        Assert.Equal(1, Items("a.jpg").Size)
        Assert.True(Items("2020").IsFolder)
        Assert.Equal("photos/2020/", Items("2020").KeyName)
        Assert.Equal(-1, Items("2020").Size)
    End Sub

    <Fact>
    Public Sub AMissingBucketGivesRESTsErrorAnd404()
        Dim MyList As ListBucket = NewListBucket()
        Assert.False(MyList.ListBucket(False, "s3.amazonaws.com", "sydarex-missing-bucket", "", "", Id, Secret))
        Assert.Equal(1003, MyList.ErrorNumber)
        Assert.Equal(404, MyList.ResponseStatusCode)
        Assert.Contains("NoSuchBucket", MyList.ResponseString)
    End Sub

    <Fact>
    Public Sub AbortFromProgressChangedGivesFalseAnd1172()
        Dim MyList As ListBucket = NewListBucket()
        AddHandler MyList.ProgressChangedEvent, Sub() MyList.Abort()
        Assert.False(MyList.ListBucket(False, "s3.amazonaws.com", LargeBucket, "", "", Id, Secret))
        Assert.Equal(1172, MyList.ErrorNumber)
        Assert.Equal(1000, MyList.BucketItemsArrayList.Count)
    End Sub
End Class
