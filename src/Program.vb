Imports System.Globalization
Imports System.Threading

''' <summary>
''' The start: options set Rx888OperatingSettings, then one command runs a job and prints its result.
''' </summary>
Module Program

    ''' <summary>
    ''' This text goes to standard error with exit code 2 when no command is given, an option is
    ''' unknown or has no value, or the command is unknown.
    ''' </summary>
    Private Const Usage As String =
        "Usage: RX888toRSS detect | plan | capture | fft | stream [blocks] | pipeline [seconds] | live" & vbLf &
        "  options: --mode direct|tuner  --start MHZ  --stop MHZ  --attenuation STEPS  --vga VALUE" & vbLf &
        "           --bits 12|16  --offset N  --gain X  --integration-ms X"

    ''' <summary>
    ''' Arguments that do not start with -- are command words, and each option takes the argument
    ''' after it, in any order. For example, "stream 3 --gain 2" sets the gain and runs stream with
    ''' the argument 3.
    ''' </summary>
    Sub Main(args As String())
        Try
            Dim words = New List(Of String)
            Dim index = 0
            While index < args.Length
                If Not args(index).StartsWith("--", StringComparison.Ordinal) Then
                    words.Add(args(index))
                    index += 1
                ElseIf index + 1 < args.Length AndAlso SetOption(args(index), args(index + 1)) Then
                    index += 2
                Else
                    ' Clearing the words forces the usage message at the check below, even if a
                    ' command was already seen.
                    words.Clear()
                    Exit While
                End If
            End While
            ' Only the first word after the command is passed on; any further words are ignored.
            If words.Count = 0 OrElse Not RunCommand(words(0), words.Skip(1).FirstOrDefault()) Then
                Console.Error.WriteLine(Usage)
                Environment.ExitCode = 2
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try
    End Sub

    ''' <summary>
    ''' Values go through the setters of the settings, which may clamp them. The invariant culture
    ''' makes "1.5" mean the same on every machine, and the mode name matches regardless of case.
    ''' </summary>
    Private Function SetOption(name As String, value As String) As Boolean
        Dim culture = CultureInfo.InvariantCulture
        Select Case name
            Case "--mode"
                InputMode = [Enum].Parse(Of ReceiverInputMode)(value, True)
            Case "--start"
                StartFrequencyMhz = Double.Parse(value, culture)
            Case "--stop"
                StopFrequencyMhz = Double.Parse(value, culture)
            Case "--attenuation"
                AttenuationSteps = UShort.Parse(value, culture)
            Case "--vga"
                VgaSetting = UShort.Parse(value, culture)
            Case "--bits"
                OutputBits = Integer.Parse(value, culture)
            Case "--offset"
                OutputOffset = Integer.Parse(value, culture)
            Case "--gain"
                OutputGain = Double.Parse(value, culture)
            Case "--integration-ms"
                IntegrationTimeMs = Double.Parse(value, culture)
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Function RunCommand(command As String, argument As String) As Boolean
        Select Case command
            Case "detect"
                Dim detection = Rx888Detection.Detect()
                Console.WriteLine($"State: {detection.State}")
                Console.WriteLine($"Description: {detection.Description}")
                Console.WriteLine($"Instance ID: {detection.InstanceId}")
            Case "plan"
                Dim plan = CreateExportPlan()
                Console.WriteLine($"First bin: {plan.FirstBin}")
                Console.WriteLine($"Input bins: {plan.InputBinCount}")
                Console.WriteLine($"Output channels: {plan.OutputChannelCount}")
                Console.WriteLine($"Centre: {plan.CenterFrequencyHz:N0} Hz")
                Console.WriteLine($"Span: {plan.SpanHz:N0} Hz")
                Console.WriteLine($"Inverted: {plan.InvertInputSpectrum}")
                Console.WriteLine($"Output bits: {OutputBits}")
                Console.WriteLine($"Maximum output value: {MaximumOutputValue}")
                Console.WriteLine($"Output offset: {OutputOffset}")
                Console.WriteLine($"Output gain: {OutputGain}")
                Console.WriteLine($"Integration time: {IntegrationTimeMs} ms")
                Console.WriteLine($"Buffers per RSS update: {BuffersPerRssUpdate}")
            Case "capture"
                Console.WriteLine(Rx888RawCapture.CaptureStatistics())
            Case "fft"
                Dim samples = Rx888RawCapture.CaptureSamples()
                ' The spectrum is averaged over every whole frame of the capture.
                PrintPeak(SingleFft.ComputeAverage(samples, samples.Length \ FftSize))
            Case "stream"
                ' The count defaults to 10 blocks when no argument follows the command.
                Dim blocks = If(argument Is Nothing, 10, Integer.Parse(argument, CultureInfo.InvariantCulture))
                Using session = New Rx888RawCapture.StreamSession()
                    For block = 1 To blocks
                        Dim samples = session.ReadSamples()
                        Console.Write($"Block {block}: {samples.Length:N0} samples; ")
                        PrintPeak(SingleFft.ComputeAverage(samples, samples.Length \ FftSize))
                    Next
                End Using
            Case "pipeline"
                ' The duration defaults to 5 seconds.
                Dim seconds = If(argument Is Nothing, 5.0R, Double.Parse(argument, CultureInfo.InvariantCulture))
                Dim result = Rx888PipelineTest.Run(TimeSpan.FromSeconds(seconds))
                Console.WriteLine(result)
                ' The peak is printed only when the run produced a spectrum.
                If result.LatestSpectrum IsNot Nothing Then PrintPeak(result.LatestSpectrum)
            Case "live"
                Using cancellation = New CancellationTokenSource()
                    ' Setting e.Cancel keeps the process running after Ctrl+C, so RunLive returns
                    ' on the cancelled token and its result is still printed.
                    AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                           e.Cancel = True
                                                           cancellation.Cancel()
                                                       End Sub
                    Dim spectra As Long
                    ' The handler runs on several worker threads at once.
                    Dim result = Rx888PipelineTest.RunLive(cancellation.Token,
                                                           Sub(spectrum)
                                                               ' Interlocked.Increment hands each count to one call
                                                               ' only, so exactly one of the concurrent calls
                                                               ' prints at each multiple. With BuffersPerRssUpdate
                                                               ' at 100, the 100th, 200th and later multiples are
                                                               ' printed.
                                                               If Interlocked.Increment(spectra) Mod BuffersPerRssUpdate = 0 Then PrintPeak(spectrum)
                                                           End Sub)
                    Console.WriteLine(result)
                End Using
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The fft, stream, pipeline and live commands share this one-line peak report.
    ''' </summary>
    Private Sub PrintPeak(spectrum As SingleFft.SpectrumResult)
        Console.WriteLine($"Peak: {spectrum.PeakFrequencyMhz:F3} MHz at {spectrum.PeakDb:F1} dB")
    End Sub

End Module
