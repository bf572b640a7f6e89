Imports System.IO

''' <summary>Files the tests make for themselves, in a folder of their own under the temp path.</summary>
Public Module TestFiles
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "SydaRexTests-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>Length bytes where byte i is i Mod 251.</summary>
    Public Function PatternBytes(ByVal Length As Integer) As Byte()
        Dim Bytes(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            Bytes(i) = CByte(i Mod 251)
        Next
        Return Bytes
    End Function

    Public Function NewFile(ByVal Bytes() As Byte) As String
        Dim Name As String = NewName()
        File.WriteAllBytes(Name, Bytes)
        Return Name
    End Function

    Public Function NewName() As String
        Return Path.Combine(Folder, Guid.NewGuid().ToString("N"))
    End Function
End Module
