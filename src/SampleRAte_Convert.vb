''' <summary>
''' Two streaming resamplers convert blocks of samples from one rate to another: one uses a windowed
''' sinc and the other a four-point Catmull-Rom spline. Both append each incoming block to a stored
''' input buffer that persists across Calc calls. Stored input is shifted one sample at a time into
''' a fixed history window whenever a fractional position reaches 1. One output is produced per slot
''' of the caller's output array, and the position advances by input rate over output rate each
''' time. Consumed input is trimmed after every call, so the next block continues where the last one
''' stopped.
''' </summary>
Public Class Sinc_Interpolator
    Public cutoffFrequency As Integer   'Hz
    Public windowSize As Integer      'number of multiply accumulates required per calc [should be even number]

    Private InputRate As Integer
    ''' <summary>
    ''' Holds windowSize+1 entries, one per tap from -windowSize\2 to windowSize\2 when windowSize
    ''' is even; the oldest sample is at index 0.
    ''' </summary>
    Private SampleData() As Double
    Private CurrentSamplePos As Double
    Private OneInputSampleRatio As Double
    Private gainCorrectionFactor As Double
    Private StoredInputBuffer() As Double

    Private Sub ClearSampledata()
        Array.Clear(SampleData, 0, SampleData.Count)
        ' Starting at 1 makes the first Calc shift in one input sample before it computes the
        ' first output.
        CurrentSamplePos = 1
    End Sub
    Private Sub InsertNewOneData(NewData As Double)
        ' Slides the history left by one, discarding the oldest sample so the newest can go in the
        ' last slot.
        Array.Copy(SampleData, 1, SampleData, 0, SampleData.Count - 1)
        SampleData(SampleData.Count - 1) = NewData
    End Sub
    Private Sub AddToStoredInputData(ByRef AddData() As Double)
        If StoredInputBuffer Is Nothing Then
            ' ReDim Preserve on an unallocated array simply allocates it at the block's length.
            ReDim Preserve StoredInputBuffer(AddData.Count - 1)
            Array.Copy(AddData, StoredInputBuffer, AddData.Count)
        Else
            Dim x As Integer = StoredInputBuffer.Count
            ReDim Preserve StoredInputBuffer(StoredInputBuffer.Count + AddData.Count - 1)
            ' Appends the new block after the x samples still held from earlier calls.
            Array.ConstrainedCopy(AddData, 0, StoredInputBuffer, x, AddData.Count)
        End If
    End Sub
    Private Sub RemoveStoredInputData(HowMany As Integer)
        Array.Copy(StoredInputBuffer, HowMany, StoredInputBuffer, 0, StoredInputBuffer.Count - HowMany)
        ' When HowMany equals the stored count, this leaves an empty array rather than Nothing, so
        ' the next append takes the Else path.
        ReDim Preserve StoredInputBuffer(StoredInputBuffer.Count - HowMany - 1)
    End Sub
    Public Sub Clear()
        ClearSampledata()
        StoredInputBuffer = Nothing
    End Sub

    Public Sub Calc(ByRef InputData() As Double, ByRef OutputData() As Double)
        Dim InputReadPos As Long = 0
        AddToStoredInputData(InputData)

        ' Each output advances CurrentSamplePos by the rate ratio. For each whole step it reaches,
        ' one stored input sample is shifted into the window, so stored input must cover every such
        ' step or the read index runs past the buffer.
        For s As Integer = 0 To OutputData.Count - 1  'go over each output waveform
            ' For 44100 to 48000 the ratio is about 0.919. Starting at 1, one sample is shifted
            ' and pos becomes 0. The next output shifts nothing at 0.919. The one after reaches
            ' 1.838, shifts one sample and uses 0.838.
            Do While CurrentSamplePos >= 1
                CurrentSamplePos -= 1
                InsertNewOneData(StoredInputBuffer(CInt(InputReadPos)))
                InputReadPos += 1
            Loop

            Dim inc As Integer = 0
            Dim Windowd As Double, Sinced As Double
            Dim SinceInput As Double
            Dim Accumd As Double = 0
            For t As Integer = -windowSize \ 2 To windowSize \ 2  'Calc/add the (all) output waveform(s) for that sample
                ' Tap t is paired with SampleData(t + windowSize\2), so this is the distance from
                ' the fractional read point to that sample.
                SinceInput = (t - CurrentSamplePos)
                ' Raised-cosine window: it is 1 at distance 0 and falls to 0 at distances of
                ' ±windowSize/2.
                Windowd = 0.5 - 0.5 * Math.Cos(2 * Math.PI * (0.5 + (SinceInput / windowSize)))
                Dim rad As Double = Math.PI * SinceInput
                ' Avoids 0/0 at the centre tap by using the sinc limit of 1.
                If rad = 0 Then
                    Sinced = 1
                Else
                    Sinced = Math.Sin(rad) / rad
                End If
                Accumd += gainCorrectionFactor * Windowd * Sinced * SampleData(inc)
                inc += 1
            Next
            OutputData(s) = Accumd
            CurrentSamplePos += OneInputSampleRatio
        Next

        ' Only the samples shifted into the window are dropped; the rest stay queued for the next
        ' call.
        RemoveStoredInputData(CInt(InputReadPos))
    End Sub
    Public Sub OneOperationforCodeCaching()
        ' This ramp runs through Calc once, and the window history and the stored input left over
        ' from the ramp are then reset. The ramp is long enough for the outputs when downsampling.
        Dim a(100000 * Math.Max(OneInputSampleRatio, 1) + 1) As Double, b(100000) As Double
        For i As Integer = 0 To a.Count - 1
            a(i) = i
        Next
        Calc(a, b)
        Clear()
    End Sub

    Public Sub New(inputSampleRate As Integer, OutputSampleRate As Integer, cutFrequency As Integer, winWidth As Integer, GainCorrection As Double)
        cutoffFrequency = cutFrequency
        windowSize = winWidth : InputRate = inputSampleRate : gainCorrectionFactor = GainCorrection
        ' For example, 48000 to 44100 gives about 1.088, so some outputs consume two input
        ' samples.
        OneInputSampleRatio = inputSampleRate / OutputSampleRate
        ReDim Preserve SampleData(windowSize)
        ClearSampledata()
    End Sub
End Class

Public Class Spline_Interpolator_AnyRate 'Equspace Sample + CatMull Rom Spline
    Private SampleData(3) As dVector
    Private CurrentSamplePos As Double
    Private OneInputSampleRatio As Double
    Private gainCorrectionFactor As Double = 1
    Private StoredInputBuffer() As Double
    Private Structure dVector
        Dim x As Double
        Dim y As Double
        Public Sub New(xx As Double, yy As Double)
            x = xx : y = yy
        End Sub
    End Structure

    ''' <summary>
    ''' Reallocates, discarding the contents, only when the array is missing or its length differs
    ''' from WantedSize.
    ''' </summary>
    Private Sub ResizeArrayIf(ByRef Buffer() As Double, WantedSize As Integer)
        If Buffer Is Nothing Then
            ReDim Buffer(WantedSize - 1)
        Else
            If Buffer.Count <> WantedSize Then ReDim Buffer(WantedSize - 1)
        End If
    End Sub
    ''' <summary>
    ''' Moves only the y values; the x values set in New keep their places.
    ''' </summary>
    Private Sub InsertNewOneData(NewData As Double)
        For a As Integer = 0 To SampleData.Count - 1 - 1
            SampleData(a).y = SampleData(a + 1).y
        Next
        SampleData(SampleData.Count - 1).y = NewData
    End Sub
    ''' <summary>
    ''' Interpolates between SampleData(1) and SampleData(2): t=0 returns y1 and t=1 returns y2,
    ''' with SampleData(0) and SampleData(3) shaping the tangents.
    ''' </summary>
    Private Function CatMullRomSpline(ByRef t As Double) As Double
        Return 0.5 * ((-SampleData(0).y + 3 * SampleData(1).y - 3 * SampleData(2).y + SampleData(3).y) * t * t * t + (2 * SampleData(0).y - 5 * SampleData(1).y + 4 * SampleData(2).y - SampleData(3).y) * t * t + (-SampleData(0).y + SampleData(2).y) * t + 2 * SampleData(1).y)
    End Function
    Private Sub AddToStoredInputData(ByRef AddData() As Double)
        If StoredInputBuffer Is Nothing Then
            ReDim Preserve StoredInputBuffer(AddData.Count - 1)
            Array.Copy(AddData, StoredInputBuffer, AddData.Count)
        Else
            Dim x As Integer = StoredInputBuffer.Count
            ReDim Preserve StoredInputBuffer(StoredInputBuffer.Count + AddData.Count - 1)
            Array.ConstrainedCopy(AddData, 0, StoredInputBuffer, x, AddData.Count)
        End If
    End Sub
    Private Sub RemoveStoredInputData(HowMany As Integer)
        Array.Copy(StoredInputBuffer, HowMany, StoredInputBuffer, 0, StoredInputBuffer.Count - HowMany)
        ReDim Preserve StoredInputBuffer(StoredInputBuffer.Count - HowMany - 1)
    End Sub

    Public Sub Calc(ByRef InputData() As Double, ByRef OutputData() As Double)
        Dim InputReadPos As Long = 0
        AddToStoredInputData(InputData)

        For s As Integer = 0 To OutputData.Count - 1  'go over each output waveform
            Do While CurrentSamplePos >= 1
                CurrentSamplePos -= 1
                ' Gain is applied as each sample enters the history, so every spline output is
                ' already scaled.
                InsertNewOneData(StoredInputBuffer(CInt(InputReadPos)) * gainCorrectionFactor)
                InputReadPos += 1
            Loop

            ' CurrentSamplePos is in [0,1) here, so the curve is evaluated only within its middle
            ' segment.
            OutputData(s) = CatMullRomSpline(CurrentSamplePos)
            CurrentSamplePos += OneInputSampleRatio
            ' Debug.Print runs only in debug builds, where it flags outputs outside the range -1
            ' to 1.
            If OutputData(s) > 1 Or OutputData(s) < -1 Then Debug.Print("1~-1 초과")
        Next

        RemoveStoredInputData(CInt(InputReadPos))
    End Sub
    Public Sub Clear()
        ' Zeroes both x and y of all four points.
        Array.Clear(SampleData, 0, SampleData.Count)
        StoredInputBuffer = Nothing
    End Sub

    Public Sub New(InputSampleRate As Integer, OutputSampleRate As Integer, gain As Double)
        OneInputSampleRatio = InputSampleRate / OutputSampleRate
        SampleData(0) = New dVector(0, 0)
        SampleData(1) = New dVector(Math.PI / 4, 0)
        SampleData(2) = New dVector(Math.PI / 2, 0)
        SampleData(3) = New dVector(3 * Math.PI / 4, 0)
        CurrentSamplePos = 1
        gainCorrectionFactor = gain
    End Sub

End Class
