<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests change the shared module-level settings, so the assembly attribute above turns off
''' parallel runs and the constructor restores the defaults before each test.
''' </summary>
Public Class SettingsAndFftTests

    Public Sub New()
        ResetSettings()
    End Sub

    ''' <summary>Puts Rx888OperatingSettings back to the defaults it starts with.</summary>
    Friend Shared Sub ResetSettings()
        InputMode = ReceiverInputMode.Direct
        StartFrequencyMhz = 6.0
        StopFrequencyMhz = 13.984375
        AttenuationSteps = 6US
        VgaSetting = 150US
        OutputBits = 12
        OutputOffset = 0
        OutputGain = 1.0
        ' This default gives 100 buffers per RSS update, which OutputSettingsKeepTheirRules
        ' checks.
        IntegrationTimeMs = 102.4
    End Sub

    <Fact>
    Public Sub PlanMapsDirectDefaultAndTunerSpan()
        ' At 0.015625 MHz per bin, 6 MHz is bin 384 and 13.984375 MHz is bin 895. The default
        ' range therefore covers 512 bins, one for each output channel.
        Dim plan = CreateExportPlan()
        Assert.Equal({384, 512, 512}, {plan.FirstBin, plan.InputBinCount, plan.OutputChannelCount})
        Assert.False(plan.InvertInputSpectrum)

        InputMode = ReceiverInputMode.Tuner
        StartFrequencyMhz = 100
        StopFrequencyMhz = 109
        plan = CreateExportPlan()
        ' A range of 100 to 109 MHz centres the tuner at 104.5 MHz. The 9 MHz span is 576 bins of
        ' 0.015625 MHz squeezed into 512 channels, and the tuner's turned-over spectrum sets
        ' InvertInputSpectrum.
        Assert.Equal({5, 576, 512, 104500000, 9000000},
                     {plan.FirstBin, plan.InputBinCount, plan.OutputChannelCount, plan.CenterFrequencyHz, plan.SpanHz})
        Assert.True(plan.InvertInputSpectrum)
    End Sub

    ''' <summary>
    ''' StartsWith allows messages that go on past the stated rule. The range of 6.001 to 6.002 MHz
    ''' is narrower than one bin.
    ''' </summary>
    <Theory>
    <InlineData("Direct", 13.0, 6.0, "Stop frequency must be greater than start frequency.")>
    <InlineData("Direct", 6.0, 33.0, "H / Direct frequencies must lie between 0 and 32 MHz.")>
    <InlineData("Tuner", 20.0, 25.0, "V / Tuner frequencies must lie between 32 and 1700 MHz.")>
    <InlineData("Tuner", 100.0, 109.5, "V / Tuner span is presently limited to 9.0 MHz.")>
    <InlineData("Direct", 6.001, 6.002, "Stop frequency must be greater than start frequency by at least one FFT bin.")>
    Public Sub PlanRejectsBadRanges(mode As String, startMhz As Double, stopMhz As Double, message As String)
        InputMode = [Enum].Parse(Of ReceiverInputMode)(mode)
        StartFrequencyMhz = startMhz
        StopFrequencyMhz = stopMhz
        Dim failure = Assert.ThrowsAny(Of ArgumentException)(Function() CreateExportPlan())
        Assert.StartsWith(message, failure.Message)
    End Sub

    <Fact>
    Public Sub OutputSettingsKeepTheirRules()
        ' A value of 14 bits is not kept: the bits read back as 12, with a maximum value of 2^12 -
        ' 1 = 4095, and an offset of -5000 is held to -2048.
        OutputBits = 14
        Assert.Equal({12, 4095}, {OutputBits, MaximumOutputValue})
        OutputOffset = -5000
        Assert.Equal(-2048, OutputOffset)
        OutputBits = 16
        OutputOffset = 40000
        Assert.Equal({16, 65535, 32768}, {OutputBits, MaximumOutputValue, OutputOffset})
        ' A later change of bits leaves the stored offset as it is.
        OutputBits = 12
        Assert.Equal(32768, OutputOffset)

        ' The gain is kept between 0 and 16.
        OutputGain = 20
        Assert.Equal(16.0, OutputGain)
        OutputGain = -1
        Assert.Equal(0.0, OutputGain)

        ' At 102.4 ms and 100 buffers, each buffer lasts 1.024 ms. A time of 1 ms gives 1 buffer,
        ' and the 60000 ms cap gives 60000 / 1.024 = 58593.75, which reads back as 58594.
        Assert.Equal(100, BuffersPerRssUpdate)
        IntegrationTimeMs = 0
        Assert.Equal({1.0, 1.0}, {IntegrationTimeMs, CDbl(BuffersPerRssUpdate)})
        IntegrationTimeMs = 100000
        Assert.Equal({60000.0, 58594.0}, {IntegrationTimeMs, CDbl(BuffersPerRssUpdate)})
    End Sub

    <Fact>
    Public Sub SingleFftRejectsTooFewSamples()
        ' Compute needs a full frame, so FftSize - 1 samples fail. ComputeAverage rejects zero
        ' frames, and also two frames that are one sample short.
        Assert.Throws(Of ArgumentException)(Function() SingleFft.Compute(New Short(FftSize - 2) {}))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() SingleFft.ComputeAverage(New Short(FftSize - 1) {}, 0))
        Assert.Throws(Of ArgumentException)(Function() SingleFft.ComputeAverage(New Short(FftSize * 2 - 2) {}, 2))
    End Sub

    <Fact>
    Public Sub ComputeAverageAveragesInLinearPower()
        ' One frame holds a 10 MHz tone (bin 640), the next is silent at the -240 dB floor.
        Dim samples = New Short(FftSize * 2 - 1) {}
        For index = 0 To FftSize - 1
            ' Each frame holds exactly 640 cycles, so the tone sits on the centre of bin 640.
            samples(index) = CShort(8000 * Math.Sin(2 * Math.PI * 640 * index / FftSize))
        Next
        Dim oneFrame = SingleFft.Compute(samples)
        Dim average = SingleFft.ComputeAverage(samples, 2)
        Assert.Equal(640, oneFrame.PeakBin)
        Assert.Equal(640, average.PeakBin)
        ' Averaging with a silent frame halves the linear power, about -3.01 dB, and the check is
        ' to six decimal places.
        Assert.Equal(oneFrame.PeakDb + 10 * Math.Log10(0.5), average.PeakDb, 6)
    End Sub

    <Fact>
    Public Sub FftwProcessorAgreesWithComputeAverage()
        Dim random = New Random(7)
        ' The input is 65536 samples of a 7.3 MHz tone with noise, and the two paths must agree
        ' within 1e-6 dB in every bin.
        Dim samples = New Short(65535) {}
        For index = 0 To samples.Length - 1
            samples(index) = CShort(3000 * Math.Sin(2 * Math.PI * 7300000.0 * index / 64000000.0) + random.Next(-200, 201))
        Next
        Dim expected = SingleFft.ComputeAverage(samples, samples.Length \ FftSize)
        Dim actual As SingleFft.SpectrumResult
        Using processor = New FftwProcessor()
            actual = processor.ProcessBuffer(samples)
        End Using
        Assert.Equal(expected.PeakBin, actual.PeakBin)
        For bin = 0 To expected.PowerDb.Length - 1
            Assert.InRange(actual.PowerDb(bin) - expected.PowerDb(bin), -0.000001, 0.000001)
        Next
    End Sub

End Class
