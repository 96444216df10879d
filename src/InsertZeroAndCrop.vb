Imports System.Math

Public Class InsertZeroAndCrop
    Private OverSamplingRatio As Integer
    ''' <summary>
    ''' insert (N-1) Zero at data between each sample
    ''' </summary>
    ''' <param name="InputData">input original data</param>
    ''' <param name="OutputData">out zero-inserted stream data</param>
    Sub ZeroInsert(ByRef InputData As Double(), ByRef OutputData As Double())
        ' 3 inputs at ratio 4 give 12 slots, with the samples at 0, 4 and 8.
        Array.Resize(OutputData, InputData.Count * OverSamplingRatio)
        ' Array.Resize keeps earlier contents when the buffer is reused, so the padding slots must
        ' be cleared to be zero.
        Array.Clear(OutputData, 0, OutputData.Count)
        For I = 0 To InputData.Count - 1
            OutputData(I * OverSamplingRatio) = InputData(I)
        Next
    End Sub
    ''' <summary>
    ''' re-created one data being buffered with zero-inserted data
    ''' </summary>
    ''' <param name="InputOneData">input one data</param>
    ''' <param name="OutputData">buffer being filled with zero left (N-1) ramaining spaces</param>
    Sub ZeroInsert(ByRef InputOneData As Double, ByRef OutputData As Double())
        Array.Resize(OutputData, OverSamplingRatio)
        Array.Clear(OutputData, 0, OutputData.Count)
        OutputData(0) = InputOneData
    End Sub
    ''' <summary>
    ''' Perform addition of data samples together, summing each group of N data samples
    ''' </summary>
    ''' <param name="InputData">Input data generated from FIR filter</param>
    ''' <param name="OutputData">Output data after Crop()</param>
    Sub Crop(ByRef InputData As Double(), ByRef OutputData As Double())
        ' Integer division drops any trailing InputData.Count Mod OverSamplingRatio samples, e.g.
        ' 10 inputs at ratio 4 give 2 outputs and the last 2 inputs are ignored.
        Array.Resize(OutputData, InputData.Count \ OverSamplingRatio)
        For I = 0 To OutputData.Count - 1
            ' Reset each sum, because a reused buffer still holds the previous results.
            OutputData(I) = 0
            For J = 0 To OverSamplingRatio - 1
                OutputData(I) += InputData(I * OverSamplingRatio + J)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Perform addition of N(number of data averaged together) data samples together, to create one data renewal for each iteration
    ''' </summary>
    ''' <param name="InputData">Input data being buffered over N data samples</param>
    ''' <param name="OutputData">Intput data to be added together to form an one data for this iteration</param>
    Sub Crop(ByRef InputData As Double(), ByRef OutputData As Double)
        OutputData = 0
        ' InputData needs at least OverSamplingRatio elements; any beyond that are ignored.
        For I = 0 To OverSamplingRatio - 1
            OutputData += InputData(I)
        Next
    End Sub
    ''' <summary>
    ''' Declaration of data object and its parameters
    ''' </summary>
    ''' <param name="xNratio">number of data sample being buffered</param>
    Public Sub New(ByVal xNratio As Integer)
        ' A ratio of 0 makes Crop divide by zero.
        OverSamplingRatio = xNratio
    End Sub
End Class
