Imports System.IO

Namespace S3
''' <summary>
''' A read-only view of at most PartLength bytes of the wrapped stream, from its current position.
''' Reading moves the wrapped stream forward.
''' </summary>
Public Class PartStreamWrapper
    Inherits Stream

    Private InternalStream As Stream
    Private InternalLength As Long
    Private InternalPosition As Long = 0

    Public Sub New(ByVal WrappedStream As Stream, ByVal PartLength As Long)
        InternalStream = WrappedStream
        InternalLength = Math.Min(PartLength, WrappedStream.Length - WrappedStream.Position)
    End Sub

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim BytesRead As Integer = InternalStream.Read(buffer, offset, CInt(Math.Min(count, InternalLength - InternalPosition)))
        InternalPosition += BytesRead
        Return BytesRead
    End Function

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return InternalLength
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return InternalPosition
        End Get
        Set(ByVal value As Long)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides Sub Flush()
    End Sub

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Throw New NotSupportedException()
    End Sub
End Class
End Namespace
