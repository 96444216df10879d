''' <summary>
''' Parses an HTTP Range header value such as "bytes=100-199" into a start and a last byte position.
''' Small shared helpers trim whitespace and take either a fixed literal or a run of leading decimal
''' digits off the front of the text. ParseHTMLRangeValue chains them in the order "bytes", "=",
''' optional start digits, "-", optional last digits, passing the shrinking remainder along by
''' reference.
''' </summary>
Public Class HTMLParser
    ''' <summary>
    ''' Unlike GetDigit, this neither trims nor changes InStr, and when there is no leading digit it
    ''' returns False and leaves both ByRef outputs untouched.
    ''' </summary>
    Private Shared Function GetDigitOnly(InStr As String, ByRef RemainStr As String, ByRef ResultValue As Long) As Boolean
        Dim digits As String = ""
        For i As Integer = 0 To InStr.Count - 1
            Dim ch As Char = InStr.Chars(i)
            If Char.IsDigit(ch) Then
                digits = digits & CType(ch, String)
            Else
                Exit For
            End If
        Next
        If digits.Count <> 0 Then
            RemainStr = InStr.Remove(0, digits.Count)
            ResultValue = Val(digits)
            Return True
        Else
            Return False
        End If
    End Function
    Private Shared Function GetDigit(ByRef InStr As String, ByRef ResultValue As Long) As Boolean
        ' The trim is written back to the caller even when no digit follows and False is returned.
        InStr = InStr.Trim()
        Dim digits As String = ""
        For i As Integer = 0 To InStr.Count - 1
            Dim ch As Char = InStr.Chars(i)
            If Char.IsDigit(ch) Then
                digits = digits & CType(ch, String)
            Else
                Exit For
            End If
        Next
        If digits.Count <> 0 Then
            InStr = InStr.Remove(0, digits.Count)
            ResultValue = Val(digits)
            Return True
        Else
            Return False
        End If
    End Function
    Private Shared Function GetLiteral(ByRef InStr As String, Literal As String) As Boolean
        InStr = InStr.TrimStart()
        If InStr.StartsWith(Literal) = False Then
            Return False
        End If
        InStr = InStr.Remove(0, Literal.Count)
        Return True
    End Function
    Public Shared Function ParseHTMLRangeValue(Instr As String, ByRef StartValue As Long, ByRef LastValue As Long) As Boolean
        'bytes=0-
        ' bytes=start-last
        If GetLiteral(Instr, "bytes") = False Then
            Return False
        End If
        If GetLiteral(Instr, "=") = False Then
            Return False
        End If
        ' These defaults cover missing numbers, so "bytes=0-" yields 0 and Long.MaxValue and
        ' "bytes=-500" yields 0 and 500. Any text after the last digits is ignored.
        StartValue = 0
        LastValue = Long.MaxValue
        GetDigit(Instr, StartValue)
        If GetLiteral(Instr, "-") = False Then
            Return False
        End If
        GetDigit(Instr, LastValue)
        Return True
    End Function
End Class
