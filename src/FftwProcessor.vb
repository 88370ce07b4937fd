Imports System.Runtime.InteropServices

''' <summary>
''' Gives the same spectrum as SingleFft.ComputeAverage through one FFTW real-to-complex plan of
''' FftSize points. Plans are made on one thread; each instance is used by one worker only.
''' </summary>
Friend NotInheritable Class FftwProcessor
    Implements IDisposable

    ''' <summary>
    ''' Every DllImport below binds to this shared library name, so the native loader must be able
    ''' to find it at run time.
    ''' </summary>
    Private Const FftwLibrary As String = "libfftw3.so.3"
    ''' <summary>
    ''' This is FFTW's FFTW_ESTIMATE flag: the planner picks an algorithm without timing trial
    ''' transforms, so planning does not write over the buffers.
    ''' </summary>
    Private Const FftwEstimate As UInteger = 64UI
    Private ReadOnly window As Double() = New Double(FftSize - 1) {}
    Private ReadOnly realInput As Double() = New Double(FftSize - 1) {}
    ''' <summary>
    ''' FftSize + 2 doubles hold FftSize / 2 + 1 complex bins as interleaved real and imaginary
    ''' pairs, the layout FFTW writes to outputBuffer.
    ''' </summary>
    Private ReadOnly complexOutput As Double() = New Double(FftSize + 1) {}
    Private inputBuffer As IntPtr
    Private outputBuffer As IntPtr
    Private plan As IntPtr

    Friend Sub New()
        For index = 0 To FftSize - 1
            ' The window is a Hann window divided by FftSize - 1, so both end points are exactly 0
            ' and it is symmetric about the centre.
            window(index) = 0.5 - 0.5 * Math.Cos(2.0 * Math.PI * index / (FftSize - 1))
        Next
        inputBuffer = fftw_malloc(CType(FftSize * 8, UIntPtr))
        ' FftSize / 2 + 1 complex values, each two doubles.
        outputBuffer = fftw_malloc(CType((FftSize \ 2 + 1) * 16, UIntPtr))
        ' The plan is bound to these two native buffers, so ProcessBuffer must copy each frame
        ' into inputBuffer rather than hand FFTW another array.
        plan = fftw_plan_dft_r2c_1d(FftSize, inputBuffer, outputBuffer, FftwEstimate)
    End Sub

    Friend Function ProcessBuffer(samples As Short()) As SingleFft.SpectrumResult
        ' Only whole frames count and trailing samples are ignored; for example, 2.5 frames' worth
        ' of samples gives a frameCount of 2.
        Dim frameCount = samples.Length \ FftSize
        Dim summedPower = New Double(FftSize \ 2) {}
        For frame = 0 To frameCount - 1
            Dim offset = frame * FftSize
            ' Removing the frame's mean first keeps a DC offset out of bin 0 and its neighbours.
            Dim sum = 0.0R
            For index = 0 To FftSize - 1
                sum += samples(offset + index)
            Next
            Dim average = sum / FftSize
            For index = 0 To FftSize - 1
                realInput(index) = (samples(offset + index) - average) * window(index)
            Next
            Marshal.Copy(realInput, 0, inputBuffer, FftSize)
            fftw_execute(plan)
            Marshal.Copy(outputBuffer, complexOutput, 0, complexOutput.Length)
            For bin = 0 To summedPower.Length - 1
                Dim real = complexOutput(bin * 2)
                Dim imaginary = complexOutput(bin * 2 + 1)
                ' The same -240 dB floor per frame as SingleFft.Compute, summed in linear power.
                Dim magnitude = Math.Max(Math.Sqrt(real * real + imaginary * imaginary) / 33554432.0R, 0.000000000001R)
                summedPower(bin) += magnitude * magnitude
            Next
        Next
        Dim averagedDb = New Double(summedPower.Length - 1) {}
        For index = 0 To averagedDb.Length - 1
            ' Linear power is averaged over the frames before it is turned into dB. A frame at the
            ' floor next to a frame with a tone lowers the average by 10·log10(0.5), about 3 dB.
            averagedDb(index) = 10.0R * Math.Log10(Math.Max(summedPower(index) / frameCount, 0.000000000000000000000001R))
        Next
        ' Bins 0 and 1 and the last bin are never chosen, and the strict comparison keeps the
        ' lowest index on ties.
        Dim peak = 2
        For index = 3 To averagedDb.Length - 2
            If averagedDb(index) > averagedDb(peak) Then peak = index
        Next
        Return New SingleFft.SpectrumResult With {.PowerDb = averagedDb, .PeakBin = peak}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A zero plan marks an instance that is already disposed, so a second Dispose does
        ' nothing. The plan is destroyed before the buffers it refers to are freed.
        If plan = IntPtr.Zero Then Return
        fftw_destroy_plan(plan)
        fftw_free(inputBuffer)
        fftw_free(outputBuffer)
        plan = IntPtr.Zero
        inputBuffer = IntPtr.Zero
        outputBuffer = IntPtr.Zero
    End Sub

    <DllImport(FftwLibrary)>
    Private Shared Function fftw_malloc(size As UIntPtr) As IntPtr
    End Function

    <DllImport(FftwLibrary)>
    Private Shared Sub fftw_free(pointer As IntPtr)
    End Sub

    <DllImport(FftwLibrary)>
    Private Shared Function fftw_plan_dft_r2c_1d(size As Integer, input As IntPtr, output As IntPtr, flags As UInteger) As IntPtr
    End Function

    <DllImport(FftwLibrary)>
    Private Shared Sub fftw_execute(plan As IntPtr)
    End Sub

    <DllImport(FftwLibrary)>
    Private Shared Sub fftw_destroy_plan(plan As IntPtr)
    End Sub

End Class
