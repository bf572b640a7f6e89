Imports System.IO
Imports Xunit
Imports SydaRex.S3

Public Class EncryptDecryptTests
    Const SecretKey As String = "AAECAwQFBgcICQoLDA0ODxAREhMUFRYX"
    Const InitializationVector As String = "AQIDBAUGBwg="

    <Fact>
    Public Sub KeyAndInitializationVectorAreBase64OfTripleDESSizes()
        Dim MyCrypt As New EncryptDecrypt
        Assert.Equal(24, Convert.FromBase64String(MyCrypt.CreateSecretKey()).Length)
        Assert.Equal(8, Convert.FromBase64String(MyCrypt.CreateInitializationVector()).Length)
    End Sub

    <Fact>
    Public Sub AStringComesBackAfterEncryptThenDecrypt()
        Dim MyCrypt As New EncryptDecrypt
        Dim Encrypted As String = MyCrypt.EncryptTripleDESFromString("Grüße aus dem Süden", SecretKey, InitializationVector)
        Assert.NotEqual("", Encrypted)
        Assert.DoesNotContain("Grüße", MyCrypt.LogData)
        Assert.Equal("Grüße aus dem Süden", MyCrypt.DecryptTripleDESFromString(Encrypted, SecretKey, InitializationVector))
        Assert.DoesNotContain("Grüße", MyCrypt.LogData)
    End Sub

    <Fact>
    Public Sub AFileOfSeveralChunksComesBackAfterEncryptThenDecrypt()
        Dim Clear() As Byte = PatternBytes(600000)
        Dim Source As String = NewFile(Clear), Encrypted As String = NewName(), Decrypted As String = NewName()
        Dim MyCrypt As New EncryptDecrypt
        Assert.True(MyCrypt.EncryptTripleDESFromFile(Source, Encrypted, SecretKey, InitializationVector))
        Assert.NotEqual(Clear, File.ReadAllBytes(Encrypted))
        Assert.True(MyCrypt.DecryptTripleDESFromFile(Encrypted, Decrypted, SecretKey, InitializationVector))
        Assert.Equal(Clear, File.ReadAllBytes(Decrypted))
    End Sub

    <Fact>
    Public Sub AnExistingDestinationGivesFalseAnd1007()
        Dim Destination As String = NewFile(New Byte() {1, 2, 3})
        Dim MyCrypt As New EncryptDecrypt
        Assert.False(MyCrypt.EncryptTripleDESFromFile(NewFile(PatternBytes(10)), Destination, SecretKey, InitializationVector))
        Assert.Equal(1007, MyCrypt.ErrorNumber)
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Destination))
    End Sub

    <Fact>
    Public Sub DecryptingWithTheWrongKeyGivesNothingAnd1161()
        Dim MyCrypt As New EncryptDecrypt
        Dim Encrypted As String = MyCrypt.EncryptTripleDESFromString("secret text", SecretKey, InitializationVector)
        Assert.Equal("", MyCrypt.DecryptTripleDESFromString(Encrypted, "GBcWFRQTEhEQDw4NDAsKCQgHBgUEAwIB", InitializationVector))
        Assert.Equal(1161, MyCrypt.ErrorNumber)
        Dim EncryptedFile As String = NewName()
        Assert.True(MyCrypt.EncryptTripleDESFromFile(NewFile(PatternBytes(1000)), EncryptedFile, SecretKey, InitializationVector))
        Assert.False(MyCrypt.DecryptTripleDESFromFile(EncryptedFile, NewName(), "GBcWFRQTEhEQDw4NDAsKCQgHBgUEAwIB", InitializationVector))
        Assert.Equal(1161, MyCrypt.ErrorNumber)
    End Sub

    <Fact>
    Public Sub AKeyThatIsNotBase64GivesFalseAnd1151AndFreesTheInstance()
        Dim MyCrypt As New EncryptDecrypt
        Assert.False(MyCrypt.EncryptTripleDESFromFile(NewFile(PatternBytes(10)), NewName(), "not a key", InitializationVector))
        Assert.Equal(1151, MyCrypt.ErrorNumber)
        Assert.Equal(0, MyCrypt.State)
    End Sub

    <Fact>
    Public Sub AbortFromProgressChangedGivesFalse1008AndNoDestination()
        Dim Destination As String = NewName()
        Dim MyCrypt As New EncryptDecrypt
        AddHandler MyCrypt.ProgressChangedEvent, Sub() MyCrypt.Abort()
        Assert.False(MyCrypt.EncryptTripleDESFromFile(NewFile(PatternBytes(600000)), Destination, SecretKey, InitializationVector))
        Assert.Equal(1008, MyCrypt.ErrorNumber)
        Assert.False(File.Exists(Destination))
    End Sub
End Class
