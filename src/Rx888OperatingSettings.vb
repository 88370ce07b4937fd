' Holds the receiver's process-wide settings and turns the chosen frequency range into an
' ExportPlan of FFT bins. Each numeric output setting sits in a private field read and written
' through Volatile, and its setter clamps or coerces the value before storing it. The frequency
' and input-mode settings are plain auto-properties, checked only when CreateExportPlan runs.
' CreateExportPlan combines them with SampleRate and FftSize to choose the first bin, the bin
' count, the output channel count and whether the spectrum must be reversed.
Imports System.Threading

Friend Module Rx888OperatingSettings

    Friend Enum ReceiverInputMode
        Direct
        Tuner
    End Enum

    ''' <summary>
    ''' Half of this rate, 32 MHz, is the Direct-mode upper limit named in CreateExportPlan's
    ''' message.
    ''' </summary>
    Friend Const SampleRate As Double = 64000000.0
    Friend Const MaximumRssChannels As Integer = 512
    ''' <summary>
    ''' In Tuner mode the selected bins are centred on this IF rather than on the RF range.
    ''' </summary>
    Friend Const TunerIfMhz As Double = 4.57
    Friend Const MaximumTunerSpanMhz As Double = 9.0

    Friend Property InputMode As ReceiverInputMode = ReceiverInputMode.Direct
    Friend Property StartFrequencyMhz As Double = 6.0
    Friend Property StopFrequencyMhz As Double = 13.984375
    Friend Property AttenuationSteps As UShort = 6US
    Friend Property VgaSetting As UShort = 150US

    Private outputBitsValue As Integer = 12
    Friend Property OutputBits As Integer
        Get
            Return Volatile.Read(outputBitsValue)
        End Get
        Set(value As Integer)
            ' Any value other than 16, such as 8 or 0, is stored as 12.
            Volatile.Write(outputBitsValue, If(value = 16, 16, 12))
        End Set
    End Property

    Friend ReadOnly Property MaximumOutputValue As Integer
        Get
            ' Full scale for the current depth; MaximumOutputOffset below gives half scale, so 12
            ' bits pairs 4095 with 2048 and 16 bits pairs 65535 with 32768.
            Return If(OutputBits = 16, 65535, 4095)
        End Get
    End Property

    Friend ReadOnly Property MaximumOutputOffset As Integer
        Get
            Return If(OutputBits = 16, 32768, 2048)
        End Get
    End Property

    Private outputOffsetValue As Integer
    Friend Property OutputOffset As Integer
        Get
            Return Volatile.Read(outputOffsetValue)
        End Get
        Set(value As Integer)
            ' The limit comes from the OutputBits in force when this runs, so set OutputBits first
            ' to get that depth's range; at 12 bits, 5000 is stored as 2048 and -5000 as -2048.
            Dim maximumOffset As Integer = MaximumOutputOffset
            Volatile.Write(outputOffsetValue,
                           Math.Max(-maximumOffset,
                                    Math.Min(maximumOffset, value)))
        End Set
    End Property

    Private outputGainValue As Double = 1.0
    Friend Property OutputGain As Double
        Get
            Return Volatile.Read(outputGainValue)
        End Get
        Set(value As Double)
            ' Clamped to 0 through 16, so -1 is stored as 0 and 20 as 16.
            Volatile.Write(outputGainValue, Math.Max(0.0, Math.Min(16.0, value)))
        End Set
    End Property

    Private integrationTimeMsValue As Double = 102.4
    Friend Property IntegrationTimeMs As Double
        Get
            Return Volatile.Read(integrationTimeMsValue)
        End Get
        Set(value As Double)
            ' Clamped to 1 ms through 60 s.
            Volatile.Write(integrationTimeMsValue,
                           Math.Max(1.0, Math.Min(60000.0, value)))
        End Set
    End Property

    Friend ReadOnly Property BuffersPerRssUpdate As Integer
        Get
            ' Counts 65536-sample buffers per integration period: 102.4 ms × 64e6 / 65536 / 1000 =
            ' 100. CInt rounds to the nearest integer, and the floor of 1 means an update never
            ' waits for zero buffers.
            Return Math.Max(1,
                            CInt(IntegrationTimeMs * SampleRate _
                                 / 65536.0 / 1000.0))
        End Get
    End Property

    Friend Function CreateExportPlan() As ExportPlan
        Dim channelBinWidth As Double = SampleRate / FftSize
        ' This runs before the mode-specific checks, so a reversed or zero-width range reports
        ' this message in either mode.
        If StopFrequencyMhz <= StartFrequencyMhz Then
            Throw New ArgumentException(
                "Stop frequency must be greater than start frequency.")
        End If

        Dim firstBin, lastBin As Integer
        Dim invertInputSpectrum As Boolean

        If InputMode = ReceiverInputMode.Tuner Then
            If StartFrequencyMhz < 32.0 OrElse StopFrequencyMhz > 1700.0 Then
                Throw New ArgumentOutOfRangeException(
                    "Frequency range",
                    "V / Tuner frequencies must lie between 32 and 1700 MHz.")
            End If

            Dim tunerSpanMhz As Double = StopFrequencyMhz - StartFrequencyMhz
            If tunerSpanMhz > MaximumTunerSpanMhz Then
                Throw New ArgumentOutOfRangeException(
                    "Frequency range",
                    $"V / Tuner span is presently limited to {MaximumTunerSpanMhz:F1} MHz.")
            End If

            ' Only the span's width carries over, because the bins are centred on TunerIfMhz. The
            ' maximum 9 MHz span maps to 0.07 through 9.07 MHz whatever the RF start.
            Dim tunerStartHz As Double = (TunerIfMhz - tunerSpanMhz / 2.0) * 1000000.0
            Dim tunerStopHz As Double = (TunerIfMhz + tunerSpanMhz / 2.0) * 1000000.0
            ' Ceiling and Floor keep both edges inside the requested span; a span narrower than
            ' one bin can leave lastBin below firstBin, which the check below rejects.
            firstBin = CInt(Math.Ceiling(tunerStartHz / channelBinWidth))
            lastBin = CInt(Math.Floor(tunerStopHz / channelBinWidth))
            invertInputSpectrum = True
        Else
            ' For example, at a bin width of 15625 Hz, the defaults give firstBin 384 (6 MHz) and
            ' lastBin 895 (13.984375 MHz), 512 bins in all.
            firstBin = CInt(Math.Ceiling(StartFrequencyMhz * 1000000.0 / channelBinWidth))
            lastBin = CInt(Math.Floor(StopFrequencyMhz * 1000000.0 / channelBinWidth))
            If firstBin < 0 OrElse lastBin > 2048 Then
                Throw New ArgumentOutOfRangeException(
                    "Frequency range",
                    "H / Direct frequencies must lie between 0 and 32 MHz.")
            End If
        End If

        If lastBin < firstBin Then
            Throw New ArgumentException(
                "Stop frequency must be greater than start frequency by at least one FFT bin.")
        End If

        ' Inclusive count; OutputChannelCount caps it at MaximumRssChannels, so 600 input bins
        ' still give 512 channels.
        Dim inputBinCount As Integer = lastBin - firstBin + 1
        Return New ExportPlan With {
            .FirstBin = firstBin,
            .InputBinCount = inputBinCount,
            .OutputChannelCount = Math.Min(inputBinCount, MaximumRssChannels),
            .StartFrequencyHz = StartFrequencyMhz * 1000000.0,
            .StopFrequencyHz = StopFrequencyMhz * 1000000.0,
            .InvertInputSpectrum = invertInputSpectrum
        }
    End Function

    ''' <summary>
    ''' Carries CreateExportPlan's bin selection and RF edges. The edges are the requested RF range
    ''' even in Tuner mode, where FirstBin indexes the IF spectrum.
    ''' </summary>
    Friend NotInheritable Class ExportPlan
        ''' <summary>The first FFT bin selected from the hardware spectrum.</summary>
        Friend Property FirstBin As Integer
        ''' <summary>The number of complex FFT bins selected from the hardware.</summary>
        Friend Property InputBinCount As Integer
        ''' <summary>The number of RSS / ExtIO channels produced from the input bins.</summary>
        Friend Property OutputChannelCount As Integer
        ''' <summary>The low edge of the selected RF span in hertz.</summary>
        Friend Property StartFrequencyHz As Double
        ''' <summary>The high edge of the selected RF span in hertz.</summary>
        Friend Property StopFrequencyHz As Double
        ''' <summary>True when a tuned input spectrum must be reversed to RF order.</summary>
        Friend Property InvertInputSpectrum As Boolean

        ''' <summary>
        ''' Rounded to whole hertz; an Integer holds up to about 2147 MHz, above the 1700 MHz tuner
        ''' limit.
        ''' </summary>
        Friend ReadOnly Property CenterFrequencyHz As Integer
            Get
                Return CInt((StartFrequencyHz + StopFrequencyHz) / 2.0)
            End Get
        End Property

        ''' <summary>
        ''' The default Direct range gives 7984375 Hz.
        ''' </summary>
        Friend ReadOnly Property SpanHz As Integer
            Get
                Return CInt(StopFrequencyHz - StartFrequencyHz)
            End Get
        End Property
    End Class

End Module
