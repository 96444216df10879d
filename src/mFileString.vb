''' <summary>
''' Splits file names and other strings with the VB InStr and InStrRev functions. These return
''' 1-based positions and 0 when the text is not found. Path helpers build on one another: the
''' name-only helper uses the path helper, and the name-without-extension helper uses both. The
''' remaining functions cut text before or after a marker, or pull a number out of a file name.
''' </summary>
Module mFileString
    ''' <summary>
    ''' Takes everything after the last dot, so "a.b.mp3" gives "mp3". A name with no dot gives "".
    ''' </summary>
    Function GetFileExtension(ByRef name As String) As String
        Dim p As Integer
        p = InStrRev(name, ".")
        If p = 0 Then Return ""
        Return Right(name, Len(name) - p)
    End Function

    ''' <summary>
    ''' With no backslash the name has no path, so an empty string comes back.
    ''' </summary>
    Function GetFilePath(ByRef name As String) As String
        Dim p As Integer
        p = InStrRev(name, "\")
        If p = 0 Then Return ""
        Return Left(name, p - 1)
    End Function

    ''' <summary>
    ''' Adds back the separator's length before cutting. For "C:\m\a.mp3", the path "C:\m" becomes 5
    ''' characters with "\", and the 10-character name leaves "a.mp3".
    ''' </summary>
    Function GetFileNameOnly(ByRef name As String) As String
        Dim path As String = GetFilePath(name)
        If Len(path) Then path = path + "\"
        Return Right(name, Len(name) - Len(path))
    End Function

    ''' <summary>
    ''' Cuts at the last dot, so "a.b.mp3" gives "a.b". A name with no dot comes back whole.
    ''' </summary>
    Function GetFileNameWOExtension(ByRef name As String) As String
        Return GetBeforeStringRev(GetFileNameOnly(name), ".")
    End Function

    Function GetBeforeString(ByRef name As String, ByRef [Char] As String) As String
        Dim p As Integer
        p = InStr(name, [Char])
        If p = 0 Then Return name
        Return Left(name, p - 1)
    End Function
    Function GetBeforeStringRev(ByRef name As String, ByRef [Char] As String) As String
        Dim p As Integer
        p = InStrRev(name, [Char])
        If p = 0 Then Return name
        Return Left(name, p - 1)
    End Function

    ''' <summary>
    ''' Works through the caller's variable with ByRef. For "a,b,c" with ",", it returns "a" and the
    ''' variable becomes "b,c". When the marker is missing it returns "" and leaves the variable
    ''' unchanged.
    ''' </summary>
    Function GetBeforeStringModify(ByRef name As String, ByRef [Char] As String) As String
        Dim p As Integer
        p = InStr(name, [Char])
        If p = 0 Then Return ""
        Dim r As String = Left(name, p - 1)
        name = name.Remove(0, r.Count + 1)
        Return r
    End Function

    Function GetAfterString(ByRef name As String, ByRef [Char] As String) As String
        Dim p As Integer
        p = InStr(name, [Char])
        If p = 0 Then Return ""
        ' For "key=val" with "=", p is 4 and 4 characters are removed, leaving "val".
        Return name.Remove(0, p + [Char].Length - 1)
    End Function

    Function GetAfterStringRev(ByRef name As String, ByRef [Char] As String) As String
        Dim p As Integer
        p = InStrRev(name, [Char])
        If p = 0 Then Return ""
        Return name.Remove(0, p + [Char].Length - 1)
    End Function

    ''' <summary>
    ''' "Track07.mp3" gives "Track07", passes the case-insensitive "track" test, and the last two
    ''' characters "07" give 7.
    ''' </summary>
    Function GetTrackNoInString(ByRef name As String) As Integer
        Dim r As String = GetBeforeString(name, ".")
        If LCase(Left(r, 5)) <> "track" Then Return 0
        r = Right(r, 2)
        If r = "" Then Return 0
        Return Val(r)
    End Function

    ''' <summary>
    ''' FirstStr is found with the 0-based IndexOf and LastString with the 1-based InStrRev.
    ''' Subtracting 1 turns the InStrRev position into a 0-based index, so "[abc]" with "[" and "]"
    ''' gives a start of 1 and a length of 5 - 1 - 1 = 3, which is "abc".
    ''' </summary>
    Function GetStringBetweenTwoString(ByRef name As String, FirstStr As String, LastString As String) As String
        Dim p As Integer = name.IndexOf(FirstStr)
        Dim p2 As Integer = InStrRev(name, LastString)
        If p = -1 Then Return ""
        If p2 = -1 Then Return ""
        If Not p2 > p + FirstStr.Length Then Return ""
        Return name.Substring(p + FirstStr.Length, p2 - (p + FirstStr.Length) - 1)
    End Function

    Function GetAlbumnImageNoInString(ByRef name As String, ByRef MatchString As String) As Integer
        Dim r As String = GetBeforeString(name, ".")
        ' MatchString must begin the text before the first dot, otherwise the result is 0.
        If InStr(r, MatchString) <> 1 Then Return 0
        ' The last four characters before the first dot become the number, so "cover0012.jpg"
        ' gives 12. Val turns non-digits into 0, so "cover1.jpg" gives 0.
        r = Right(r, 4)
        If r = "" Then Return 0
        Return Val(r)
    End Function
End Module
