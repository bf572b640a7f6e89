Imports Xunit
Imports SydaRex.S3

Public Class CalculateHashTests
    ' 3,000,000 bytes where byte i is i Mod 251; the digests were computed outside the project.
    Private Shared ReadOnly PatternFile As String = NewFile(PatternBytes(3000000))

    <Fact>
    Public Sub DigestsOfAWholeFile()
        Dim MyHash As New CalculateHash
        Assert.Equal("2FvCMljPTsIHlj+fLwLDjQ==", MyHash.CalculateMD5FromFile(PatternFile))
        Assert.Equal("d85bc23258cf4ec207963f9f2f02c38d", MyHash.CalculateETagFromFile(PatternFile))
        Assert.Equal("4d3870d4655ed773027a713ea136507d22e076248e0e9cc920a996039653b76f", MyHash.CalculateSHA256FromFile(PatternFile))
        Assert.Equal("186e3327ed973bf528e06d89a0759d8053bd91e67ef0efaf71741b96a980ddb3", MyHash.CalculateSHA256TreeHashFromFile(PatternFile))
        Assert.Equal("52a00754b8a2a71cc0167b2cba857c8e-3", MyHash.CalculateMultipartETagFromFile(PatternFile, 1048576))
        Assert.Equal("7e4696ef25d5faececd853ce5e2a233b-1", MyHash.CalculateMultipartETagFromFile(NewFile(PatternBytes(1)), 1048576))
    End Sub

    <Fact>
    Public Sub DigestsOfAByteRange()
        Dim MyHash As New CalculateHash
        Assert.Equal("VLyrOF03TogBdsd9gdfajQ==", MyHash.CalculateMD5FromFile(PatternFile, 10, 19))
        Assert.Equal("54bcab385d374e880176c77d81d7da8d", MyHash.CalculateETagFromFile(PatternFile, 10, 19))
        Assert.Equal("c3a3674842d925c4a400b5b98383f894363e98bf1d328bba0dcf44852ae9a0e2", MyHash.CalculateSHA256FromFile(PatternFile, 10, 19))
        Assert.Equal("c0c7364d3386a8ce75b3336dc1572feb03ceb69c649a958a26128d0234a60adc", MyHash.CalculateSHA256TreeHashFromFile(PatternFile, 0, 1499999))
    End Sub

    <Fact>
    Public Sub DigestsOfAStringAreThoseOfItsUTF8Bytes()
        Dim MyHash As New CalculateHash
        Assert.Equal("7QwizBEO3hIyeFGGPAeBOA==", MyHash.CalculateMD5FromString("héllo wörld"))
        Assert.Equal("ed0c22cc110ede12327851863c078138", MyHash.CalculateETagFromString("héllo wörld"))
        Assert.Equal("a1003f7d04a4115711d0b48a2eaf1359ce565d2d2a6fd65098dfcffadeeef59f", MyHash.CalculateSHA256FromString("héllo wörld"))
    End Sub

    <Fact>
    Public Sub AMissingFileGivesNothingAnd1007WithItsDescription()
        Dim MyHash As New CalculateHash
        Assert.Equal("", MyHash.CalculateMD5FromFile(NewName()))
        Assert.Equal(1007, MyHash.ErrorNumber)
        Assert.StartsWith("Opening a file failed.   Message=", MyHash.ErrorDescription)
        Assert.Equal("", MyHash.CalculateSHA256TreeHashFromFile(NewName()))
        Assert.Equal(1007, MyHash.ErrorNumber)
        Assert.Equal("", MyHash.CalculateMultipartETagFromFile(NewName(), 1048576))
        Assert.Equal(1007, MyHash.ErrorNumber)
        Assert.Equal(0, MyHash.State)
    End Sub

    <Fact>
    Public Sub ARangeOutsideTheFileGivesNothingAnd1009()
        Dim MyHash As New CalculateHash
        Assert.Equal("", MyHash.CalculateETagFromFile(PatternFile, 0, 3000000))
        Assert.Equal(1009, MyHash.ErrorNumber)
        Assert.Equal("", MyHash.CalculateMD5FromFile(PatternFile, -1, 9))
        Assert.Equal(1009, MyHash.ErrorNumber)
    End Sub

    <Fact>
    Public Sub AbortFromProgressChangedGivesNothingAnd1008()
        Dim MyHash As New CalculateHash
        AddHandler MyHash.ProgressChangedEvent, Sub() MyHash.Abort()
        Assert.Equal("", MyHash.CalculateSHA256FromFile(PatternFile))
        Assert.Equal(1008, MyHash.ErrorNumber)
        Assert.Equal(0, MyHash.State)
        Assert.Equal("", MyHash.CalculateMultipartETagFromFile(PatternFile, 1048576))
        Assert.Equal(1008, MyHash.ErrorNumber)
    End Sub

    <Fact>
    Public Sub ACallWhileAnOperationRunsThrows()
        Dim MyHash As New CalculateHash
        Dim Thrown As Exception = Nothing
        AddHandler MyHash.ProgressChangedEvent, Sub()
                                                    If Thrown Is Nothing Then Thrown = Record.Exception(Sub() MyHash.CalculateETagFromString("x"))
                                                End Sub
        MyHash.CalculateMD5FromFile(PatternFile)
        Assert.Contains("An operation is in progress", Thrown.Message)
    End Sub
End Class
