Imports System.IO

Namespace S3
''' <summary>
''' File operations for CalculateHash, Download and EncryptDecrypt. With AllowWin32 on Windows, a
''' path is handed to Win32 in its long-path form (\\?\ before the full path) so long paths open;
''' elsewhere paths pass as they are.
''' </summary>
Public Class FileSystemCaller
    Private InternalAllowWin32 As Boolean

    Public Sub New(ByVal AllowWin32 As Boolean)
        InternalAllowWin32 = AllowWin32
    End Sub

    Private Function GetPath(ByVal Name As String) As String
        If InternalAllowWin32 AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Not Name.StartsWith("\\?\") Then
            Return "\\?\" & Path.GetFullPath(Name)
        End If
        Return Name
    End Function

    Public Function FileOpenRead(ByVal Name As String) As FileStream
        Return File.OpenRead(GetPath(Name))
    End Function

    Public Function FileOpen(ByVal Name As String, ByVal Mode As FileMode) As FileStream
        Return New FileStream(GetPath(Name), Mode, FileAccess.Write)
    End Function

    Public Function FileOpen(ByVal Name As String, ByVal Mode As FileMode, ByVal Access As FileAccess, ByVal Share As FileShare) As FileStream
        Return New FileStream(GetPath(Name), Mode, Access, Share)
    End Function

    Public Function FileExists(ByVal Name As String) As Boolean
        Return File.Exists(GetPath(Name))
    End Function

    Public Sub FileDelete(ByVal Name As String)
        File.Delete(GetPath(Name))
    End Sub

    Public Function FileInfoLength(ByVal Name As String) As Long
        Return New FileInfo(GetPath(Name)).Length
    End Function
End Class
End Namespace
