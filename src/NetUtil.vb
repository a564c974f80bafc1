' Declares the dual COM interfaces through which a Basic host and this .NET bridge talk, and
' NetUtil, the COM-creatable class that implements INetUtil. The host refers to types by integer
' codes, and NetUtil turns each code into a System.Type through _Util.VTToType. It wraps every
' value it returns in a NetBox and forwards member calls and validation to the object that
' _Util.NetTypeOf gives for that type. Names resolve through NetContext objects that the host
' creates with CreateNetContext. Event delegates are built at run time from expression trees and
' route each call back to the host through the ICOMCallback stored by AttachCallback, so that
' callback must be attached before any such delegate fires.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Linq.Expressions

Imports Microsoft.VisualBasic.CompilerServices

Imports Microsoft.Win32

#Region "Interfaces"

''' <summary>
''' One .NET type as the host sees it: its code VT, a cookie the host connects and disconnects, and
''' late-bound member invocation and validation on boxes of that type.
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
    ''' Args travels ByRef as a SafeArray of dispatch pointers, so the callee can hand back a
    ''' changed array to the host.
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

''' <summary>
''' The host's handle on any .NET value: it reads and writes the value, asks about its kind, bounds
''' and rank, runs operators by number, indexes and enumerates it, and copies or disposes it.
''' </summary>
<ComImport(), _
 Guid("B20ABCF9-3858-11d6-8F7F-0000861EF01D"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface INetBox
    <DispId(1)> _
    Function GetValue() As Object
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

''' <summary>
''' The host's callback, which the host hands in through INetUtil.AttachCallback.
''' </summary>
<ComImport(), _
    Guid("B20ABCFD-3858-11d6-8F7F-0000861EF01D"), _
    InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface ICOMCallback
    ''' <summary>
    ''' Runs the Basic procedure behind ComDelegate with the argument boxes and returns the
    ''' result's box, Nothing for a Sub.
    ''' </summary>
    <DispId(1)> _
    Function Invoke(ByVal ComDelegate As IntPtr, _
        <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_DISPATCH)> _
        ByRef Args() As INetBox) As INetBox
End Interface

''' <summary>
''' A naming scope holding the assemblies and import prefixes that NetTypeResolve searches when it
''' turns a name into a type.
''' </summary>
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

<ComImport(), _
 Guid("B20ABCF8-3858-11d6-8F7F-0000861EF01D"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface INetUtil
    ''' <summary>
    ''' DispId 0 makes Version the interface's default member for late-bound callers.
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
    <DispId(18)> _
    Function LoadAssembly(ByVal AssemblyName As String) As _Assembly
    <DispId(19)> _
    Function LoadAssemblyFile(ByVal Path As String) As _Assembly
    <DispId(20)> _
    Function ReferenceMatch(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean
    <DispId(21)> _
    Function ReferenceBetter(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean
    <DispId(22)> _
    Sub RedimArray(ByRef Box As INetBox, ByVal vt As Int32, _
                   <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> _
                        ByVal Lengths() As Integer, ByRef Ex As INetBox)
    <DispId(23)> _
    Sub AddRemoveHandler(ByVal EventBox As INetBox, _
                         ByVal EventName As String, _
                         ByVal NetDelegateBox As INetBox, _
                         ByVal Add As Boolean)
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

''' <summary>
''' The bridge's start: the host creates one and works through INetUtil. Every value it hands out
''' is a NetBox.
''' </summary>
<Guid("2CDEEF7B-83DC-41D7-99FB-1167658ADB0D"), ProgId("FendaLin.Basic.NetUtil")> _
Public Class NetUtil
    Implements INetUtil

    ''' <summary>
    ''' The host's callback, which the delegates of ManageNetDelegates call.
    ''' </summary>
    Private Callback_ As ICOMCallback

#Region " Core "

    Public ReadOnly Property Version() As String Implements INetUtil.Version
        Get
            ' Read from this assembly's own version, the same value that CompatibilityCheck
            ' compares against.
            Return GetType(NetUtil).Assembly.GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' True when the major and minor numbers equal Version's; False also for text that is no
    ''' version.
    ''' </summary>
    Public Function CompatibilityCheck(ByVal FendaLinBasicVersion As String) As Boolean Implements INetUtil.CompatibilityCheck

        Dim Host As System.Version = Nothing
        Dim Own As System.Version = GetType(NetUtil).Assembly.GetName().Version
        Return System.Version.TryParse(FendaLinBasicVersion, Host) AndAlso _
            Host.Major = Own.Major AndAlso Host.Minor = Own.Minor

    End Function

    ''' <summary>
    ''' Nothing lets the callback go.
    ''' </summary>
    Public Sub AttachCallback(ByVal Callback As ICOMCallback) Implements INetUtil.AttachCallback
        ' Stored for CallBack; delegates already made read this field at every call, so replacing
        ' it redirects them too.
        Me.Callback_ = Callback
    End Sub

    ''' <summary>
    ''' A box holding Nothing, which the host fills with SetValue.
    ''' </summary>
    Public Function CreateBox() As INetBox Implements INetUtil.CreateBox
        Return New NetBox(Nothing)
    End Function

    Public Function CreateCOMException(ByVal err As Integer, ByVal source As String, ByVal message As String, _
                                       ByVal helpfile As String, ByVal context As Integer) As INetBox Implements INetUtil.CreateCOMException

        ' COMException(message, err) puts err into HResult; the help file and context are joined
        ' into a single HelpLink, e.g. "app.chm" and 42 give "app.chm#42".
        Dim exception As New COMException(message, err)
        exception.Source = source
        exception.HelpLink = helpfile & "#" & context
        Return New NetBox(exception)

    End Function

    Public Sub RaiseError(ByVal Ex As INetBox) Implements INetUtil.RaiseError
        ' The box itself raises its exception; whatever it throws passes out of this method to the
        ' host as the failure of this COM call.
        Ex.ThrowException()
    End Sub

    Public Function BoxFormat(ByVal Box As INetBox, ByVal Style As String) As String Implements INetUtil.BoxFormat
        ' Format here is the Visual Basic Strings.Format, so Style takes its named and custom
        ' formats; e.g. a boxed 3.5 with "0.00" gives "3.50" in a culture that uses a period.
        Return Format(_Util.Unbox(Box), Style)
    End Function

    ''' <summary>
    ''' Lets go of the callback, and empties the type table but for its first three entries.
    ''' </summary>
    Public Sub Cleanup() Implements INetUtil.Cleanup
        ' Clearing the field ends this object's hold on the host's callback object.
        Me.Callback_ = Nothing
        _Util.ClearTable()
    End Sub

#End Region

#Region " Assemblies "

    ''' <summary>
    ''' The full names of the assemblies in the runtime's global assembly cache whose simple name
    ''' starts with Filter, ignoring case; sorted, one a line. Under Mono the cache is the folder
    ''' gac beside the runtime's directory, laid out Name/Version__Token/Name.dll.
    ''' </summary>
    Public Function GAC(ByVal Filter As String) As String Implements INetUtil.GAC

        ' GetRuntimeDirectory gives the folder of the running runtime's core library; ".." steps
        ' up to its parent, where the gac folder is looked for. If that folder does not exist,
        ' Directory.GetDirectories throws and the call fails to the host.
        Dim Root As String = Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "..", "gac")
        ' A name folder whose name starts with Filter is scanned for version folders, and a
        ' version folder counts only when it holds a dll of the same simple name; the full display
        ' name is then read from that file's metadata. The query is lazy, so the folders are read
        ' while JoinSorted enumerates it. Example: Filter "system.x" matches folder System.Xml and
        ' yields one line for each version folder that has System.Xml.dll inside.
        Dim Names As IEnumerable(Of String) = _
            From NameDir In Directory.GetDirectories(Root) _
            Let Name = Path.GetFileName(NameDir) _
            Where Name.StartsWith(Filter, StringComparison.OrdinalIgnoreCase) _
            From VersionDir In Directory.GetDirectories(NameDir) _
            Let File = Path.Combine(VersionDir, Name & ".dll") _
            Where System.IO.File.Exists(File) _
            Select AssemblyName.GetAssemblyName(File).FullName
        Return _Util.JoinSorted(Names, vbCrLf)

    End Function

    Public Function GetAssemblyName(ByVal Path As String) As String Implements INetUtil.GetAssemblyName
        ' Reads the name from the file's metadata without loading the assembly into the domain.
        Return System.Reflection.AssemblyName.GetAssemblyName(Path).FullName
    End Function

    Public Function LoadAssembly(ByVal AssemblyName As String) As _Assembly Implements INetUtil.LoadAssembly
        ' Load takes a display name and binds by the normal probing rules; the result goes back to
        ' the host as the COM-visible _Assembly interface.
        Return System.Reflection.Assembly.Load(AssemblyName)
    End Function

    Public Function LoadAssemblyFile(ByVal Path As String) As _Assembly Implements INetUtil.LoadAssemblyFile
        ' LoadFrom binds by path in the load-from context, so the file's dependencies are also
        ' searched next to it.
        Return System.Reflection.Assembly.LoadFrom(Path)
    End Function

    Public Function ReferenceMatch(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean Implements INetUtil.ReferenceMatch
        ' Both strings are parsed into AssemblyName objects first, so a malformed name throws
        ' before any comparison.
        Return AssemblyName.ReferenceMatchesDefinition(New AssemblyName(AssemblyName1), New AssemblyName(AssemblyName2))
    End Function

    ''' <summary>
    ''' True when the names match and the first has the higher version.
    ''' </summary>
    Public Function ReferenceBetter(ByVal AssemblyName1 As String, ByVal AssemblyName2 As String) As Boolean Implements INetUtil.ReferenceBetter
        Return Me.ReferenceMatch(AssemblyName1, AssemblyName2) AndAlso _
            New AssemblyName(AssemblyName1).Version > New AssemblyName(AssemblyName2).Version
    End Function

#End Region

#Region " Types "

    ''' <summary>
    ''' With ctx2 given, the new context searches ctx2's assemblies and imports too.
    ''' </summary>
    Public Function CreateNetContext(ByVal ctx2 As INetContext) As INetContext Implements INetUtil.CreateNetContext
        ' The CType means ctx2 must be a context this class created; Nothing passes through the
        ' cast unchanged.
        Return New NetContext(CType(ctx2, NetContext))
    End Function

    ''' <summary>
    ''' Returns the code of the type that Name resolves to in ctx, with its NetType; 0 and Nothing
    ''' when nothing fits.
    ''' </summary>
    Public Function NetTypeResolve(ByVal ctx As INetContext, ByVal Name As String, ByRef NetType As INetType) As Integer Implements INetUtil.NetTypeResolve

        ' ctx must likewise be a NetContext made by CreateNetContext, or the cast fails.
        Dim t As System.Type = CType(ctx, NetContext).Resolve(Name)
        ' NetType is cleared before the early return, so the host never keeps an old ByRef value
        ' when Name does not resolve.
        NetType = Nothing
        If (t Is Nothing) Then Return 0
        ' The returned code is the VT of the object that NetTypeOf gives for t, which the host can
        ' later pass to the vt-taking methods here.
        NetType = _Util.NetTypeOf(t)
        Return NetType.VT

    End Function

    Public Function NetTypeFromVT(ByVal vt As Integer) As INetBox Implements INetUtil.NetTypeFromVT
        ' The box holds the System.Type itself, or Nothing when the code maps to no type, so the
        ' host can reflect on it like any other value.
        Return New NetBox(_Util.VTToType(vt))
    End Function

    Public Function NetTypeName(ByVal vt As Integer) As String Implements INetUtil.NetTypeName
        Dim t As System.Type = _Util.VTToType(vt)
        ' An unknown code gives an empty string instead of throwing.
        Return If(t Is Nothing, "", t.FullName)
    End Function

    ''' <summary>
    ''' The cookie that the host connected to the code's NetType, IntPtr.Zero when none.
    ''' </summary>
    Public Function CookieFromVT(ByVal vt As Integer) As IntPtr Implements INetUtil.CookieFromVT
        Dim t As System.Type = _Util.VTToType(vt)
        ' Unlike NetTypeFromVT, this goes through NetTypeOf, so the cookie is the one held by that
        ' type's NetType object.
        Return If(t Is Nothing, IntPtr.Zero, _Util.NetTypeOf(t).Cookie)
    End Function

    ''' <summary>
    ''' WW_CAST_CTYPE converts as CType does, WW_CAST_DIRECT passes only a value already of the
    ''' type (or Nothing), WW_CAST_TRY gives Nothing for a value of another type.
    ''' </summary>
    Public Function BoxCast(ByVal Box As INetBox, ByVal castop As Short, ByVal vt As Integer) As INetBox Implements INetUtil.BoxCast

        Dim t As System.Type = _Util.VTToType(vt)
        Dim Value As Object = _Util.Unbox(Box)

        Select Case castop
            Case WW_CAST_CTYPE
                ' Conversions.ChangeType applies Visual Basic conversion rules; e.g. the string
                ' "12" cast to Int32's code gives 12, where WW_CAST_DIRECT would throw.
                Value = Conversions.ChangeType(Value, t)
            Case WW_CAST_DIRECT
                ' Nothing is let through unchanged; only a non-null value of another type is
                ' rejected.
                If (Value Is Nothing = False AndAlso Not t.IsInstanceOfType(Value)) Then
                    Throw New System.InvalidCastException("The value is not a " & t.FullName & ".")
                End If
            Case WW_CAST_TRY
                ' IsInstanceOfType is False for Nothing, so WW_CAST_TRY also maps Nothing to
                ' Nothing.
                If (Not t.IsInstanceOfType(Value)) Then Value = Nothing
            Case Else
                ' An unknown castop throws instead of returning the value uncast.
                Throw New System.InvalidOperationException("Unknown cast operation.")
        End Select

        Return New NetBox(Value)

    End Function

    Public Function BoxIsAVT(ByVal Box As INetBox, ByVal vt As Integer) As Boolean Implements INetUtil.BoxIsAVT
        ' Nothing is never an instance, so an empty box gives False for any code.
        Return _Util.VTToType(vt).IsInstanceOfType(_Util.Unbox(Box))
    End Function

    Public Function NetTypeIsAVT(ByVal NetType As INetType, ByVal vt As Integer) As Boolean Implements INetUtil.NetTypeIsAVT
        ' Compares the types of the two codes: True when a value of NetType's type can be stored
        ' in the vt type, e.g. String's code tested against Object's code.
        Return _Util.VTToType(vt).IsAssignableFrom(_Util.VTToType(NetType.VT))
    End Function

    Public Function BoxInvokeMember(ByVal Box As INetBox, ByVal vt As Integer, ByVal MemberName As String, _
        ByVal InvokeKind As Short, ByRef Args() As INetBox, ByVal Names() As String, _
        ByRef Ex As INetBox) As INetBox Implements INetUtil.BoxInvokeMember
        ' The code picks which NetType handles the call; Box, the arguments, the names and Ex are
        ' passed on as they are.
        Return _Util.NetTypeOf(_Util.VTToType(vt)).InvokeMember(Box, MemberName, InvokeKind, Args, Names, Ex)
    End Function

    Public Function Validate(ByVal vt As Integer, ByVal MemberName As String, ByVal InvokeKind As Short, _
                             ByVal vts() As Integer, ByVal Names() As String) As Integer Implements INetUtil.Validate
        ' Checks a call by argument codes in vts, with no values involved; the integer result
        ' comes from the NetType of vt.
        Return _Util.NetTypeOf(_Util.VTToType(vt)).Validate(MemberName, InvokeKind, vts, Names)
    End Function

    ''' <summary>
    ''' Box is replaced by a box holding a new array of the code's element type, one length a
    ''' dimension.
    ''' </summary>
    Public Sub RedimArray(ByRef Box As INetBox, ByVal vt As Integer, ByVal Lengths() As Integer, _
                          ByRef Ex As INetBox) Implements INetUtil.RedimArray

        Try
            ' vt And WW_VALUEDESC keeps only the bits that WW_VALUEDESC selects before the element
            ' type is looked up. CreateInstance with an array of lengths makes zero-based
            ' dimensions, e.g. Lengths {3, 4} gives a 3-by-4 array of 12 elements.
            Box = New NetBox(System.Array.CreateInstance(_Util.VTToType(vt And WW_VALUEDESC), Lengths))
        Catch exception As System.Exception
            ' The exception is handed to the host in Ex and then rethrown, so the call still fails
            ' while the host keeps the .NET exception object; Box keeps its old value because the
            ' assignment never ran.
            Ex = New NetBox(exception, True)
            Throw
        End Try

    End Sub

#End Region

#Region " Delegates "

    ''' <summary>
    ''' Box holds one owner's table of delegates, keyed by _DelegateTarget; Nothing gets a new one.
    ''' The same pair gives the same delegate, so a later RemoveHandler finds it.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef Box As INetBox, ByVal vt As Integer, ByVal ComDelegate As IntPtr) As INetBox Implements INetUtil.ManageNetDelegates
        ' HandlerType is resolved once and serves both as part of the key and as the type of the
        ' delegate to build.
        Dim HandlerType As System.Type = _Util.VTToType(vt)
        Return Me.Managed(Box, New _DelegateTarget(HandlerType, ComDelegate), HandlerType, ComDelegate)
    End Function

    ''' <summary>
    ''' The same for the event EventName of EventBox's value, keyed by _EventTarget.
    ''' </summary>
    Public Function ManageNetDelegates2(ByRef Box As INetBox, ByVal EventBox As INetBox, ByVal EventName As String, _
                                        ByVal ComDelegate As IntPtr) As INetBox Implements INetUtil.ManageNetDelegates2
        ' The event is looked up on the value's runtime type, so events of its actual class are
        ' found even when the host knows the value by a base type.
        Dim ei As EventInfo = _Util.Unbox(EventBox).GetType().GetEvent(EventName, _Util.AnyMember)
        Return Me.Managed(Box, New _EventTarget(ei, ComDelegate), ei.EventHandlerType, ComDelegate)
    End Function

    Public Sub ReleaseNetDelegates(ByVal Box As INetBox) Implements INetUtil.ReleaseNetDelegates
        ' Clearing drops the cached delegates, so a later ManageNetDelegates on this box builds
        ' new ones; delegates already added to events are not removed by this.
        CType(_Util.Unbox(Box), Hashtable).Clear()
    End Sub

    Public Sub AddRemoveHandler(ByVal EventBox As INetBox, ByVal EventName As String, _
                                ByVal NetDelegateBox As INetBox, ByVal Add As Boolean) Implements INetUtil.AddRemoveHandler

        ' The event is found on the runtime type of the value, and the handler is added to or
        ' removed from that same instance.
        Dim Target As Object = _Util.Unbox(EventBox)
        Dim ei As EventInfo = Target.GetType().GetEvent(EventName, _Util.AnyMember)
        Dim Handler As [Delegate] = CType(_Util.Unbox(NetDelegateBox), [Delegate])
        If (Add) Then
            ei.AddEventHandler(Target, Handler)
        Else
            ei.RemoveEventHandler(Target, Handler)
        End If

    End Sub

    Private Function Managed(ByRef Box As INetBox, ByVal Key As Object, ByVal HandlerType As System.Type, _
                             ByVal ComDelegate As IntPtr) As INetBox

        ' A Nothing box is replaced through ByRef, so the host receives the new table's box and
        ' must pass it back on later calls to reuse the cache.
        If (Box Is Nothing) Then Box = New NetBox(New Hashtable)
        Dim Table As Hashtable = CType(_Util.Unbox(Box), Hashtable)
        ' Key equality comes from _DelegateTarget or _EventTarget; a present entry is reused and a
        ' missing one is built once.
        If (Not Table.ContainsKey(Key)) Then Table.Add(Key, Me.MakeDelegate(HandlerType, ComDelegate))
        ' Each call returns a fresh box around the cached delegate, not around the table.
        Return New NetBox(Table(Key))

    End Function

    ''' <summary>
    ''' A delegate of HandlerType that hands its arguments to CallBack.
    ''' </summary>
    Private Function MakeDelegate(ByVal HandlerType As System.Type, ByVal ComDelegate As IntPtr) As [Delegate]

        ' Every delegate type has an Invoke method, and the lambda must copy its signature to be
        ' compiled as HandlerType.
        Dim Invoke As MethodInfo = HandlerType.GetMethod("Invoke")
        ' One lambda parameter for each Invoke parameter, keeping its type and name.
        Dim Parameters As ParameterExpression() = Invoke.GetParameters() _
            .Select(Function(p) Expression.Parameter(p.ParameterType, p.Name)).ToArray()
        ' The body calls the private CallBack on this instance with the pointer, all parameters
        ' converted to Object in one array (value types get boxed), and the return type as a
        ' constant. Example: for EventHandler(sender, e) the array has two elements and ReturnType
        ' is Void.
        Dim Body As Expression = Expression.Call(Expression.Constant(Me), _
            GetType(NetUtil).GetMethod("CallBack", BindingFlags.NonPublic Or BindingFlags.Instance), _
            Expression.Constant(ComDelegate), _
            Expression.NewArrayInit(GetType(Object), Parameters.Select(Function(p) Expression.Convert(p, GetType(Object)))), _
            Expression.Constant(Invoke.ReturnType, GetType(System.Type)))
        ' CallBack returns Object, so a delegate that returns a value needs this Convert to match
        ' its declared type; for a void delegate the lambda discards the Object result.
        If (Invoke.ReturnType Is GetType(System.Void) = False) Then
            Body = Expression.Convert(Body, Invoke.ReturnType)
        End If
        ' Compiling is the costly step; Managed caches the result, so it runs once for each key.
        Return Expression.Lambda(HandlerType, Body, Parameters).Compile()

    End Function

    ''' <summary>
    ''' Boxes the arguments, has the host run the procedure behind ComDelegate through the
    ''' attached callback, and gives the result's value as ReturnType.
    ''' </summary>
    Private Function CallBack(ByVal ComDelegate As IntPtr, ByVal Values As Object(), ByVal ReturnType As System.Type) As Object

        ' Each argument, Nothing included, gets its own NetBox, so the host receives as many boxes
        ' as the delegate has parameters.
        Dim Args As INetBox() = Values.Select(Function(v) CType(New NetBox(v), INetBox)).ToArray()
        ' The host runs the procedure before the Void check, so its effects happen even when the
        ' result is then discarded.
        Dim R As Object = _Util.Unbox(Me.Callback_.Invoke(ComDelegate, Args))
        If (ReturnType Is GetType(System.Void)) Then Return Nothing
        ' The host's result is converted by Visual Basic rules; e.g. the string "True" returned to
        ' a Boolean-returning delegate gives True.
        Return Conversions.ChangeType(R, ReturnType)

    End Function

#End Region

End Class
