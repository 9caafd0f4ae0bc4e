''' <summary>
''' One OpenCL device as the GPU engine needs it: its name, the platform it belongs to, its
''' handle and the largest single buffer it can allocate.
''' </summary>
Friend NotInheritable Class GpuDeviceInfo
    Public Property Name As String
    Public Property PlatformId As IntPtr
    Public Property DeviceId As IntPtr
    ''' <summary>CL_DEVICE_MAX_MEM_ALLOC_SIZE in bytes; 0 when the device does not tell.</summary>
    Public Property MaxAllocation As Long

    ''' <summary>
    ''' Every device of every OpenCL platform, GPUs first (otherwise in platform and device
    ''' order). Empty when there is no platform. Without an OpenCL library the
    ''' DllNotFoundException reaches the caller.
    ''' </summary>
    Public Shared Function FindAll() As List(Of GpuDeviceInfo)
        Dim gpus As New List(Of GpuDeviceInfo)()
        Dim others As New List(Of GpuDeviceInfo)()
        Dim platformCount As UInteger = 0
        ' The ICD loader answers CL_PLATFORM_NOT_FOUND_KHR when no driver is registered.
        If OpenClApi.clGetPlatformIDs(0UI, Nothing, platformCount) <> OpenClApi.CL_SUCCESS OrElse platformCount = 0 Then Return gpus
        Dim platforms(CInt(platformCount) - 1) As IntPtr
        OpenClApi.Check(OpenClApi.clGetPlatformIDs(platformCount, platforms, platformCount), "clGetPlatformIDs")
        For Each platform In platforms
            Dim deviceCount As UInteger = 0
            ' A platform without devices answers CL_DEVICE_NOT_FOUND; it is skipped.
            If OpenClApi.clGetDeviceIDs(platform, OpenClApi.CL_DEVICE_TYPE_ALL, 0UI, Nothing, deviceCount) <> OpenClApi.CL_SUCCESS OrElse deviceCount = 0 Then Continue For
            Dim devices(CInt(deviceCount) - 1) As IntPtr
            OpenClApi.Check(OpenClApi.clGetDeviceIDs(platform, OpenClApi.CL_DEVICE_TYPE_ALL, deviceCount, devices, deviceCount), "clGetDeviceIDs")
            For Each device In devices
                Dim info As New GpuDeviceInfo With {
                    .Name = Encoding.UTF8.GetString(DeviceInfo(device, OpenClApi.CL_DEVICE_NAME)).TrimEnd(ChrW(0)).Trim(),
                    .PlatformId = platform,
                    .DeviceId = device,
                    .MaxAllocation = ReadLong(DeviceInfo(device, OpenClApi.CL_DEVICE_MAX_MEM_ALLOC_SIZE))}
                If (ReadLong(DeviceInfo(device, OpenClApi.CL_DEVICE_TYPE)) And OpenClApi.CL_DEVICE_TYPE_GPU) <> 0 Then gpus.Add(info) Else others.Add(info)
            Next
        Next
        gpus.AddRange(others)
        Return gpus
    End Function

    ''' <summary>The raw bytes of one clGetDeviceInfo value; none when the query fails.</summary>
    Private Shared Function DeviceInfo(ByVal device As IntPtr, ByVal name As UInteger) As Byte()
        Dim size As IntPtr = IntPtr.Zero
        If OpenClApi.clGetDeviceInfo(device, name, IntPtr.Zero, Nothing, size) <> OpenClApi.CL_SUCCESS Then Return New Byte(-1) {}
        Dim bytes(CInt(size.ToInt64()) - 1) As Byte
        If OpenClApi.clGetDeviceInfo(device, name, size, bytes, size) <> OpenClApi.CL_SUCCESS Then Return New Byte(-1) {}
        Return bytes
    End Function

    Private Shared Function ReadLong(ByVal bytes As Byte()) As Long
        Return If(bytes.Length >= 8, BitConverter.ToInt64(bytes, 0), 0L)
    End Function
End Class
