Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

Namespace S3
Module FileIcon
    Private Declare Auto Function SHGetFileInfo Lib "shell32.dll" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    Private Const SHGFI_ICON As Integer = &H100
    Private Const SHGFI_SMALLICON As Integer = &H1
    Private Const SHGFI_LARGEICON As Integer = &H0
    Private Const SHGFI_USEFILEATTRIBUTES As Integer = &H10

    Private Structure SHFILEINFO
        Public hIcon As IntPtr ' : icon
        Public iIcon As Integer ' : index of icon
        Public dwAttributes As Integer
        ''' <summary>
        ''' The fixed sizes 260 and 80 set the structure size that Marshal.SizeOf reports to the
        ''' shell for the text it writes back.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    ''' <summary>
    ''' Asks the shell for the icon of FileName and returns it as a small or large Bitmap. Any
    ''' failure is swallowed, and the function then returns Nothing.
    ''' </summary>
    <SecurityCritical()> _
    Public Function GetFileIconPrivate(ByVal FileName As String, ByVal SmallIcon As Boolean) As System.Drawing.Bitmap
        Dim MyShfileinfo As New SHFILEINFO

        MyShfileinfo.szDisplayName = New String(Chr(0), 260)
        MyShfileinfo.szTypeName = New String(Chr(0), 80)

        Dim UFlags As Integer

        ' A name containing "*" is treated as a pattern such as "*.txt". SHGFI_USEFILEATTRIBUTES
        ' lets the shell pick the icon from the extension without needing an existing file.
        If InStr(FileName, "*") > 0 Then
            UFlags = SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES
        Else
            UFlags = SHGFI_ICON
        End If

        ' The flags combine by Or: a small icon for "*.txt" uses &H111, while a large icon for a
        ' plain path uses &H100.
        If SmallIcon = True Then
            UFlags = UFlags Or SHGFI_SMALLICON
        Else
            UFlags = UFlags Or SHGFI_LARGEICON
        End If

        Try
            SHGetFileInfo(FileName, 0, MyShfileinfo, Marshal.SizeOf(MyShfileinfo), UFlags)
            'The bitmap is a copy, so the icon and the shell's handle are released here
            Using MyIcon As System.Drawing.Icon = System.Drawing.Icon.FromHandle(MyShfileinfo.hIcon)
                GetFileIconPrivate = MyIcon.ToBitmap
            End Using
            DestroyIcon(MyShfileinfo.hIcon)
        Catch ex As Exception
        End Try
    End Function
End Module
End Namespace
