''' <summary>
''' Assigns numbered network IDs to local filenames and resolves those IDs back to the filename,
''' keeping only a bounded list of recent pairs. GetNewNetworkID trims the list, increments the
''' shared counter and then records the pair, so the first ID handed out is "MUSIC/ID_1.ext". The
''' lookups parse the number after NetworkFilenamIDPrefix and search the list from the newest entry
''' back.
''' </summary>
Public Class TCPFileTransferNetworkIDManager
    Public Class NetworkFilenameList_type
        Public OrgFilename As String
        Public NetworkFilenameIndexNo As Integer
        Public Sub New(orgFname As String, indexNo As Integer)
            OrgFilename = orgFname
            NetworkFilenameIndexNo = indexNo
        End Sub
    End Class

    Private orgFilenameList As List(Of NetworkFilenameList_type)
    Private Const MaxorgFilenameDicCount As Integer = 100
    Private NetworkFileIndexNo As UInteger = 0UI
    Public NetworkFilenamIDPrefix As String = "MUSIC/ID_"

    Private Sub RemoveOld()
        ' With 101 or fewer entries nothing is removed, and with 102 the loop runs once. With one
        ' add after each call, the list therefore settles at 102 entries.
        If orgFilenameList.Count > MaxorgFilenameDicCount - 1 Then
            For i As Integer = 0 To (orgFilenameList.Count - MaxorgFilenameDicCount - 1) - 1
                orgFilenameList.RemoveAt(0)
            Next
        End If
    End Sub

    Public Function FindOrgFilenameByIndexNo(IndexNo As Integer) As String
        ' Searching from the end returns the newest match, and an evicted or unknown number gives
        ' Nothing.
        For i As Integer = orgFilenameList.Count - 1 To 0 Step -1
            If orgFilenameList(i).NetworkFilenameIndexNo = IndexNo Then
                Return orgFilenameList(i).OrgFilename
            End If
        Next
        Return Nothing
    End Function


    Public Function FindOrgFilenameByNetworkID(NetID As String) As String
        Dim idx As UInteger = ConvertNetwokIDtoIndex(NetID)
        ' Numbering starts at 1, so the 0 returned for a wrong prefix means not found.
        If idx = 0 Then Return Nothing
        Return FindOrgFilenameByIndexNo(idx)
    End Function

    Public Function GetNewNetworkID(Filename As String) As String
        RemoveOld()
        NetworkFileIndexNo += 1UI
        orgFilenameList.Add(New NetworkFilenameList_type(Filename, NetworkFileIndexNo))
        Return $"MUSIC/ID_{NetworkFileIndexNo}.{GetFileExtension(Filename)}"

    End Function

    Function GetFileExtension(ByRef name As String) As String
        Dim pos As Integer
        ' Point where extension begins.
        pos = InStrRev(name, ".")
        If pos = 0 Then ' Is there a period?
            Return ""
        Else
            Return Right(name, Len(name) - pos)
        End If
    End Function
    Public Function ConvertIndexToNetworkID(indexNo As Integer)
        Return $"{NetworkFilenamIDPrefix}{indexNo}"
    End Function
    Private Function ConvertNetwokIDtoIndex(NetID As String) As UInteger
        If NetID.StartsWith(NetworkFilenamIDPrefix) = False Then Return Nothing
        ' Val stops at the first non-numeric character, so "MUSIC/ID_12.mp3" gives 12.
        Return Val(NetID.Remove(0, NetworkFilenamIDPrefix.Count))
    End Function

    Sub New()
        orgFilenameList = New List(Of NetworkFilenameList_type)

    End Sub

End Class
