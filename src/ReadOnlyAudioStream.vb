''' <summary>
''' What the decoding streams share: read-only, seekable by Position over Length.
''' </summary>
Public MustInherit Class ReadOnlyAudioStream
    Inherits IO.Stream

    ''' <summary>
    ''' Seek is built on the subclass's Position and Length. Any clamping in a subclass's Position
    ''' setter therefore applies to seeks too, and the value returned is Position read back after it
    ''' is set.
    ''' </summary>
    Public Overrides Function Seek(offset As Long, origin As IO.SeekOrigin) As Long
        Select Case origin
            Case IO.SeekOrigin.Begin : Position = offset
            Case IO.SeekOrigin.Current : Position += offset
            ' An offset of 0 puts Position at Length, the end of the stream.
            Case IO.SeekOrigin.End : Position = Length + offset
        End Select
        Return Position
    End Function

    Public Overrides ReadOnly Property CanRead As Boolean = True
    Public Overrides ReadOnly Property CanSeek As Boolean = True
    Public Overrides ReadOnly Property CanWrite As Boolean = False

    Public Overrides Sub Flush()
    End Sub
    ''' <summary>
    ''' Length comes from the decoded data, so it cannot be set.
    ''' </summary>
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException
    End Sub
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Throw New NotSupportedException
    End Sub
End Class
