Imports System.IO
Imports System.Text

''' <summary>
''' Reads a cue sheet: its REM comments, its FILE and each TRACK's TITLE and INDEX 01. The sheet
''' is read as UTF-8 when it is valid UTF-8, otherwise in the system's ANSI/DBCS code page.
''' </summary>
Public Class CueSheetParser
    Public Class TalvirenCueSheetItem_type
        Public Title As String
        ' Seconds from the start of the audio file.
        Public StartTime As Double
        ' The next track's StartTime, or the end of the audio for the last track.
        Public LastTime As Double
        Public Duration As Double
    End Class

    ' One item a TRACK, with Title and StartTime; album-level (CD-Text) lines are not tracks.
    Public Tracks As New List(Of TalvirenCueSheetItem_type)
    ' The text after each REM, e.g. "DATE 1998".
    Public Comments As String() = {}

    Private CueFilename As String
    Private AudioFilename As String

    Public Sub New(CueFilename As String)
        Me.CueFilename = CueFilename
        Dim bytes As Byte() = File.ReadAllBytes(CueFilename)
        Dim text As String
        Try
            text = New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF))
        Catch ex As DecoderFallbackException
            text = Encoding.Default.GetString(bytes)
        End Try

        Dim rems As New List(Of String)
        Dim track As TalvirenCueSheetItem_type = Nothing
        For Each rawLine In text.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim line As String = rawLine.Trim
            Dim keyword As String = GetBeforeString(line, " ").ToUpperInvariant
            Dim rest As String = GetAfterString(line, " ").Trim
            Select Case keyword
                Case "REM"
                    rems.Add(rest)
                Case "FILE"
                    ' FILE "name" WAVE: the name is in quotes, or the first word.
                    If rest.StartsWith("""") Then
                        AudioFilename = GetBeforeString(rest.Substring(1), """")
                    Else
                        AudioFilename = GetBeforeString(rest, " ")
                    End If
                Case "TRACK"
                    track = New TalvirenCueSheetItem_type
                    Tracks.Add(track)
                Case "TITLE"
                    If track IsNot Nothing Then track.Title = Unquote(rest)
                Case "INDEX"
                    ' INDEX 01 mm:ss:ff, 75 frames a second.
                    If track IsNot Nothing AndAlso GetBeforeString(rest, " ") = "01" Then
                        Dim t As String() = GetAfterString(rest, " ").Trim.Split(":"c)
                        track.StartTime = Val(t(0)) * 60 + Val(t(1)) + Val(t(2)) / 75
                    End If
            End Select
        Next
        Comments = rems.ToArray
    End Sub

    Private Shared Function Unquote(s As String) As String
        If s.Length >= 2 AndAlso s.StartsWith("""") AndAlso s.EndsWith("""") Then Return s.Substring(1, s.Length - 2)
        Return s
    End Function

    ''' <summary>
    ''' The value of the first REM comment whose key matches (case-insensitive), e.g. "date" gives
    ''' "1998" for REM DATE 1998; "" when there is none.
    ''' </summary>
    Public Function MatchComment(Key As String) As String
        For Each c In Comments
            If String.Equals(GetBeforeString(c, " "), Key, StringComparison.OrdinalIgnoreCase) Then
                Return Unquote(GetAfterString(c, " ").Trim)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The tracks with their start, end and length in seconds; AudioDuration is the length of
    ''' the audio file, which ends the last track.
    ''' </summary>
    Public Function GetTalvirenCueSheetResult(AudioDuration As Double) As List(Of TalvirenCueSheetItem_type)
        Dim result As New List(Of TalvirenCueSheetItem_type)
        For i = 0 To Tracks.Count - 1
            Dim item As New TalvirenCueSheetItem_type
            item.Title = Tracks(i).Title
            item.StartTime = Tracks(i).StartTime
            item.LastTime = If(i + 1 < Tracks.Count, Tracks(i + 1).StartTime, AudioDuration)
            item.Duration = item.LastTime - item.StartTime
            result.Add(item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The freedb/CDDB disc ID, as 8 hex digits, from the track offsets (with the 2-second
    ''' lead-in) and the length of the WAV or FLAC file that the sheet's FILE line names.
    ''' </summary>
    Public Function CalculateCDDBdiscID() As String
        Dim audio As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(CueFilename)), AudioFilename)
        Dim audioDuration As Double
        If GetFileExtension(audio).ToUpperInvariant = "WAV" Then
            Dim wav As New WavBasicFormatReader
            wav.ReadHeaderFormat(audio)
            audioDuration = wav.Duration
        Else
            Dim flac As New FlacBasicFormatReader
            flac.ReadMetadata(audio)
            audioDuration = flac.Duration
        End If

        Dim n As Integer = 0
        For Each t In Tracks
            ' Sum of the decimal digits of each track's start in whole seconds.
            Dim s As Integer = CInt(Math.Floor(t.StartTime)) + 2
            While s > 0
                n += s Mod 10
                s \= 10
            End While
        Next
        Dim discSeconds As Integer = CInt(Math.Floor(audioDuration)) - CInt(Math.Floor(Tracks(0).StartTime))
        Return (((n Mod 255) << 24) Or (discSeconds << 8) Or Tracks.Count).ToString("x8")
    End Function
End Class
