Imports Xunit

Public Class TypeTests

    ' Type codes, as src/Const.vb lays them out.
    Private Const WW_STR As Integer = &H200000
    Private Const WW_INT32 As Integer = &H100008
    Private Const WW_OBJECT As Integer = &H5F00000
    Private Const WW_NETOBJTYPE As Integer = &H9000000
    ''' <summary>
    ''' Keeps the bits that give the kind of a type code, dropping those that pick one type within
    ''' that kind, so a resolved code can be compared with WW_NETOBJTYPE and the other kinds below.
    ''' </summary>
    Private Const KindMask As Integer = &HFF00000

    ''' <summary>
    ''' Passes no argument names and discards the exception box; in these tests Kind 1 calls a
    ''' method or New, 2 gets a property and 4 sets one.
    ''' </summary>
    Private Shared Function Invoke(ByVal NetType As INetType, ByVal Target As INetBox, ByVal Name As String, _
                                   ByVal Kind As Short, ByVal ParamArray Args() As INetBox) As INetBox
        Dim ex As INetBox = Nothing
        Return NetType.InvokeMember(Target, Name, Kind, Args, Nothing, ex)
    End Function

    <Fact> Public Sub NameResolvesThroughAnImport()
        Dim NetType As INetType = Nothing
        ' The code comes back as the result and the INetType through the ByRef argument; the
        ' lowercase short name resolves through an import held by the context, while an unknown
        ' name gives 0 and sets NetType to Nothing.
        Dim vt As Integer = Util.NetTypeResolve(Context(), "stringbuilder", NetType)
        Assert.Equal(WW_NETOBJTYPE, vt And KindMask)
        Assert.Equal("System.Text.StringBuilder", NetType.Name)
        Assert.Equal(vt, NetType.VT)
        Assert.Equal("System.Text.StringBuilder", Util.NetTypeName(vt))
        Assert.Same(GetType(Text.StringBuilder), Util.NetTypeFromVT(vt).GetValue())
        Assert.Equal(0, Util.NetTypeResolve(Context(), "NoSuchType", NetType))
        Assert.Null(NetType)
    End Sub

    <Fact> Public Sub TypeCodes()
        Assert.Equal("System.Type", Util.NetTypeName(&H9000001)) ' WW_NETTYPE
        Assert.Equal("System.TimeSpan", Util.NetTypeName(&H8800003)) ' WW_NETTIMESPAN
        ' Shifting 2 left by 28 puts a rank into the code, so WW_INT32 Or (2 << 28) names a
        ' two-dimensional Int32 array.
        Assert.Equal("System.Int32[,]", Util.NetTypeName(WW_INT32 Or (2 << 28)))
        Assert.Equal("System.Array", Util.NetTypeName(-8 << 28))
        ' A code of a known kind whose low part names no registered type yields "".
        Assert.Equal("", Util.NetTypeName(&H9000000 Or 99999))
        Assert.Equal(&H8100000, Resolve("System.DayOfWeek").VT And KindMask) ' WW_NETENUMTYPE
        Assert.Equal(&HB000000, Resolve("System.AsyncCallback").VT And KindMask) ' WW_NETDELEGATETYPE
        Assert.Equal(WW_STR, Resolve("System.String").VT)
    End Sub

    <Fact> Public Sub CleanupKeepsTheFirstThreeEntries()
        Dim vt As Integer = Resolve("System.Text.StringBuilder").VT
        ' Cleanup forgets types registered later, so the StringBuilder code names nothing
        ' afterwards, while the low fixed entries such as System.Exception at &H9000002 survive.
        Util.Cleanup()
        Assert.Equal("", Util.NetTypeName(vt))
        Assert.Equal("System.Exception", Util.NetTypeName(&H9000002))
    End Sub

    <Fact> Public Sub Createable()
        ' A class with public constructors and a structure are createable; the abstract Encoding
        ' class and an interface are not.
        Assert.True(Resolve("StringBuilder").Createable())
        Assert.True(Resolve("System.DateTime").Createable())
        Assert.False(Resolve("Encoding").Createable())
        Assert.False(Resolve("System.IDisposable").Createable())
    End Sub

    <Fact> Public Sub SharedCall()
        ' A Nothing target makes this a shared call; the lowercase "max" still binds, and the
        ' Integer overload returns 7.
        Assert.Equal(7, Invoke(Resolve("System.Math"), Nothing, "max", 1, Box(3), Box(7)).GetValue())
    End Sub

    <Fact> Public Sub InstanceCallNewAndPropertySetAndGet()
        Dim NetType As INetType = Resolve("StringBuilder")
        ' "New" with no target constructs the object, and the returned box then serves as the
        ' target of instance calls.
        Dim sb As INetBox = Invoke(NetType, Nothing, "New", 1, Box("ab"))
        Invoke(NetType, sb, "Append", 1, Box("cd"))
        Assert.Equal("abcd", sb.ToString2())
        ' Setting Length to 1 truncates "abcd" to "a", so the following get returns 1.
        Invoke(NetType, sb, "length", 4, Box(1))
        Assert.Equal(1, Invoke(NetType, sb, "Length", 2).GetValue())
        Dim List As INetBox = Box(New ArrayList From {1})
        ' A Sub returns a box that reports IsNothing, and Clear acts on the same ArrayList held by
        ' List, so its Count drops to 0.
        Assert.True(Invoke(Resolve("System.Collections.ArrayList"), List, "Clear", 1).IsNothing()) ' a Sub
        Assert.Equal(0, CType(List.GetValue(), ArrayList).Count)
    End Sub

    <Fact> Public Sub NamedArgumentNamesTheLastArgument()
        Dim ex As INetBox = Nothing
        ' A names array shorter than the argument list names the trailing arguments, so
        ' "IGNORECASE" binds case-insensitively to the third value, and Compare("a", "A", True)
        ' gives 0.
        Dim R As INetBox = Resolve("System.String").InvokeMember(Nothing, "Compare", 1, _
            {Box("a"), Box("A"), Box(True)}, {"IGNORECASE"}, ex)
        Assert.Equal(0, R.GetValue())
    End Sub

    <Fact> Public Sub ByRefArgumentIsWrittenBack()
        Dim Args As INetBox() = {Box("42"), Box(0)}
        Dim ex As INetBox = Nothing
        ' BoxInvokeMember takes a type code instead of an INetType; the ByRef result parameter of
        ' TryParse is copied back into Args(1), while the ByVal Args(0) keeps "42".
        Assert.Equal(True, CBool(Util.BoxInvokeMember(Nothing, WW_INT32, "TryParse", 1, Args, Nothing, ex).GetValue()))
        Assert.Equal(42, Args(1).GetValue())
        Assert.Equal(CObj("42"), Args(0).GetValue())
    End Sub

    <Fact> Public Sub UnknownMemberFillsEx()
        Dim ex As INetBox = Nothing
        ' The exception is both thrown and stored into ex.
        Assert.ThrowsAny(Of MissingMemberException)(Function() _
            Util.BoxInvokeMember(Box("x"), WW_STR, "NoSuchMember", 1, New INetBox() {}, Nothing, ex))
        Assert.IsAssignableFrom(Of MissingMemberException)(ex.GetValue())
    End Sub

    <Fact> Public Sub ValidateFindsAndRejects()
        Dim NetType As INetType = Resolve("StringBuilder")
        ' Validate checks a call against argument type codes without invoking it: it returns the
        ' result's type code, 0 for a property set with no result, and -1 when no overload, member
        ' or access kind fits (four strings, an unknown name, or Length called as a method).
        Assert.Equal(NetType.VT, NetType.Validate("append", 1, {WW_STR}, Nothing))
        Assert.Equal(-1, NetType.Validate("Append", 1, {WW_STR, WW_STR, WW_STR, WW_STR}, Nothing))
        Assert.Equal(-1, NetType.Validate("NoSuchMember", 1, {}, Nothing))
        Assert.Equal(WW_INT32, NetType.Validate("Length", 2, {}, Nothing))
        Assert.Equal(0, NetType.Validate("Length", 4, {WW_INT32}, Nothing))
        Assert.Equal(-1, NetType.Validate("Length", 1, {}, Nothing))
        Assert.Equal(NetType.VT, NetType.Validate("New", 1, {WW_STR}, Nothing))
        ' Zero entries are accepted here in the Boolean position of Compare and the Object
        ' positions of Format, and a named argument must match a real parameter name, ignoring
        ' case.
        Assert.Equal(WW_INT32, Util.Validate(WW_STR, "Compare", 1, {WW_STR, WW_STR, 0}, {"ignoreCase"}))
        Assert.Equal(-1, Util.Validate(WW_STR, "Compare", 1, {WW_STR, WW_STR, 0}, {"noSuchName"}))
        Assert.Equal(WW_STR, Util.Validate(WW_STR, "Format", 1, {WW_STR, 0, 0, 0, WW_INT32}, Nothing)) ' ParamArray
        Assert.Equal(-1, Util.Validate(WW_INT32, "Parse", 1, {}, Nothing))
    End Sub

    <Fact> Public Sub Keywords()
        ' Names are space-separated, each overloaded method appears once, and properties appear by
        ' name rather than through their accessors.
        Dim Words As String() = Split(Resolve("StringBuilder").Keywords(), " ")
        Assert.Equal(1, Words.Count(Function(w) w = "Append"))
        Assert.Contains("Length", Words)
        Assert.DoesNotContain("get_Length", Words)
    End Sub

    <Fact> Public Sub CookieConnectedAndGivenBack()
        Dim NetType As INetType = Resolve("StringBuilder")
        ' The cookie given to Connect can be read back from the type code alone, and Disconnect
        ' resets it to IntPtr.Zero.
        NetType.Connect(New IntPtr(77))
        Assert.Equal(New IntPtr(77), Util.CookieFromVT(NetType.VT))
        NetType.Disconnect()
        Assert.Equal(IntPtr.Zero, Util.CookieFromVT(NetType.VT))
    End Sub

    <Fact> Public Sub CastOperations()
        ' Mode 0 converts like CType, mode 1 needs the exact runtime type like DirectCast and
        ' throws otherwise, and mode 2 gives a Nothing box on failure like TryCast.
        Assert.Equal(12, Util.BoxCast(Box("12"), 0, WW_INT32).GetValue()) ' CType
        Assert.Equal(5, Util.BoxCast(Box(5), 1, WW_INT32).GetValue()) ' DirectCast
        Assert.Throws(Of InvalidCastException)(Function() Util.BoxCast(Box(5), 1, WW_STR))
        Assert.True(Util.BoxCast(Box("x"), 2, WW_INT32).IsNothing()) ' TryCast
        Assert.True(Util.BoxIsAVT(Box("x"), WW_OBJECT))
        Assert.False(Util.BoxIsAVT(Box(1), WW_STR))
        Assert.True(Util.NetTypeIsAVT(Resolve("StringBuilder"), WW_OBJECT))
        Assert.False(Util.NetTypeIsAVT(Resolve("System.Object"), WW_STR))
    End Sub

    <Fact> Public Sub RedimArray()
        Dim b As INetBox = Nothing
        Dim ex As INetBox = Nothing
        ' Bounds are upper bounds as in ReDim, giving an Integer(,) sized 3 by 4; GetUbound
        ' numbers dimensions from 1, so the first upper bound is 2.
        Util.RedimArray(b, WW_INT32 Or (2 << 28), {2, 3}, ex)
        Assert.IsType(Of Integer(,))(b.GetValue())
        Assert.Equal(2, b.GetUbound(1))
        ' A negative bound both throws and leaves the exception in ex.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Util.RedimArray(b, WW_INT32, {-1}, ex))
        Assert.IsType(Of ArgumentOutOfRangeException)(ex.GetValue())
    End Sub

    <Fact> Public Sub NetNamesInEachMode()
        Dim ctx As INetContext = Context()
        ' Mode 1 lists namespaces marked " O", either at the top level or under the namespace
        ' passed as the second argument.
        Assert.Contains("System O", Split(ctx.NetNames(1, "", ""), vbCrLf))
        Assert.Contains("Text O", Split(ctx.NetNames(1, "system", ""), vbCrLf))

        ' Mode 2 lists types with a kind letter: H for classes, K interfaces, F enums, J
        ' structures, L delegates; &H100 drops Encoding, &H1000 gives full names, and &H800 takes
        ' namespaces from the third argument, tab-separated with spaces around them.
        Dim Types As String() = Split(ctx.NetNames(2, "System.Text", ""), vbCrLf)
        Assert.Contains("StringBuilder H", Types)
        Assert.Contains("Encoding H", Types)
        Assert.DoesNotContain("Encoding H", Split(ctx.NetNames(2 Or &H100, "System.Text", ""), vbCrLf))
        Assert.Contains("System.Text.StringBuilder H", Split(ctx.NetNames(2 Or &H1000, "System.Text", ""), vbCrLf))
        Dim Contextual As String() = Split(ctx.NetNames(2 Or &H800, "", " System.Collections" & vbTab & "System "), vbCrLf)
        Assert.Contains("ArrayList H", Contextual)
        Assert.Contains("StringBuilder H", Contextual)
        Assert.Contains("IDisposable K", Contextual)
        Assert.Contains("DayOfWeek F", Contextual)
        Assert.Contains("Int32 J", Contextual)
        Assert.Contains("AsyncCallback L", Contextual)

        ' Mode 3 lists members with a kind letter: A for methods, B properties, C the Item
        ' indexer, D events, E fields; &H100 keeps only shared members, and with &H200 the
        ' AppDomain listing starts with an event.
        Dim Members As String() = Split(ctx.NetNames(3, "System.Collections.ArrayList", ""), vbCrLf)
        Assert.Contains("Add A", Members)
        Assert.Contains("Count B", Members)
        Assert.Contains("Item C", Members)
        Assert.Contains("MaxValue E", Split(ctx.NetNames(3, "System.Int32", ""), vbCrLf))
        Dim Shared_ As String() = Split(ctx.NetNames(3 Or &H100, "System.String", ""), vbCrLf)
        Assert.Contains("Concat A", Shared_)
        Assert.DoesNotContain("Length B", Shared_)
        Assert.Equal("AssemblyLoad D", Split(ctx.NetNames(3 Or &H200, "System.AppDomain", ""), vbCrLf).First())

        ' Mode 4 returns one member with its name's proper case, mode 5 a full type name or "",
        ' mode 6 signatures in Visual Basic syntax, and mode 7 assembly full names.
        Assert.Equal("Append A", ctx.NetNames(4, "StringBuilder.append", ""))
        Assert.Equal("System.Text.StringBuilder", ctx.NetNames(5, "stringbuilder", ""))
        Assert.Equal("", ctx.NetNames(5, "NoSuchType", ""))
        Assert.Contains("Append(value As String) As StringBuilder", Split(ctx.NetNames(6, "StringBuilder.Append", ""), vbCrLf))
        Assert.Contains(GetType(Object).Assembly.FullName, Split(ctx.NetNames(7, "", ""), vbCrLf))
    End Sub

    <Fact> Public Sub ContextFromAParentAndDetach()
        Dim Parent As INetContext = Context()
        ' The child resolves through the parent, and the parent's Add calls return False here for
        ' an import and an assembly already in use; once the parent detaches, the child no longer
        ' resolves StringBuilder.
        Dim Child As INetContext = Util.CreateNetContext(Parent)
        Dim NetType As INetType = Nothing
        Assert.NotEqual(0, Util.NetTypeResolve(Child, "StringBuilder", NetType))
        Assert.False(Parent.AddImport("system.text"))
        Assert.False(Parent.AddAssembly(0, 0, "mscorlib"))
        Assert.True(Child.AddAssembly(0, 0, "System"))
        Parent.Detach()
        Assert.Equal(0, Util.NetTypeResolve(Child, "StringBuilder", NetType))
    End Sub

End Class
