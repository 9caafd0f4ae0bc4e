''' <summary>
''' The OpenCL 1.2 calls the GPU engine uses, bound to OpenCL.dll (under Mono the dllmap in
''' App.config sends it to libOpenCL.so.1). Handles are IntPtr; error codes are Integer (0 =
''' CL_SUCCESS). Each call whose array or value argument has a fixed type has its own
''' declaration (clEnqueueWriteBufferFloat/Int, clSetKernelArgMem/Int/Float).
''' </summary>
Friend NotInheritable Class OpenClApi

    ''' <summary>
    ''' Every call below returns one of these error codes. Only CL_SUCCESS (0) means the call
    ''' worked, and Check and ErrorName both compare against this constant.
    ''' </summary>
    Public Const CL_SUCCESS As Integer = 0
    Public Const CL_DEVICE_NOT_FOUND As Integer = -1
    ''' <summary>
    ''' ErrorName matches this value through the constant rather than a literal. The ICD loader
    ''' returns it when no platform driver is registered.
    ''' </summary>
    Public Const CL_PLATFORM_NOT_FOUND_KHR As Integer = -1001
    ''' <summary>
    ''' This is a single bit of the device type bitfield, so it is Long to match ReadLong in
    ''' GpuDeviceInfo. A device is a GPU when And-ing its type with this bit gives a non-zero
    ''' result.
    ''' </summary>
    Public Const CL_DEVICE_TYPE_GPU As Long = 4
    ''' <summary>
    ''' All the low 32 bits are set, so clGetDeviceIDs matches every device type bit. It is ULong
    ''' because the deviceType parameter is a 64-bit bitfield.
    ''' </summary>
    Public Const CL_DEVICE_TYPE_ALL As ULong = &HFFFFFFFFUL
    ''' <summary>
    ''' These are parameter names for clGetDeviceInfo and clGetProgramBuildInfo. They are UInteger
    ''' to match the name argument of those calls.
    ''' </summary>
    Public Const CL_DEVICE_TYPE As UInteger = &H1000
    Public Const CL_DEVICE_MAX_MEM_ALLOC_SIZE As UInteger = &H1010
    Public Const CL_DEVICE_NAME As UInteger = &H102B
    Public Const CL_PROGRAM_BUILD_LOG As UInteger = &H1183

    ''' <summary>
    ''' The class is only a holder for declarations and shared helpers, so it cannot be created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This is called twice. First, numEntries 0 with platforms Nothing fills only numPlatforms.
    ''' Then an array of that length is passed, and the count is written back again.
    ''' </summary>
    Public Declare Function clGetPlatformIDs Lib "OpenCL.dll" (ByVal numEntries As UInteger, ByVal platforms As IntPtr(), ByRef numPlatforms As UInteger) As Integer
    ''' <summary>
    ''' This uses the same two-step count-then-fill pattern as clGetPlatformIDs, done per platform.
    ''' </summary>
    Public Declare Function clGetDeviceIDs Lib "OpenCL.dll" (ByVal platform As IntPtr, ByVal deviceType As ULong, ByVal numEntries As UInteger, ByVal devices As IntPtr(),
                                                        ByRef numDevices As UInteger) As Integer
    ''' <summary>value Nothing with size 0 asks only for the size (sizeRet).</summary>
    Public Declare Function clGetDeviceInfo Lib "OpenCL.dll" (ByVal device As IntPtr, ByVal name As UInteger, ByVal size As IntPtr,
                                                         <Runtime.InteropServices.Out()> ByVal value As Byte(), ByRef sizeRet As IntPtr) As Integer
    ''' <summary>
    ''' size and sizeRet are IntPtr so they match the width of size_t on 32-bit and 64-bit
    ''' processes. Out makes the marshaller copy the filled bytes back into the managed array.
    ''' </summary>
    Public Declare Function clGetProgramBuildInfo Lib "OpenCL.dll" (ByVal program As IntPtr, ByVal device As IntPtr, ByVal name As UInteger, ByVal size As IntPtr,
                                                               <Runtime.InteropServices.Out()> ByVal value As Byte(), ByRef sizeRet As IntPtr) As Integer

    ''' <summary>
    ''' Unlike the other calls, create functions return the new handle and report their error
    ''' through the ByRef err. That code must be checked separately, because the handle alone does
    ''' not carry it.
    ''' </summary>
    Public Declare Function clCreateContext Lib "OpenCL.dll" (ByVal properties As IntPtr(), ByVal numDevices As UInteger, ByVal devices As IntPtr(),
                                                         ByVal notify As IntPtr, ByVal userData As IntPtr, ByRef err As Integer) As IntPtr
    ''' <summary>
    ''' properties is a 64-bit bitfield, hence ULong.
    ''' </summary>
    Public Declare Function clCreateCommandQueue Lib "OpenCL.dll" (ByVal context As IntPtr, ByVal device As IntPtr, ByVal properties As ULong, ByRef err As Integer) As IntPtr
    ''' <summary>lengths Nothing: every source string is NUL-terminated.</summary>
    Public Declare Ansi Function clCreateProgramWithSource Lib "OpenCL.dll" (ByVal context As IntPtr, ByVal count As UInteger, ByVal sources As String(),
                                                                        ByVal lengths As IntPtr(), ByRef err As Integer) As IntPtr
    ''' <summary>
    ''' Ansi marshals options as a single-byte, NUL-terminated string, as OpenCL expects.
    ''' </summary>
    Public Declare Ansi Function clBuildProgram Lib "OpenCL.dll" (ByVal program As IntPtr, ByVal numDevices As UInteger, ByVal devices As IntPtr(), ByVal options As String,
                                                             ByVal notify As IntPtr, ByVal userData As IntPtr) As Integer
    ''' <summary>
    ''' size is a byte count, not an element count. For example, a buffer of 1000 Single values
    ''' needs an IntPtr of 4000.
    ''' </summary>
    Public Declare Function clCreateBuffer Lib "OpenCL.dll" (ByVal context As IntPtr, ByVal flags As ULong, ByVal size As IntPtr, ByVal hostPtr As IntPtr, ByRef err As Integer) As IntPtr
    ''' <summary>
    ''' The Float and Int aliases bind one native entry point twice, so the marshaller knows the
    ''' array element type. blocking is a cl_bool, where non-zero waits until the copy is done.
    ''' </summary>
    Public Declare Function clEnqueueWriteBufferFloat Lib "OpenCL.dll" Alias "clEnqueueWriteBuffer" (ByVal queue As IntPtr, ByVal buffer As IntPtr, ByVal blocking As UInteger,
                                                                                                ByVal offset As IntPtr, ByVal size As IntPtr, ByVal data As Single(),
                                                                                                ByVal numEvents As UInteger, ByVal waitList As IntPtr, ByVal evt As IntPtr) As Integer
    Public Declare Function clEnqueueWriteBufferInt Lib "OpenCL.dll" Alias "clEnqueueWriteBuffer" (ByVal queue As IntPtr, ByVal buffer As IntPtr, ByVal blocking As UInteger,
                                                                                              ByVal offset As IntPtr, ByVal size As IntPtr, ByVal data As Integer(),
                                                                                              ByVal numEvents As UInteger, ByVal waitList As IntPtr, ByVal evt As IntPtr) As Integer
    ''' <summary>
    ''' The managed array is pinned only for the length of the call. The read must therefore be
    ''' blocking for the data to be in the array when the call returns.
    ''' </summary>
    Public Declare Function clEnqueueReadBufferFloat Lib "OpenCL.dll" Alias "clEnqueueReadBuffer" (ByVal queue As IntPtr, ByVal buffer As IntPtr, ByVal blocking As UInteger,
                                                                                              ByVal offset As IntPtr, ByVal size As IntPtr,
                                                                                              <Runtime.InteropServices.Out()> ByVal data As Single(),
                                                                                              ByVal numEvents As UInteger, ByVal waitList As IntPtr, ByVal evt As IntPtr) As Integer
    ''' <summary>
    ''' name must match a kernel function in a program that has already been built. It is passed as
    ''' an Ansi string.
    ''' </summary>
    Public Declare Ansi Function clCreateKernel Lib "OpenCL.dll" (ByVal program As IntPtr, ByVal name As String, ByRef err As Integer) As IntPtr
    ''' <summary>The argument value is passed by its address; size is the size of the value.</summary>
    Public Declare Function clSetKernelArgMem Lib "OpenCL.dll" Alias "clSetKernelArg" (ByVal kernel As IntPtr, ByVal index As UInteger, ByVal size As IntPtr, ByRef value As IntPtr) As Integer
    ''' <summary>
    ''' As with the Mem variant, size is the byte size of the value passed by address. That is 4
    ''' here and for Single, and IntPtr.Size for a buffer handle.
    ''' </summary>
    Public Declare Function clSetKernelArgInt Lib "OpenCL.dll" Alias "clSetKernelArg" (ByVal kernel As IntPtr, ByVal index As UInteger, ByVal size As IntPtr, ByRef value As Integer) As Integer
    Public Declare Function clSetKernelArgFloat Lib "OpenCL.dll" Alias "clSetKernelArg" (ByVal kernel As IntPtr, ByVal index As UInteger, ByVal size As IntPtr, ByRef value As Single) As Integer
    ''' <summary>offset and local may be Nothing (no offset, work-group size chosen by the driver).</summary>
    Public Declare Function clEnqueueNDRangeKernel Lib "OpenCL.dll" (ByVal queue As IntPtr, ByVal kernel As IntPtr, ByVal workDim As UInteger, ByVal offset As IntPtr(),
                                                                ByVal globalSize As IntPtr(), ByVal localSize As IntPtr(), ByVal numEvents As UInteger,
                                                                ByVal waitList As IntPtr, ByVal evt As IntPtr) As Integer
    ''' <summary>
    ''' This blocks until every command queued so far has finished on the device.
    ''' </summary>
    Public Declare Function clFinish Lib "OpenCL.dll" (ByVal queue As IntPtr) As Integer
    ''' <summary>
    ''' Each release drops one reference to a handle returned by a create call. The handle must not
    ''' be used after its last release.
    ''' </summary>
    Public Declare Function clReleaseMemObject Lib "OpenCL.dll" (ByVal memObject As IntPtr) As Integer
    Public Declare Function clReleaseKernel Lib "OpenCL.dll" (ByVal kernel As IntPtr) As Integer
    Public Declare Function clReleaseProgram Lib "OpenCL.dll" (ByVal program As IntPtr) As Integer
    Public Declare Function clReleaseCommandQueue Lib "OpenCL.dll" (ByVal queue As IntPtr) As Integer
    Public Declare Function clReleaseContext Lib "OpenCL.dll" (ByVal context As IntPtr) As Integer

    ''' <summary>
    ''' Throws an InvalidOperationException naming the call and the error when err is not
    ''' CL_SUCCESS, e.g. "clCreateBuffer failed: CL_INVALID_BUFFER_SIZE (-61)".
    ''' </summary>
    Public Shared Sub Check(ByVal err As Integer, ByVal what As String)
        ' Any code other than zero throws, positive or negative. The message always carries the
        ' number, even for codes ErrorName does not know.
        If err <> CL_SUCCESS Then Throw New InvalidOperationException(what & " failed: " & ErrorName(err))
    End Sub

    ''' <summary>The name of an OpenCL error code with the code, e.g. "CL_OUT_OF_RESOURCES (-5)".</summary>
    Public Shared Function ErrorName(ByVal err As Integer) As String
        Dim name As String
        ' Only the codes listed below get a name. Any other code, such as -7, gives "OpenCL error
        ' (-7)".
        Select Case err
            Case 0 : name = "CL_SUCCESS"
            Case -1 : name = "CL_DEVICE_NOT_FOUND"
            Case -2 : name = "CL_DEVICE_NOT_AVAILABLE"
            Case -3 : name = "CL_COMPILER_NOT_AVAILABLE"
            Case -4 : name = "CL_MEM_OBJECT_ALLOCATION_FAILURE"
            Case -5 : name = "CL_OUT_OF_RESOURCES"
            Case -6 : name = "CL_OUT_OF_HOST_MEMORY"
            Case -11 : name = "CL_BUILD_PROGRAM_FAILURE"
            Case -30 : name = "CL_INVALID_VALUE"
            Case -32 : name = "CL_INVALID_PLATFORM"
            Case -33 : name = "CL_INVALID_DEVICE"
            Case -34 : name = "CL_INVALID_CONTEXT"
            Case -36 : name = "CL_INVALID_COMMAND_QUEUE"
            Case -38 : name = "CL_INVALID_MEM_OBJECT"
            Case -44 : name = "CL_INVALID_PROGRAM"
            Case -45 : name = "CL_INVALID_PROGRAM_EXECUTABLE"
            Case -46 : name = "CL_INVALID_KERNEL_NAME"
            Case -48 : name = "CL_INVALID_KERNEL"
            Case -49 : name = "CL_INVALID_ARG_INDEX"
            Case -50 : name = "CL_INVALID_ARG_VALUE"
            Case -51 : name = "CL_INVALID_ARG_SIZE"
            Case -52 : name = "CL_INVALID_KERNEL_ARGS"
            Case -53 : name = "CL_INVALID_WORK_DIMENSION"
            Case -54 : name = "CL_INVALID_WORK_GROUP_SIZE"
            Case -61 : name = "CL_INVALID_BUFFER_SIZE"
            Case -63 : name = "CL_INVALID_GLOBAL_WORK_SIZE"
            Case CL_PLATFORM_NOT_FOUND_KHR : name = "CL_PLATFORM_NOT_FOUND_KHR"
            Case Else : name = "OpenCL error"
        End Select
        ' The & operator turns the Integer into text, so an err of 0 gives "CL_SUCCESS (0)".
        Return name & " (" & err & ")"
    End Function

    ''' <summary>The compiler's log for program on device, trimmed; "" when there is none.</summary>
    Public Shared Function BuildLog(ByVal program As IntPtr, ByVal device As IntPtr) As String
        ' size starts at zero and receives the log length in bytes from the first call.
        Dim size As IntPtr = IntPtr.Zero
        ' A failed query, or a size of 0 or 1, leaves at most the terminating NUL. That case
        ' returns "" without reading.
        If clGetProgramBuildInfo(program, device, CL_PROGRAM_BUILD_LOG, IntPtr.Zero, Nothing, size) <> CL_SUCCESS OrElse size.ToInt64() <= 1 Then Return ""
        ' The buffer is sized exactly to the reported byte count, terminating NUL included.
        Dim bytes(CInt(size.ToInt64()) - 1) As Byte
        ' The same size variable is passed both as the buffer length and as the returned length.
        If clGetProgramBuildInfo(program, device, CL_PROGRAM_BUILD_LOG, size, bytes, size) <> CL_SUCCESS Then Return ""
        ' Trim does not treat NUL as white space, so the terminating NUL is stripped first with
        ' TrimEnd.
        Return Encoding.UTF8.GetString(bytes).TrimEnd(ChrW(0)).Trim()
    End Function
End Class
