''' <summary>
''' Drives an RX888 through the CyUSB driver. It finds a device with the expected vendor and product
''' IDs, sets it up with vendor control requests, and reads raw 16-bit ADC data from bulk endpoint
''' 0x81. CaptureStatistics and CaptureSamples each run one full cycle of stop, clock setup, input
''' setup, start, a single read, then stop. StreamSession starts streaming in its constructor and
''' stops it in Dispose. Every setting passes through ControlWrite, as a command value, an argument
''' id and value, or an I2C register write to Si5351Address. The choice of input path comes from
''' Rx888OperatingSettings.
''' </summary>
Friend Module Rx888RawCapture

    Private Const Rx888VendorId As UShort = &H4B4US
    Private Const Rx888ProductId As UShort = &HF1US
    Private Const StartFx3 As Byte = &HAA
    Private Const StopFx3 As Byte = &HAB
    Private Const I2cWriteFx3 As Byte = &HAE
    Private Const TunerStandby As Byte = &HB8
    Private Const TunerInitialize As Byte = &HB4
    Private Const TunerTune As Byte = &HB5
    Private Const GpioFx3 As Byte = &HAD
    Private Const SetArgumentFx3 As Byte = &HB6
    Private Const Dat31Attenuation As UShort = &HA
    Private Const Ad8340Vga As UShort = &HB
    Private Const R82xxAttenuation As UShort = 1
    Private Const R82xxVga As UShort = 2
    Private Const VhfEnable As UInteger = &H8000UI
    Private Const R828ReferenceFrequency As UInteger = 16000000UI
    Private Const Si5351Address As UShort = &HC0US

    Friend Function CaptureStatistics() As CaptureResult
        Using devices = New CyUSB.USBDeviceList(CyUSB.CyConst.DEVICES_CYUSB)
            For index = 0 To devices.Count - 1
                Dim device = TryCast(devices(index), CyUSB.CyUSBDevice)
                ' Only the first matching device is ever used: once a device matches, the Try
                ' below either returns or throws.
                If device Is Nothing OrElse device.VendorID <> Rx888VendorId OrElse device.ProductID <> Rx888ProductId Then Continue For
                Dim input = TryCast(device.EndPointOf(&H81), CyUSB.CyBulkEndPoint)
                If input Is Nothing Then Throw New InvalidOperationException("RX888 bulk input endpoint 0x81 was not found.")
                Try
                    ' Every caller uses the same order of stop, clock, input, start, so streaming
                    ' restarts only after all settings are written.
                    SendCommand(device, StopFx3, 0)
                    Configure64MhzSampleClock(device)
                    ConfigureInput(device)
                    SendCommand(device, StartFx3, 0)
                    ' This is one 1 MiB read with a 4 s timeout. XferData replaces count with the
                    ' number of bytes actually received, and the statistics use that number.
                    Dim data = New Byte(1048575) {}
                    Dim count = data.Length
                    input.TimeOut = 4000
                    If Not input.XferData(data, count) Then
                        Throw New InvalidOperationException($"RX888 USB read failed (driver error {input.LastError}, status 0x{input.NtStatus:X8}).")
                    End If
                    ' Fewer than 2 bytes means not even one sample. This check also keeps
                    ' CalculateStatistics from dividing by a zero sample count.
                    If count < 2 Then Throw New InvalidOperationException("RX888 returned no ADC samples.")
                    Return CalculateStatistics(data, count)
                Finally
                    Try
                        SendCommand(device, StopFx3, 0)
                    Catch
                    End Try
                End Try
            Next
        End Using
        Throw New InvalidOperationException("The operational RX888 (04B4:00F1) was not found.")
    End Function

    Friend Function CaptureSamples() As Short()
        Using devices = New CyUSB.USBDeviceList(CyUSB.CyConst.DEVICES_CYUSB)
            For index = 0 To devices.Count - 1
                Dim device = TryCast(devices(index), CyUSB.CyUSBDevice)
                If device Is Nothing OrElse device.VendorID <> Rx888VendorId OrElse device.ProductID <> Rx888ProductId Then Continue For
                Dim input = TryCast(device.EndPointOf(&H81), CyUSB.CyBulkEndPoint)
                If input Is Nothing Then Throw New InvalidOperationException("RX888 bulk input endpoint 0x81 was not found.")
                Try
                    SendCommand(device, StopFx3, 0)
                    Configure64MhzSampleClock(device)
                    ConfigureInput(device)
                    SendCommand(device, StartFx3, 0)
                    Dim data = New Byte(131071) {}
                    Dim count = data.Length
                    input.TimeOut = 4000
                    If Not input.XferData(data, count) Then
                        Throw New InvalidOperationException("RX888 USB read failed while acquiring FFT data.")
                    End If
                    ' count \ 2 drops a trailing odd byte, and BlockCopy copies only whole
                    ' samples, at most 65536 of them.
                    Dim samples = New Short(count \ 2 - 1) {}
                    Buffer.BlockCopy(data, 0, samples, 0, samples.Length * 2)
                    Return samples
                Finally
                    Try
                        SendCommand(device, StopFx3, 0)
                    Catch
                    End Try
                End Try
            Next
        End Using
        Throw New InvalidOperationException("The operational RX888 (04B4:00F1) was not found.")
    End Function

    ''' <summary>
    ''' The register numbers and bytes are written as given. The 10 ms pause runs before any caller
    ''' sends input settings or StartFx3.
    ''' </summary>
    Private Sub Configure64MhzSampleClock(device As CyUSB.CyUSBDevice)
        SendI2c(device, &H1A, {0, &H1B, 0, &HE, &H97, 0, 0, &H13})
        SendI2c(device, &H2A, {0, 1, 0, 5, 0, 0, 0, 0})
        SendI2c(device, &HB1, {&H20})
        SendI2c(device, &H10, {&H4F})
        System.Threading.Thread.Sleep(10)
    End Sub

    Private Sub SendCommand(device As CyUSB.CyUSBDevice, request As Byte, value As UInteger)
        ' The value is sent as a 4-byte data stage in machine byte order, with wValue and wIndex
        ' both 0.
        ControlWrite(device, request, 0, 0, BitConverter.GetBytes(value))
    End Sub

    Private Sub SendCommand64(device As CyUSB.CyUSBDevice, request As Byte, value As ULong)
        ControlWrite(device, request, 0, 0, BitConverter.GetBytes(value))
    End Sub

    Private Sub ConfigureInput(device As CyUSB.CyUSBDevice)
        ' In tuner mode the front-end attenuator and VGA are fixed, VhfEnable is set, and the user
        ' settings go to the tuner, clamped to 28 and 15. In the other modes the tuner is put in
        ' standby, the GPIO word is set to 0, and the settings go straight to the front end.
        If Rx888OperatingSettings.InputMode = Rx888OperatingSettings.ReceiverInputMode.Tuner Then
            SendArgument(device, Dat31Attenuation, &H3F)
            SendCommand(device, GpioFx3, VhfEnable)
            SendArgument(device, Ad8340Vga, &H83)
            SendCommand(device, TunerInitialize, R828ReferenceFrequency)
            ' The steps are halved for the tuner. For example, 40 becomes 20, and any value from
            ' 56 up gives 28.
            SendArgument(device, R82xxAttenuation, CUShort(Math.Min(28, Rx888OperatingSettings.AttenuationSteps \ 2)))
            SendArgument(device, R82xxVga, CUShort(Math.Min(15, Rx888OperatingSettings.VgaSetting)))
            ' This is the centre of the span in Hz. For example, 100 and 110 MHz give 210 * 500000
            ' = 105,000,000. CULng rounds the result and throws OverflowException if it is
            ' negative.
            Dim tuningWord = CULng((Rx888OperatingSettings.StartFrequencyMhz + Rx888OperatingSettings.StopFrequencyMhz) * 500000.0R)
            SendCommand64(device, TunerTune, tuningWord)
        Else
            SendCommand(device, TunerStandby, 0)
            SendCommand(device, GpioFx3, 0)
            SendArgument(device, Dat31Attenuation, Rx888OperatingSettings.AttenuationSteps)
            SendArgument(device, Ad8340Vga, Rx888OperatingSettings.VgaSetting)
        End If
    End Sub

    ''' <summary>
    ''' The argument id goes in wIndex and the value in wValue. A single zero byte is sent as the
    ''' data stage.
    ''' </summary>
    Private Sub SendArgument(device As CyUSB.CyUSBDevice, argument As UShort, value As UShort)
        ControlWrite(device, SetArgumentFx3, value, argument, New Byte() {0})
    End Sub

    ''' <summary>
    ''' The I2C address travels in wValue and the register in wIndex, with data as the payload.
    ''' </summary>
    Private Sub SendI2c(device As CyUSB.CyUSBDevice, register As UShort, data As Byte())
        ControlWrite(device, I2cWriteFx3, Si5351Address, register, data)
    End Sub

    ''' <summary>
    ''' bmRequestType 64 (0x40) makes each call a host-to-device vendor request, with a 2 s timeout.
    ''' A failure throws with the request code in hex. The fields are set on the device's shared
    ''' control endpoint, so two calls must not overlap for one device.
    ''' </summary>
    Private Sub ControlWrite(device As CyUSB.CyUSBDevice, request As Byte, value As UShort, index As UShort, data As Byte())
        Dim endpoint = device.ControlEndPt
        endpoint.Target = 0
        endpoint.ReqType = 64
        endpoint.Direction = 0
        endpoint.ReqCode = request
        endpoint.Value = value
        endpoint.Index = index
        endpoint.TimeOut = 2000
        Dim count = data.Length
        If Not endpoint.XferData(data, count) Then
            Throw New InvalidOperationException($"RX888 control request 0x{request:X2} failed (driver error {endpoint.LastError}).")
        End If
    End Sub

    ''' <summary>
    ''' The variance is the population variance: the mean of squares minus the square of the mean.
    ''' Rounding can push it just below zero, which is why Math.Max is used. For example, samples 1
    ''' and 3 give mean 2, then 10 / 2 - 4 = 1, so the deviation is 1.
    ''' </summary>
    Private Function CalculateStatistics(bytes As Byte(), byteCount As Integer) As CaptureResult
        Dim sampleCount = byteCount \ 2
        Dim minimum As Short = Short.MaxValue
        Dim maximum As Short = Short.MinValue
        Dim sum = 0.0R
        Dim sumSquares = 0.0R
        For index = 0 To sampleCount - 1
            Dim sample = BitConverter.ToInt16(bytes, index * 2)
            If sample < minimum Then minimum = sample
            If sample > maximum Then maximum = sample
            sum += sample
            sumSquares += CDbl(sample) * sample
        Next
        Dim mean = sum / sampleCount
        Dim variance = Math.Max(0.0R, sumSquares / sampleCount - mean * mean)
        Return New CaptureResult With {.SampleCount = sampleCount, .Minimum = minimum, .Maximum = maximum,
                                       .Mean = mean, .StandardDeviation = Math.Sqrt(variance)}
    End Function

    Friend NotInheritable Class CaptureResult
        Friend Property SampleCount As Integer
        Friend Property Minimum As Short
        Friend Property Maximum As Short
        Friend Property Mean As Double
        Friend Property StandardDeviation As Double

        Public Overrides Function ToString() As String
            Return $"Sample rate: 64,000,000 samples/second{Environment.NewLine}" &
                   $"Samples read: {SampleCount:N0}{Environment.NewLine}" &
                   $"Minimum: {Minimum:N0}{Environment.NewLine}" &
                   $"Maximum: {Maximum:N0}{Environment.NewLine}" &
                   $"Mean: {Mean:F3}{Environment.NewLine}" &
                   $"Standard deviation: {StandardDeviation:F3}"
        End Function
    End Class

    ''' <summary>
    ''' The object keeps the device list for its whole lifetime, so device and inputEndpoint stay
    ''' valid. Endpoint is handed out without a disposed check, so callers such as RunProducer must
    ''' stop reading before they dispose the session.
    ''' </summary>
    Friend NotInheritable Class StreamSession
        Implements IDisposable

        Private ReadOnly devices As CyUSB.USBDeviceList
        Private ReadOnly device As CyUSB.CyUSBDevice
        Private ReadOnly inputEndpoint As CyUSB.CyBulkEndPoint
        Private disposed As Boolean

        Friend ReadOnly Property Endpoint As CyUSB.CyBulkEndPoint
            Get
                Return inputEndpoint
            End Get
        End Property

        Friend Sub New()
            devices = New CyUSB.USBDeviceList(CyUSB.CyConst.DEVICES_CYUSB)
            For index = 0 To devices.Count - 1
                Dim candidate = TryCast(devices(index), CyUSB.CyUSBDevice)
                If candidate IsNot Nothing AndAlso candidate.VendorID = Rx888VendorId AndAlso candidate.ProductID = Rx888ProductId Then
                    device = candidate
                    Exit For
                End If
            Next
            ' These early failure paths release the list directly, because Dispose would send
            ' StopFx3 to a device or endpoint that is missing.
            If device Is Nothing Then
                devices.Dispose()
                Throw New InvalidOperationException("The operational RX888 (04B4:00F1) was not found.")
            End If
            inputEndpoint = TryCast(device.EndPointOf(&H81), CyUSB.CyBulkEndPoint)
            If inputEndpoint Is Nothing Then
                devices.Dispose()
                Throw New InvalidOperationException("RX888 bulk input endpoint 0x81 was not found.")
            End If
            Try
                SendCommand(device, StopFx3, 0)
                Configure64MhzSampleClock(device)
                ConfigureInput(device)
                SendCommand(device, StartFx3, 0)
            Catch
                ' Dispose stops streaming and releases the list. A failing stop is ignored so the
                ' first error is the one thrown.
                Try
                    Dispose()
                Catch
                End Try
                Throw
            End Try
        End Sub

        Friend Function ReadSamples() As Short()
            If disposed Then Throw New ObjectDisposedException(NameOf(StreamSession))
            Dim data = New Byte(1048575) {}
            Dim count = data.Length
            ' Each call reads up to 1 MiB with a 1 s timeout. count is cut to the bytes received,
            ' and a trailing odd byte is dropped.
            inputEndpoint.TimeOut = 1000
            If Not inputEndpoint.XferData(data, count) Then
                Throw New InvalidOperationException($"Continuous RX888 USB read failed (driver error {inputEndpoint.LastError}).")
            End If
            Dim samples = New Short(count \ 2 - 1) {}
            Buffer.BlockCopy(data, 0, samples, 0, samples.Length * 2)
            Return samples
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If disposed Then Return
            ' The flag is set before StopFx3, so a stop that throws is not retried by a second
            ' Dispose. The Finally still releases the list either way.
            disposed = True
            Try
                SendCommand(device, StopFx3, 0)
            Finally
                devices.Dispose()
            End Try
        End Sub
    End Class

End Module
