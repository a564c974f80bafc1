Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports Microsoft.Win32

#Region "Interfaces"

''' <summary>
''' ComImport declares an interface defined outside .NET, so the Guid, the member order and the
''' DispIds must stay as they are. Dual callers bind either through the vtable, which follows
''' declaration order, or through IDispatch by DispId. Reordering, inserting or removing members
''' breaks one kind of caller or the other.
''' </summary>
<ComImport(), _
 Guid("B20ABCFA-3858-11d6-8F7F-0000861EF01D"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface INetType
    <DispId(1)> _
    ReadOnly Property Name() As String
    <DispId(2)> _
    ReadOnly Property VT() As Int32
    <DispId(3)> _
    Sub Connect(ByVal cookie As IntPtr)
    <DispId(4)> _
    Function Createable() As Boolean
    <DispId(5)> _
    Sub Disconnect()
    ''' <summary>
    ''' Args is ByRef, so the callee can hand back a different array. Each element crosses as a
    ''' dispatch pointer in a VT_DISPATCH SafeArray. Names crosses as a BSTR SafeArray, and Ex is
    ''' ByRef so a box can be returned through it.
    ''' </summary>
    <DispId(6)> _
    Function InvokeMember(ByVal Box As INetBox, ByVal MemberName As String, _
        ByVal InvokeKind As Short, _
        <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> _
        ByRef Args() As INetBox, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> _
         ByVal Names() As String, ByRef Ex As INetBox) As INetBox
    <DispId(7)> _
    Function Keywords() As String
    <DispId(8)> _
    Function Validate(ByVal MemberName As String, _
                       ByVal InvokeKind As Short, _
                       <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> _
                       ByVal vts() As Integer, _
                       <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> _
                       ByVal Names() As String) As Integer
End Interface

<ComImport(), _
 Guid("B20ABCF9-3858-11d6-8F7F-0000861EF01D"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface INetBox
    <DispId(1)> _
    Function GetValue() As Object
    ''' <summary>
    ''' A ByRef Object marshals as a VARIANT pointer.
    ''' </summary>
    <DispId(2)> _
    Sub SetValue(ByRef Value As Object)
    <DispId(3)> _
    Function IsArray() As Boolean
    <DispId(4)> _
    Function IsComObject() As Boolean
    <DispId(5)> _
    Function IsError() As Boolean
    <DispId(6)> _
    Function IsMissing() As Boolean
    <DispId(7)> _
    Function IsNothing() As Boolean
    <DispId(8)> _
    Function IsReference() As Boolean
    <DispId(9)> _
    Function GetLbound(ByVal i As Short) As Integer
    <DispId(10)> _
    Function GetUbound(ByVal i As Short) As Integer
    <DispId(11)> _
    Function ExecMonadicOp(ByVal Opnum As Short) As INetBox
    <DispId(12)> _
    Function ExecDyadicOp(ByVal Opnum As Short, ByVal Box As INetBox) As INetBox
    <DispId(13)> _
    Function ExecBooleanOp(ByVal Opnum As Short, ByVal Box As INetBox) As Boolean
    <DispId(14)> _
    Sub ExecAssignOp(ByVal Opnum As Short, ByVal Box As INetBox)
    <DispId(15)> _
    Function ToString2() As String
    <DispId(16)> _
    Sub Dispose(ByRef Ex As INetBox)
    <DispId(17)> _
    Function GetTypeName(ByVal Raw As Boolean) As String
    ''' <summary>
    ''' Indexes is a VT_I4 SafeArray, so each index is limited to Int32 range.
    ''' </summary>
    <DispId(18)> _
    Function GetIndexed(<MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> _
            ByVal indexes() As Integer, _
            ByRef Ex As INetBox) As Object
    <DispId(19)> _
    Sub SetIndexed(<MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> _
                ByVal indexes() As Integer, _
                ByRef Ex As INetBox, _
                ByRef Value As Object)
    <DispId(20)> _
    Function GetRank() As Integer
    <DispId(21)> _
    Function GetEnumerator() As INetBox
    <DispId(22)> _
    Sub EnumeratorReset()
    <DispId(23)> _
    Function EnumeratorMoveNext() As Boolean
    <DispId(24)> _
    Function EnumeratorCurrent() As INetBox
    <DispId(25)> _
    Function Copy() As INetBox
    <DispId(26)> _
    Sub ThrowException()
End Interface

<ComImport(), _
    Guid("B20ABCFB-3858-11d6-8F7F-0000861EF01D"), _
    InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface INetMember
    <DispId(1)> _
    ReadOnly Property Name() As String
End Interface

<ComImport(), _
    Guid("B20ABCFC-3858-11d6-8F7F-0000861EF01D"), _
    InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface INetContext
    <DispId(1)> _
    Function AddAssembly(ByVal Sys As Short, ByVal User As Short, ByVal Assembly As Object) As Boolean
    <DispId(2)> _
    Function AddImport(ByVal Prefix As String) As Boolean
    <DispId(3)> _
    Sub Detach()
    <DispId(4)> _
    Function NetNames(ByVal Flags As Int32, ByVal Prefix As String, ByVal [Imports] As String) As String
End Interface

''' <summary>
''' The same ordering rule applies here: DispIds run from 0 to 28 in declaration order, and a new
''' member belongs only at the end.
''' </summary>
<ComImport(), _
 Guid("B20ABCF8-3858-11d6-8F7F-0000861EF01D"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface INetUtil
    ''' <summary>
    ''' DispId 0 is DISPID_VALUE, so Version is the default member for late-bound callers.
    ''' </summary>
    <DispId(0)> _
    ReadOnly Property Version() As String
    <DispId(1)> _
    Function CompatibilityCheck(ByVal FendaLinBasicVersion As String) As Boolean
    <DispId(2)> _
    Sub AttachCallback(ByVal Callback As ICOMCallback)
    <DispId(3)> _
    Function CreateBox() As INetBox
    <DispId(4)> _
    Function CreateCOMException(ByVal err As Int32, _
          ByVal source As String, _
          ByVal message As String, _
          ByVal helpfile As String, _
          ByVal context As Int32) As INetBox
    <DispId(5)> _
    Function CreateNetContext(ByVal ctx2 As INetContext) As INetContext
    ''' <summary>
    ''' IntPtr follows the process bitness, so the cookie is 4 bytes in a 32-bit process and 8 in a
    ''' 64-bit one.
    ''' </summary>
    <DispId(6)> _
    Function CookieFromVT(ByVal vt As Int32) As IntPtr
    <DispId(7)> _
    Function NetTypeFromVT(ByVal vt As Int32) As INetBox
    <DispId(8)> _
    Function NetTypeName(ByVal vt As Int32) As String
    <DispId(9)> _
    Function NetTypeResolve(ByVal ctx As INetContext, ByVal Name As String, ByRef NetType As INetType) As Int32
    <DispId(10)> _
    Sub RaiseError(ByVal Ex As INetBox)
    <DispId(11)> _
    Function BoxCast(ByVal Box As INetBox, ByVal castop As Short, _
                     ByVal vt As Int32) As INetBox
    <DispId(12)> _
    Function BoxIsAVT(ByVal Box As INetBox, ByVal vt As Int32) As Boolean
    <DispId(13)> _
    Function NetTypeIsAVT(ByVal NetType As INetType, ByVal vt As Int32) As Boolean
    ''' <summary>
    ''' Args, Names and Ex marshal as in INetType.InvokeMember. Vt is the extra leading parameter,
    ''' which shifts every position after Box by one.
    ''' </summary>
    <DispId(14)> _
    Function BoxInvokeMember(ByVal Box As INetBox, ByVal vt As Int32, _
        ByVal MemberName As String, _
        ByVal InvokeKind As Short, _
        <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> _
        ByRef Args() As INetBox, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> _
         ByVal Names() As String, ByRef Ex As INetBox) As INetBox
    <DispId(15)> _
    Function Validate(ByVal vt As Int32, _
                      ByVal MemberName As String, _
                      ByVal InvokeKind As Short, _
                      <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> _
                      ByVal vts() As Integer, _
                      <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> _
                      ByVal Names() As String) As Integer
    <DispId(16)> _
    Function GAC(ByVal Filter As String) As String
    <DispId(17)> _
    Function GetAssemblyName(ByVal Path As String) As String
    ''' <summary>
    ''' _Assembly is the COM-visible interface of System.Reflection.Assembly, which lets the result
    ''' cross the COM boundary.
    ''' </summary>
    <DispId(18)> _
    Function LoadAssembly(ByVal AssemblyName As String) As _Assembly
    <DispId(19)> _
    Function LoadAssemblyFile(ByVal Path As String) As _Assembly
    <DispId(20)> _
    Function ReferenceMatch(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean
    <DispId(21)> _
    Function ReferenceBetter(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean
    ''' <summary>
    ''' Box is ByRef so the callee can return a new box in place of the old one. Lengths is a VT_I4
    ''' SafeArray, so each length is limited to Int32 range.
    ''' </summary>
    <DispId(22)> _
    Sub RedimArray(ByRef Box As INetBox, ByVal vt As Int32, _
                   <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> _
                        ByVal Lengths() As Integer, ByRef Ex As INetBox)
    <DispId(23)> _
    Sub AddRemoveHandler(ByVal EventBox As INetBox, _
                         ByVal EventName As String, _
                         ByVal NetDelegateBox As INetBox, _
                         ByVal Add As Boolean)
    ''' <summary>
    ''' ComDelegate is a raw IntPtr, so the marshaller neither converts it nor adds a COM reference
    ''' for it.
    ''' </summary>
    <DispId(24)> _
    Function ManageNetDelegates(ByRef Box As INetBox, ByVal vt As Int32, _
                                ByVal ComDelegate As IntPtr) As INetBox
    <DispId(25)> _
    Function ManageNetDelegates2(ByRef Box As INetBox, _
                                 ByVal EventBox As INetBox, _
                                 ByVal EventName As String, _
                                 ByVal ComDelegate As IntPtr) As INetBox
    <DispId(26)> _
    Sub ReleaseNetDelegates(ByVal Box As INetBox)
    <DispId(27)> _
    Function BoxFormat(ByVal Box As INetBox, ByVal Style As String) As String
    <DispId(28)> _
    Sub Cleanup()
End Interface

#End Region
