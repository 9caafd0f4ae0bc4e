Imports System.Runtime.InteropServices

' --- Media Foundation COM interface definitions. Only the methods that are
'     called spell out their real signatures; the others are kept as
'     placeholder slots so the vtable stays in the right order. ---

<ComImport>
<Guid("2CD2D921-C447-44A7-A13C-4ADABFC247E3")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IMFAttributesNative
    ''' <summary>
    ''' The order of these members must match the native vtable. Removing or reordering any
    ''' slot, even one that is never called, shifts every later method onto the wrong entry.
    ''' InterfaceIsIUnknown supplies the three IUnknown slots before these.
    ''' </summary>
    <PreserveSig> Function GetItem() As Integer
    <PreserveSig> Function GetItemType() As Integer
    <PreserveSig> Function CompareItem() As Integer
    <PreserveSig> Function Compare() As Integer
    <PreserveSig> Function GetUINT32() As Integer
    <PreserveSig> Function GetUINT64() As Integer
    <PreserveSig> Function GetDouble() As Integer
    <PreserveSig> Function GetGUID() As Integer
    <PreserveSig> Function GetStringLength() As Integer
    <PreserveSig> Function GetString() As Integer
    <PreserveSig> Function GetAllocatedString() As Integer
    <PreserveSig> Function GetBlobSize() As Integer
    <PreserveSig> Function GetBlob() As Integer
    <PreserveSig> Function GetAllocatedBlob() As Integer
    <PreserveSig> Function GetUnknown() As Integer
    <PreserveSig> Function SetItem() As Integer
    <PreserveSig> Function DeleteItem() As Integer
    <PreserveSig> Function DeleteAllItems() As Integer
    ''' <summary>
    ''' LPStruct passes the Guid by pointer, as the native REFGUID parameter expects.
    ''' </summary>
    <PreserveSig> Function SetUINT32(<MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, value As Integer) As Integer
    <PreserveSig> Function SetUINT64(<MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, value As ULong) As Integer
    <PreserveSig> Function SetDouble() As Integer
    <PreserveSig> Function SetGUID(<MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid,
                                   <MarshalAs(UnmanagedType.LPStruct)> value As Guid) As Integer
    <PreserveSig> Function SetString() As Integer
    <PreserveSig> Function SetBlob() As Integer
    <PreserveSig> Function SetUnknown() As Integer
    <PreserveSig> Function LockStore() As Integer
    <PreserveSig> Function UnlockStore() As Integer
    <PreserveSig> Function GetCount() As Integer
    <PreserveSig> Function GetItemByIndex() As Integer
    <PreserveSig> Function CopyAllItems() As Integer
End Interface

<ComImport>
<Guid("045FA593-8799-42B8-BC8D-8968C6453507")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IMFMediaBufferNative
    ''' <summary>
    ''' PreserveSig returns the HRESULT as an Integer instead of throwing, so every caller must
    ''' check it. A successful Lock must be paired with Unlock.
    ''' </summary>
    <PreserveSig> Function Lock(ByRef data As IntPtr, ByRef maxLength As Integer, ByRef currentLength As Integer) As Integer
    <PreserveSig> Function Unlock() As Integer
    <PreserveSig> Function GetCurrentLength() As Integer
    ''' <summary>
    ''' Tells the buffer how many bytes are valid after data is written through the locked
    ''' pointer.
    ''' </summary>
    <PreserveSig> Function SetCurrentLength(length As Integer) As Integer
    <PreserveSig> Function GetMaxLength() As Integer
End Interface
