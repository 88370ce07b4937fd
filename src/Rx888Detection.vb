' Finds the first attached RX888 on the USB bus and reports whether it is in bootloader or
' operational state, using the Windows SetupAPI through P/Invoke. Detect opens a device
' information set of present USB devices and walks it by index. For each device it reads the
' instance ID and matches it against two vendor/product ID pairs. On a match, GetDeviceDescription
' and GetDeviceProperty read a readable name from the registry. The set is released in a Finally
' block whatever the outcome, and any SetupAPI failure other than end-of-list surfaces as a
' Win32Exception.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

Friend Module Rx888Detection

    ''' <summary>
    ''' DIGCF_PRESENT and DIGCF_ALLCLASSES together give only currently attached devices, across all
    ''' setup classes, since no class GUID is passed.
    ''' </summary>
    Private Const DigcfPresent As UInteger = 2
    Private Const DigcfAllClasses As UInteger = &H4UI
    ''' <summary>
    ''' SPDRP_DEVICEDESC and SPDRP_FRIENDLYNAME registry property codes, read by
    ''' GetDeviceDescription with the friendly name tried first.
    ''' </summary>
    Private Const SpdrpDeviceDesc As UInteger = 0
    Private Const SpdrpFriendlyName As UInteger = 12
    ''' <summary>
    ''' SetupDiGetClassDevs signals failure with INVALID_HANDLE_VALUE; Detect compares through
    ''' ToInt64 so the test holds for both 32-bit and 64-bit handles.
    ''' </summary>
    Private Const InvalidHandleValue As Long = -1

    ''' <summary>
    ''' Outcome of Detect; the NotFound result carries an empty InstanceId.
    ''' </summary>
    Friend Enum Rx888State
        NotFound
        Bootloader
        Operational
    End Enum

    Friend NotInheritable Class DetectionResult
        Friend Sub New(state As Rx888State, description As String, instanceId As String)
            Me.State = state
            Me.Description = description
            Me.InstanceId = instanceId
        End Sub

        Friend ReadOnly Property State As Rx888State
        Friend ReadOnly Property Description As String
        Friend ReadOnly Property InstanceId As String
    End Class

    ''' <summary>
    ''' Returns the first matching device in enumeration order, so if several units are attached
    ''' only one is reported. Throws Win32Exception when the set cannot be opened, a device cannot
    ''' be enumerated or an ID cannot be read.
    ''' </summary>
    Friend Function Detect() As DetectionResult
        ' The "USB" enumerator restricts the set to USB-enumerated devices; passing a null class
        ' GUID is accepted only because DigcfAllClasses is set.
        Dim deviceSet = SetupDiGetClassDevs(IntPtr.Zero, "USB", IntPtr.Zero,
                                            DigcfPresent Or DigcfAllClasses)

        If deviceSet.ToInt64() = InvalidHandleValue Then
            Throw New Win32Exception(Marshal.GetLastWin32Error(),
                                      "Unable to enumerate USB devices.")
        End If

        Try
            Dim memberIndex As UInteger = 0

            Do
                ' cbSize must equal the structure size before every SetupDiEnumDeviceInfo call, so
                ' a fresh structure is built on each pass.
                Dim deviceInfo As New SpDevInfoData() With {
                    .cbSize = CUInt(Marshal.SizeOf(Of SpDevInfoData)())
                }

                If Not SetupDiEnumDeviceInfo(deviceSet, memberIndex, deviceInfo) Then
                    Dim enumError = Marshal.GetLastWin32Error()
                    ' 259 is ERROR_NO_MORE_ITEMS, returned once memberIndex passes the last
                    ' device; it ends the search normally, while any other error aborts it.
                    If enumError = 259 Then
                        Exit Do
                    End If

                    Throw New Win32Exception(enumError,
                                              "Unable to enumerate a USB device.")
                End If

                Dim instanceId = GetInstanceId(deviceSet, deviceInfo)

                ' Each device is tested for the bootloader ID before the operational ID. The match
                ' is a case-insensitive substring search, so it holds whatever prefix or serial
                ' surrounds the pair.
                If instanceId.IndexOf("VID_04B4&PID_00F3",
                                       StringComparison.OrdinalIgnoreCase) >= 0 Then

                    ' The description is read only after a match, so unrelated devices cost no
                    ' registry reads.
                    Return New DetectionResult(Rx888State.Bootloader,
                                                GetDeviceDescription(deviceSet, deviceInfo),
                                                instanceId)
                End If

                If instanceId.IndexOf("VID_04B4&PID_00F1",
                                       StringComparison.OrdinalIgnoreCase) >= 0 Then

                    Return New DetectionResult(Rx888State.Operational,
                                                GetDeviceDescription(deviceSet, deviceInfo),
                                                instanceId)
                End If

                memberIndex += 1UI
            Loop

        Finally
            ' Runs on every exit path, including the Return statements inside the loop and thrown
            ' exceptions, so the device information set is released each time.
            SetupDiDestroyDeviceInfoList(deviceSet)
        End Try

        ' Reached only when enumeration ends with error 259 and no device matched.
        Return New DetectionResult(Rx888State.NotFound,
                                    "No RX888 device found",
                                    String.Empty)
    End Function

    ''' <summary>
    ''' Reads the instance ID into a 512-character buffer without consulting requiredSize. Any
    ''' failure throws, and the exception propagates out of Detect after its Finally releases the
    ''' set.
    ''' </summary>
    Private Function GetInstanceId(deviceSet As IntPtr,
                                   ByRef device As SpDevInfoData) As String
        Dim buffer = New StringBuilder(512)
        Dim requiredSize As UInteger

        If Not SetupDiGetDeviceInstanceId(deviceSet, device, buffer,
                                           CUInt(buffer.Capacity), requiredSize) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error(),
                                      "Unable to read a USB device ID.")
        End If

        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' Prefers the friendly name, then the device description, and falls back to a fixed name when
    ''' both are empty or whitespace, so the result is never empty.
    ''' </summary>
    Private Function GetDeviceDescription(deviceSet As IntPtr,
                                          ByRef device As SpDevInfoData) As String
        Dim description = GetDeviceProperty(deviceSet, device, SpdrpFriendlyName)
        If Not String.IsNullOrWhiteSpace(description) Then
            Return description
        End If

        description = GetDeviceProperty(deviceSet, device, SpdrpDeviceDesc)
        If Not String.IsNullOrWhiteSpace(description) Then
            Return description
        End If

        Return "RX888 MkII"
    End Function

    ''' <summary>
    ''' Reads a string property into a 1024-byte buffer. A failed read, including one whose value
    ''' needs more than the buffer holds, yields an empty string, which GetDeviceDescription treats
    ''' as absent.
    ''' </summary>
    Private Function GetDeviceProperty(deviceSet As IntPtr,
                                       ByRef device As SpDevInfoData,
                                       propertyCode As UInteger) As String
        Dim buffer = New Byte(1023) {}
        Dim propertyType As UInteger
        Dim requiredSize As UInteger

        If Not SetupDiGetDeviceRegistryProperty(deviceSet, device, propertyCode,
                                                 propertyType, buffer,
                                                 CUInt(buffer.Length), requiredSize) Then
            Return String.Empty
        End If

        ' requiredSize is in bytes and includes the two-byte terminating null, which is dropped: a
        ' 20-byte result gives 18 bytes, or 9 characters. Min caps the size at the buffer length,
        ' and Max stops a size below 2 from going negative.
        Dim stringBytes = Math.Max(0,
                                   CInt(Math.Min(requiredSize,
                                                 CUInt(buffer.Length))) - 2)
        ' TrimEnd strips any further trailing nulls that fall inside the reported size.
        Return Encoding.Unicode.GetString(buffer, 0, stringBytes).TrimEnd(ControlChars.NullChar)
    End Function

    ''' <summary>
    ''' Mirrors SP_DEVINFO_DATA. Reserved is pointer-sized, so the marshalled size is 28 bytes in a
    ''' 32-bit process and 32 in a 64-bit one, and Marshal.SizeOf follows it into cbSize.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SpDevInfoData
        Public cbSize As UInteger
        Public ClassGuid As Guid
        Public DevInst As UInteger
        Public Reserved As UIntPtr
    End Structure

    <DllImport("setupapi.dll",
        EntryPoint:="SetupDiGetClassDevs",
        CharSet:=CharSet.Unicode,
        SetLastError:=True)>
    Private Function SetupDiGetClassDevs(classGuid As IntPtr,
                                         enumerator As String,
                                         hwndParent As IntPtr,
                                         flags As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' Returns False with error 259 once the index is past the end, which is what ends Detect's
    ''' loop.
    ''' </summary>
    <DllImport("setupapi.dll",
        EntryPoint:="SetupDiEnumDeviceInfo",
        SetLastError:=True)>
    Private Function SetupDiEnumDeviceInfo(deviceInfoSet As IntPtr,
                                           memberIndex As UInteger,
                                           ByRef deviceInfoData As SpDevInfoData) As Boolean
    End Function

    <DllImport("setupapi.dll",
        EntryPoint:="SetupDiGetDeviceInstanceId",
        CharSet:=CharSet.Unicode,
        SetLastError:=True)>
    Private Function SetupDiGetDeviceInstanceId(deviceInfoSet As IntPtr,
                                                ByRef deviceInfoData As SpDevInfoData,
                                                deviceInstanceId As StringBuilder,
                                                deviceInstanceIdSize As UInteger,
                                                ByRef requiredSize As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' CharSet.Unicode binds the wide-character entry point, so string properties arrive as UTF-16,
    ''' matching Encoding.Unicode in GetDeviceProperty.
    ''' </summary>
    <DllImport("setupapi.dll",
        EntryPoint:="SetupDiGetDeviceRegistryProperty",
        CharSet:=CharSet.Unicode,
        SetLastError:=True)>
    Private Function SetupDiGetDeviceRegistryProperty(deviceInfoSet As IntPtr,
                                                       ByRef deviceInfoData As SpDevInfoData,
                                                       propertyCode As UInteger,
                                                       ByRef propertyRegDataType As UInteger,
                                                       propertyBuffer As Byte(),
                                                       propertyBufferSize As UInteger,
                                                       ByRef requiredSize As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Frees the set opened by SetupDiGetClassDevs; Detect calls it from its Finally block.
    ''' </summary>
    <DllImport("setupapi.dll",
        EntryPoint:="SetupDiDestroyDeviceInfoList",
        SetLastError:=True)>
    Private Function SetupDiDestroyDeviceInfoList(deviceInfoSet As IntPtr) As Boolean
    End Function

End Module
