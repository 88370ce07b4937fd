' Measures how many continuous RX888 USB buffers are received, processed and dropped. One producer
' reads fixed-size transfers from a StreamSession and offers each one to a bounded
' BlockingCollection. Four worker tasks, each holding its own FftwProcessor, take buffers from the
' queue, turn them into 16-bit samples and process them. The shared counters live in a
' PipelineResult and change only through Interlocked. Run stops after a set duration; RunLive
' stops on cancellation and also passes each spectrum to a callback.
Imports System.Collections.Concurrent

Friend Module Rx888PipelineTest

    Private Const QueueSize As Integer = 16
    Private Const BufferSize As Integer = 131072
    ''' <summary>
    ''' 131072 / 4096 = 32 buffers can wait in the queue; the producer drops any more.
    ''' </summary>
    Private Const ProcessingQueueCapacity As Integer = BufferSize \ FftSize
    Private Const WorkerCount As Integer = 4

    ''' <summary>
    ''' The duration is checked against the producer's own stopwatch. That stopwatch starts only
    ''' after the device is opened and configured, so setup time is not counted.
    ''' </summary>
    Friend Function Run(duration As TimeSpan) As PipelineResult
        Return RunCore(Function(timer) timer.Elapsed < duration, Nothing)
    End Function

    ''' <summary>
    ''' spectrumHandler runs on the worker threads, up to four at once and in no fixed order.
    ''' </summary>
    Friend Function RunLive(cancellationToken As Threading.CancellationToken, spectrumHandler As Action(Of SingleFft.SpectrumResult)) As PipelineResult
        Return RunCore(Function(timer) Not cancellationToken.IsCancellationRequested, spectrumHandler)
    End Function

    Private Function RunCore(continueAcquisition As Func(Of Stopwatch, Boolean), spectrumHandler As Action(Of SingleFft.SpectrumResult)) As PipelineResult
        Dim result = New PipelineResult()
        Using processingQueue = New BlockingCollection(Of Byte())(ProcessingQueueCapacity)
            Dim processingTimer = Stopwatch.StartNew()
            Dim processors = Enumerable.Range(0, WorkerCount).Select(Function(workerNumber) New FftwProcessor()).ToArray()
            Dim workers = processors.Select(Function(processor) Task.Run(Sub()
                                                                            For Each bytes In processingQueue.GetConsumingEnumerable()
                                                                                ' RunProducer only queues arrays of BufferSize
                                                                                ' bytes, so each one gives 65536 samples. Byte pairs
                                                                                ' are copied in machine byte order.
                                                                                Dim samples = New Short(bytes.Length \ 2 - 1) {}
                                                                                Buffer.BlockCopy(bytes, 0, samples, 0, bytes.Length)
                                                                                Dim spectrum = processor.ProcessBuffer(samples)
                                                                                result.LatestSpectrum = spectrum
                                                                                spectrumHandler?.Invoke(spectrum)
                                                                                ' The count goes up only after processing returns.
                                                                                ' Once WaitAll succeeds, ReceivedBuffers therefore
                                                                                ' equals ProcessedBuffers plus DroppedBuffers.
                                                                                Threading.Interlocked.Increment(result.ProcessedBuffers)
                                                                            Next
                                                                        End Sub)).ToArray()
            Try
                RunProducer(continueAcquisition, processingQueue, result)
            Finally
                ' CompleteAdding ends GetConsumingEnumerable, so workers drain the queue and exit.
                ' WaitAll must come before disposal so no processor is released mid-buffer. A
                ' worker exception surfaces here as an AggregateException, once every worker has
                ' finished, and the processors are released either way.
                processingQueue.CompleteAdding()
                Try
                    Task.WaitAll(workers)
                Finally
                    For Each processor In processors
                        processor.Dispose()
                    Next
                End Try
                ' This timer started before the producer ran. ProcessingSeconds therefore spans
                ' setup, acquisition and draining the queue, and is never shorter than
                ' AcquisitionSeconds.
                processingTimer.Stop()
                result.ProcessingSeconds = processingTimer.Elapsed.TotalSeconds
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Reads one BufferSize transfer at a time from one stream session, which nothing else reads,
    ''' and hands each to the workers without blocking. A full queue drops the buffer.
    ''' </summary>
    Private Sub RunProducer(continueAcquisition As Func(Of Stopwatch, Boolean), processingQueue As BlockingCollection(Of Byte()), result As PipelineResult)
        Using session = New Rx888RawCapture.StreamSession()
            Dim input = session.Endpoint
            Dim timer = Stopwatch.StartNew()
            While continueAcquisition(timer)
                ' Each transfer needs a new array, because the previous one may still be queued or
                ' held by a worker, and reusing it would overwrite data in use.
                Dim data = New Byte(BufferSize - 1) {}
                Dim count = data.Length
                ' A failed transfer is counted and skipped with no pause, so repeated failures
                ' keep the loop spinning until continueAcquisition returns False.
                If Not input.XferData(data, count) Then
                    Threading.Interlocked.Increment(result.UsbFailures)
                    Continue While
                End If
                Threading.Interlocked.Increment(result.ReceivedBuffers)
                ' TryAdd without a timeout returns False at once when the queue is full, so slow
                ' workers never hold up the USB reads.
                If Not processingQueue.TryAdd(data) Then Threading.Interlocked.Increment(result.DroppedBuffers)
            End While
            result.AcquisitionSeconds = timer.Elapsed.TotalSeconds
        End Using
    End Sub

    Friend NotInheritable Class PipelineResult
        ''' <summary>
        ''' The counters are fields, not properties, because Interlocked.Increment needs the
        ''' variable itself. VB passes a property ByRef through a temporary copy, and the increment
        ''' would then not be atomic.
        ''' </summary>
        Friend ReceivedBuffers As Long
        Friend ProcessedBuffers As Long
        Friend DroppedBuffers As Long
        Friend UsbFailures As Long
        Friend Property AcquisitionSeconds As Double
        Friend Property ProcessingSeconds As Double
        Friend Property LatestSpectrum As SingleFft.SpectrumResult

        Public Overrides Function ToString() As String
            ' Each buffer holds BufferSize / 2 = 65536 samples. For example, 1000 buffers in 2 s
            ' gives 1000 * 65536 / 2 / 1e6 = 32.768 MS/s.
            Dim receivedRate = ReceivedBuffers * BufferSize / 2.0R / AcquisitionSeconds / 1000000.0R
            Return $"Acquisition: {AcquisitionSeconds:F3} s at {receivedRate:F3} MS/s{Environment.NewLine}" &
                   $"USB buffers received: {ReceivedBuffers:N0}; failures: {UsbFailures:N0}{Environment.NewLine}" &
                   $"FFTW buffers processed: {ProcessedBuffers:N0}; dropped: {DroppedBuffers:N0}{Environment.NewLine}" &
                   $"Processing completion time: {ProcessingSeconds:F3} s; workers: {WorkerCount}; queue capacity: {ProcessingQueueCapacity}"
        End Function
    End Class

End Module
