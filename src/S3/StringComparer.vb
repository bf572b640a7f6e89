Imports System.Globalization

Namespace S3
''' <summary>
''' Compares strings with the given CompareInfo and CompareOptions, as SharedModule sorts the
''' x-amz- headers. It inherits System.StringComparer, so its shared members stay reachable here.
''' </summary>
Public Class StringComparer
    Inherits System.StringComparer

    Private InternalCompareInfo As CompareInfo
    Private InternalCompareOptions As CompareOptions

    Public Sub New(ByVal MyCompareInfo As CompareInfo, ByVal MyCompareOptions As CompareOptions)
        InternalCompareInfo = MyCompareInfo
        InternalCompareOptions = MyCompareOptions
    End Sub

    Public Overrides Function Compare(ByVal x As String, ByVal y As String) As Integer
        Return InternalCompareInfo.Compare(x, y, InternalCompareOptions)
    End Function

    Public Overloads Overrides Function Equals(ByVal x As String, ByVal y As String) As Boolean
        Return Compare(x, y) = 0
    End Function

    Public Overloads Overrides Function GetHashCode(ByVal obj As String) As Integer
        Return InternalCompareInfo.GetSortKey(obj, InternalCompareOptions).GetHashCode()
    End Function
End Class
End Namespace
