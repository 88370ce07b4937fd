''' <summary>
''' Turns 16-bit ADC samples taken at 64 MHz into power spectra. Compute subtracts the mean of the
''' first FftSize samples and applies a Hann window. It then runs an in-place radix-2 FFT and
''' converts bins 0 to FftSize/2 to dB against a fixed divisor. ComputeAverage runs Compute on
''' consecutive frames and averages them in linear power. Both results name a peak bin, which
''' SpectrumResult converts to MHz.
''' </summary>
Friend Module SingleFft

    Friend Const FftSize As Integer = 4096
    Friend Const SampleRate As Double = 64000000.0R

    Friend Function Compute(samples As Short()) As SpectrumResult
        ' Only the first FftSize samples are used; any extra samples are ignored.
        If samples.Length < FftSize Then Throw New ArgumentException("Not enough samples for the FFT.")
        Dim real = New Double(FftSize - 1) {}
        Dim imaginary = New Double(FftSize - 1) {}
        Dim average = samples.Take(FftSize).Average(Function(value) CDbl(value))
        For index = 0 To FftSize - 1
            Dim window = 0.5 - 0.5 * Math.Cos(2.0 * Math.PI * index / (FftSize - 1))
            real(index) = (samples(index) - average) * window
        Next
        Transform(real, imaginary)
        Dim power = New Double(FftSize \ 2) {}
        For index = 0 To power.Length - 1
            Dim magnitude = Math.Sqrt(real(index) * real(index) + imaginary(index) * imaginary(index))
            ' The Max floors the scaled magnitude at 1e-12, so an empty bin reads -240 dB rather
            ' than negative infinity.
            power(index) = 20.0R * Math.Log10(Math.Max(magnitude / 33554432.0R, 0.000000000001R))
        Next
        ' The search covers bins 2 through 2047 only, so bins 0, 1 and 2048 can never be the peak.
        ' Ties keep the lower bin.
        Dim peak = 2
        For index = 3 To power.Length - 2
            If power(index) > power(peak) Then peak = index
        Next
        Return New SpectrumResult With {.PowerDb = power, .PeakBin = peak}
    End Function

    Friend Function ComputeAverage(samples As Short(), frameCount As Integer) As SpectrumResult
        If frameCount < 1 Then Throw New ArgumentOutOfRangeException(NameOf(frameCount))
        If samples.Length < FftSize * frameCount Then Throw New ArgumentException("Not enough samples for the requested FFT average.")
        Dim summedPower = New Double(FftSize \ 2) {}
        Dim frame = New Short(FftSize - 1) {}
        For index = 0 To frameCount - 1
            Array.Copy(samples, index * FftSize, frame, 0, FftSize)
            Dim spectrum = Compute(frame)
            For bin = 0 To summedPower.Length - 1
                ' 10^(dB/10) undoes 20 log10 of magnitude and gives squared magnitude, so the
                ' frames are averaged as power, not as dB.
                summedPower(bin) += 10.0R ^ (spectrum.PowerDb(bin) / 10.0R)
            Next
        Next
        Dim averagedDb = New Double(summedPower.Length - 1) {}
        For index = 0 To averagedDb.Length - 1
            averagedDb(index) = 10.0R * Math.Log10(Math.Max(summedPower(index) / frameCount, 0.000000000000000000000001R))
        Next
        Dim peak = 2
        For index = 3 To averagedDb.Length - 2
            If averagedDb(index) > averagedDb(peak) Then peak = index
        Next
        Return New SpectrumResult With {.PowerDb = averagedDb, .PeakBin = peak}
    End Function

    ''' <summary>
    ''' The length must be a power of two and imaginary must be all zero on entry, because the
    ''' bit-reversal pass swaps only real. The result is written in place.
    ''' </summary>
    Private Sub Transform(real As Double(), imaginary As Double())
        Dim count = real.Length
        Dim j = 0
        ' j is kept equal to the bit reversal of i by adding one from the top bit down. For count
        ' 8, i = 1 gives j = 4 and i = 3 gives j = 6. The i < j test makes each pair swap only
        ' once.
        For i = 1 To count - 1
            Dim bit = count \ 2
            While (j And bit) <> 0
                j = j Xor bit
                bit \= 2
            End While
            j = j Xor bit
            If i < j Then
                Dim value = real(i)
                real(i) = real(j)
                real(j) = value
            End If
        Next
        Dim length = 2
        ' Butterflies run at doubling lengths. The twiddle w moves forward by multiplying by
        ' e^(-2πi/length), not by calling Cos and Sin for each offset.
        While length <= count
            Dim angle = -2.0 * Math.PI / length
            Dim wlenReal = Math.Cos(angle)
            Dim wlenImaginary = Math.Sin(angle)
            For start = 0 To count - 1 Step length
                Dim wReal = 1.0R
                Dim wImaginary = 0.0R
                For offset = 0 To length \ 2 - 1
                    Dim top = start + offset
                    Dim bottom = top + length \ 2
                    Dim oddReal = real(bottom) * wReal - imaginary(bottom) * wImaginary
                    Dim oddImaginary = real(bottom) * wImaginary + imaginary(bottom) * wReal
                    real(bottom) = real(top) - oddReal
                    imaginary(bottom) = imaginary(top) - oddImaginary
                    real(top) += oddReal
                    imaginary(top) += oddImaginary
                    Dim previousWReal = wReal
                    wReal = wReal * wlenReal - wImaginary * wlenImaginary
                    wImaginary = previousWReal * wlenImaginary + wImaginary * wlenReal
                Next
            Next
            length *= 2
        End While
    End Sub

    Friend NotInheritable Class SpectrumResult
        Friend Property PowerDb As Double()
        Friend Property PeakBin As Integer
        Friend ReadOnly Property PeakFrequencyMhz As Double
            Get
                ' Each bin spans 64e6 / 4096 = 15625 Hz, so bin 64 is 1 MHz.
                Return PeakBin * SampleRate / FftSize / 1000000.0R
            End Get
        End Property
        Friend ReadOnly Property PeakDb As Double
            Get
                Return PowerDb(PeakBin)
            End Get
        End Property
    End Class

End Module
