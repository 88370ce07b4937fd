Imports System.Threading

''' <summary>The receiver's jobs through the CyUSB and setupapi stand-ins in stubs/.</summary>
Public Class ReceiverTests
    Implements IDisposable

    Private Const NotFound As String = "The operational RX888 (04B4:00F1) was not found."

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from default settings, with
    ''' one operational receiver (04B4:00F1) attached and the default 10 MHz tone.
    ''' </summary>
    Public Sub New()
        SettingsAndFftTests.ResetSettings()
        Environment.SetEnvironmentVariable("RX888_STUB_USB", "04B4:00F1")
        Environment.SetEnvironmentVariable("RX888_STUB_TONE_MHZ", Nothing)
    End Sub

    ''' <summary>
    ''' This detaches the receiver, so later tests see none unless they attach one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("RX888_STUB_USB", Nothing)
    End Sub

    <Fact>
    Public Sub CaptureReadsStatisticsOfTheAttenuatedTone()
        Dim result = Rx888RawCapture.CaptureStatistics()
        Assert.Equal(524288, result.SampleCount)
        ' 8192 counts less 3 dB for the default 6 steps; a sine's deviation is its peak / sqrt 2.
        Assert.InRange(CInt(result.Maximum), 5780, 5820)
        ' The expected value is about 5800 / sqrt 2 ≈ 4101, with room for the noise.
        Assert.InRange(result.StandardDeviation, 4080.0, 4120.0)
    End Sub

    <Fact>
    Public Sub FftFindsTheToneOfTheTunedSpan()
        ' With the tuner centred at 104.5 MHz, the tone lies 0.5 MHz above the centre.
        Environment.SetEnvironmentVariable("RX888_STUB_TONE_MHZ", "105")
        InputMode = ReceiverInputMode.Tuner
        StartFrequencyMhz = 100
        StopFrequencyMhz = 109
        Dim samples = Rx888RawCapture.CaptureSamples()
        Dim spectrum = SingleFft.ComputeAverage(samples, samples.Length \ FftSize)
        ' The tuner turns the spectrum over: 4.57 MHz - (105 - 104.5) MHz = 4.07 MHz.
        Assert.InRange(spectrum.PeakFrequencyMhz, 4.07 - 0.015625, 4.07 + 0.015625)
    End Sub

    <Fact>
    Public Sub StreamReadsBlocksUntilDisposed()
        Dim session = New Rx888RawCapture.StreamSession()
        For block = 1 To 2
            Dim samples = session.ReadSamples()
            Assert.Equal(524288, samples.Length)
            ' In direct mode the default 10 MHz tone falls in bin 640.
            Assert.Equal(640, SingleFft.ComputeAverage(samples, samples.Length \ FftSize).PeakBin)
        Next
        session.Dispose()
        Assert.Throws(Of ObjectDisposedException)(Function() session.ReadSamples())
    End Sub

    ''' <summary>
    ''' Nothing attaches no device, and 04B4:00F3 attaches only the bootloader product ID, which has
    ''' no bulk input endpoint. Each job must report the same message in both cases.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)>
    <InlineData("04B4:00F3")>
    Public Sub JobsReportAMissingReceiver(attached As String)
        Environment.SetEnvironmentVariable("RX888_STUB_USB", attached)
        Assert.Equal(NotFound, Assert.Throws(Of InvalidOperationException)(Function() Rx888RawCapture.CaptureStatistics()).Message)
        Assert.Equal(NotFound, Assert.Throws(Of InvalidOperationException)(Function() Rx888RawCapture.CaptureSamples()).Message)
        ' Even constructing a stream session looks up the receiver and fails.
        Assert.Equal(NotFound, Assert.Throws(Of InvalidOperationException)(Function() New Rx888RawCapture.StreamSession()).Message)
        Assert.Equal(NotFound, Assert.Throws(Of InvalidOperationException)(Function() Rx888PipelineTest.Run(TimeSpan.FromSeconds(1))).Message)
    End Sub

    <Fact>
    Public Sub PipelineProcessesOrDropsEveryBuffer()
        Dim result = Rx888PipelineTest.Run(TimeSpan.FromMilliseconds(500))
        Assert.True(result.ReceivedBuffers > 0)
        ' Every received buffer is either processed or dropped, so none goes missing between the
        ' two counts.
        Assert.Equal(result.ReceivedBuffers, result.ProcessedBuffers + result.DroppedBuffers)
        Assert.Equal(0L, result.UsbFailures)
        ' The run lasts at least the requested 0.5 s; the upper bound only leaves room for
        ' start-up and shutdown.
        Assert.InRange(result.AcquisitionSeconds, 0.5, 5.0)
        Assert.Equal(640, result.LatestSpectrum.PeakBin)
    End Sub

    <Fact>
    Public Sub LiveRunsUntilCancelled()
        Dim spectra As Long
        Dim peaks = New Concurrent.ConcurrentBag(Of Integer)
        Dim result As Rx888PipelineTest.PipelineResult
        Using cancellation = New CancellationTokenSource()
            result = Rx888PipelineTest.RunLive(cancellation.Token,
                                               Sub(spectrum)
                                                   peaks.Add(spectrum.PeakBin)
                                                   If Interlocked.Increment(spectra) = 20 Then cancellation.Cancel()
                                               End Sub)
        End Using
        ' Buffers already in flight when cancellation arrives may still be processed, so the count
        ' can go above 20.
        Assert.True(result.ProcessedBuffers >= 20)
        Assert.Equal(result.ReceivedBuffers, result.ProcessedBuffers + result.DroppedBuffers)
        Assert.All(peaks, Sub(peak) Assert.Equal(640, peak))
    End Sub

    <Fact>
    Public Sub DetectFindsTheReceiverInEachState()
        ' An empty list attaches no device.
        Assert.Contains("State: NotFound", RunProgram("", "detect"))
        Dim bootloader = RunProgram("04B4:00F3", "detect")
        Assert.Contains("State: Bootloader", bootloader)
        ' The instance ID ends in the device's 1-based position in the attached list: 1 here and 2
        ' below.
        Assert.Contains("Instance ID: USB\VID_04B4&PID_00F3\1", bootloader)
        ' Another device is listed first, so detection has to pass over it to find 04B4:00F1.
        Dim operational = RunProgram("1D6B:0002,04B4:00F1", "detect")
        Assert.Contains("State: Operational", operational)
        Assert.Contains("04B4:00F1", operational)
        Assert.Contains("Instance ID: USB\VID_04B4&PID_00F1\2", operational)
    End Sub

    ''' <summary>Runs the program as a child process, so that native code sees RX888_STUB_USB.</summary>
    Private Shared Function RunProgram(attached As String, command As String) As String
        ' The child runs the program's own assembly through dotnet, with the command as its only
        ' argument.
        Dim start = New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        start.ArgumentList.Add(GetType(Rx888RawCapture.CaptureResult).Assembly.Location)
        start.ArgumentList.Add(command)
        start.Environment("RX888_STUB_USB") = attached
        Using child = Process.Start(start)
            ' Output is read to the end before WaitForExit, so a full output pipe cannot block the
            ' child.
            Dim output = child.StandardOutput.ReadToEnd()
            child.WaitForExit()
            Assert.Equal(0, child.ExitCode)
            Return output
        End Using
    End Function

End Class
