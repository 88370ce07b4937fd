' Stand-in for Cypress's CyUSB .NET library and for the RX888 behind it: these machines have no
' USB driver or receiver. RX888_STUB_USB lists the devices attached (VID:PID hex pairs, comma
' separated); RX888_STUB_TONE_MHZ sets the one test tone at the receiver's input (default 10).
' The receiver keeps the effect of the vendor requests it is sent and computes its ADC samples.
Imports System.Buffers.Binary
Imports System.Globalization

Public NotInheritable Class CyConst
    Public Const DEVICES_CYUSB As Byte = 1
End Class

Public NotInheritable Class USBDeviceList
    Implements IDisposable

    Private ReadOnly devices As New List(Of USBDevice)

    Public Sub New(deviceMask As Byte)
        Dim attached = Environment.GetEnvironmentVariable("RX888_STUB_USB")
        If String.IsNullOrWhiteSpace(attached) Then Return
        For Each entry In attached.Split(","c)
            Dim ids = entry.Trim().Split(":"c)
            devices.Add(New CyUSBDevice(UShort.Parse(ids(0), NumberStyles.HexNumber), UShort.Parse(ids(1), NumberStyles.HexNumber)))
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return devices.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As USBDevice
        Get
            Return devices(index)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        devices.Clear()
    End Sub
End Class

Public MustInherit Class USBDevice
End Class

Public NotInheritable Class CyUSBDevice
    Inherits USBDevice

    Private Const SampleRate As Double = 64000000.0R
    Private ReadOnly bulkInput As CyBulkEndPoint
    Private ReadOnly random As New Random(888)
    Private ReadOnly toneHz As Double
    Private phase As Double
    Friend ClockSet As Boolean
    Friend Streaming As Boolean
    Friend TunerOn As Boolean
    Friend Gpio As UInteger
    Friend TunerCentreHz As ULong
    Friend ReadOnly Arguments As New Dictionary(Of UShort, UShort)

    Friend Sub New(vendorId As UShort, productId As UShort)
        Me.VendorID = vendorId
        Me.ProductID = productId
        ControlEndPt = New CyControlEndPoint(Me)
        ' Only the operational firmware (00F1) has the bulk input endpoint.
        If productId = &HF1US Then bulkInput = New CyBulkEndPoint(Me)
        Dim tone = Environment.GetEnvironmentVariable("RX888_STUB_TONE_MHZ")
        toneHz = If(String.IsNullOrWhiteSpace(tone), 10.0R, Double.Parse(tone, CultureInfo.InvariantCulture)) * 1000000.0R
    End Sub

    Public ReadOnly Property VendorID As UShort
    Public ReadOnly Property ProductID As UShort
    Public ReadOnly Property ControlEndPt As CyControlEndPoint

    Public Function EndPointOf(address As Byte) As CyUSBEndPoint
        Return If(address = &H81, bulkInput, Nothing)
    End Function

    Private Function Argument(id As UShort) As Integer
        Dim value As UShort
        Arguments.TryGetValue(id, value)
        Return value
    End Function

    ''' <summary>
    ''' Fills the buffer with little-endian Int16 samples of the tone on the selected path, with
    ''' the phase running on from the previous read, plus uniform noise of +-16 counts.
    ''' </summary>
    Friend Sub FillSamples(buffer As Byte(), count As Integer)
        Dim frequency, amplitude As Double
        If (Gpio And &H8000UI) <> 0 Then
            ' The tuner mixes the tone down to its 4.57 MHz IF and turns the spectrum over; the
            ' tone is heard only while the tuner is on and the IF lies between 0 and 32 MHz.
            frequency = 4570000.0R - (toneHz - TunerCentreHz)
            amplitude = 8192.0R * 10.0R ^ (-1.0R * Argument(1) / 20.0R)
            If Not TunerOn OrElse frequency < 0 OrElse frequency > SampleRate / 2 Then amplitude = 0
        Else
            frequency = toneHz
            amplitude = 8192.0R * 10.0R ^ (-0.5R * Argument(&HA) / 20.0R)
        End If
        Dim stepSize = 2.0R * Math.PI * frequency / SampleRate
        For index = 0 To count \ 2 - 1
            Dim value = amplitude * Math.Sin(phase) + (random.NextDouble() * 32.0R - 16.0R)
            phase = (phase + stepSize) Mod (2.0R * Math.PI)
            Dim sample = CShort(Math.Max(Short.MinValue, Math.Min(Short.MaxValue, Math.Round(value))))
            buffer(index * 2) = CByte(sample And &HFF)
            buffer(index * 2 + 1) = CByte((sample >> 8) And &HFF)
        Next
    End Sub
End Class

Public MustInherit Class CyUSBEndPoint
    Protected ReadOnly Device As CyUSBDevice

    Protected Sub New(device As CyUSBDevice)
        Me.Device = device
    End Sub

    Public Property TimeOut As UInteger
    Public Property LastError As UInteger

    Public MustOverride Function XferData(ByRef buffer As Byte(), ByRef count As Integer) As Boolean
End Class

Public NotInheritable Class CyBulkEndPoint
    Inherits CyUSBEndPoint

    Friend Sub New(device As CyUSBDevice)
        MyBase.New(device)
    End Sub

    Public Property NtStatus As UInteger

    Public Overrides Function XferData(ByRef buffer As Byte(), ByRef count As Integer) As Boolean
        If Not Device.ClockSet OrElse Not Device.Streaming Then
            ' Without a sample clock or a started stream nothing arrives before the time-out.
            count = 0
            LastError = 121UI
            NtStatus = &HC00000B5UI
            Return False
        End If
        count = Math.Min(count, buffer.Length)
        Device.FillSamples(buffer, count)
        LastError = 0
        NtStatus = 0
        Return True
    End Function
End Class

Public NotInheritable Class CyControlEndPoint
    Inherits CyUSBEndPoint

    Friend Sub New(device As CyUSBDevice)
        MyBase.New(device)
    End Sub

    Public Property Target As Byte
    Public Property ReqType As Byte
    Public Property Direction As Byte
    Public Property ReqCode As Byte
    Public Property Value As UShort
    Public Property Index As UShort

    Public Overrides Function XferData(ByRef buffer As Byte(), ByRef count As Integer) As Boolean
        Select Case ReqCode
            Case &HAA
                Device.Streaming = True
            Case &HAB
                Device.Streaming = False
            Case &HAE
                ' An I2C write reaches only the clock generator at address 0xC0.
                If Value <> &HC0 Then Return Failed()
                Device.ClockSet = True
            Case &HB6
                Device.Arguments(Index) = Value
            Case &HAD
                Device.Gpio = BinaryPrimitives.ReadUInt32LittleEndian(buffer)
            Case &HB4
                Device.TunerOn = True
            Case &HB8
                Device.TunerOn = False
            Case &HB5
                Device.TunerCentreHz = BinaryPrimitives.ReadUInt64LittleEndian(buffer)
            Case Else
                Return Failed()
        End Select
        LastError = 0
        Return True
    End Function

    Private Function Failed() As Boolean
        ' ERROR_GEN_FAILURE: the device stalls a request it does not take.
        LastError = 31UI
        Return False
    End Function
End Class
