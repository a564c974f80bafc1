''' <summary>
''' Does the FendaLin Basic engine's part, as the engine would: makes the bridge, boxes values and
''' runs operators, members and a delegate on them.
''' </summary>
Module Program

    ' The engine's callback: runs the Basic procedure behind a delegate.
    Private Class Callback
        Implements ICOMCallback
        Public Function Invoke(ByVal ComDelegate As IntPtr, ByRef Args() As INetBox) As INetBox Implements ICOMCallback.Invoke
            Console.WriteLine("callback " & ComDelegate.ToInt32() & " got " & Args(0).ToString2())
            Return Nothing
        End Function
    End Class

    Private Function Box(ByVal Util As INetUtil, ByVal Value As Object) As INetBox
        Dim b As INetBox = Util.CreateBox()
        b.SetValue(Value)
        Return b
    End Function

    Sub Main()
        Dim Util As INetUtil = CType(CreateObject("FendaLin.Basic.NetUtil"), INetUtil)
        Console.WriteLine("bridge " & Util.Version & ", compatible with 1.0: " & Util.CompatibilityCheck("1.0"))

        Dim a As INetBox = Box(Util, 6), b As INetBox = Box(Util, 7)
        Console.WriteLine("6 * 7 = " & a.ExecDyadicOp(1, b).ToString2())
        Console.WriteLine("6 < 7: " & a.ExecBooleanOp(9, b))
        Console.WriteLine("UCase: " & Box(Util, "fendalin").ExecMonadicOp(52).ToString2())

        ' Resolve StringBuilder behind an import, make one and append to it.
        Dim ctx As INetContext = Util.CreateNetContext(Nothing)
        ctx.AddAssembly(0, 0, Util.LoadAssembly("mscorlib"))
        ctx.AddImport("System.Text")
        Dim NetType As INetType = Nothing
        Util.NetTypeResolve(ctx, "StringBuilder", NetType)
        Dim ex As INetBox = Nothing
        Dim sb As INetBox = NetType.InvokeMember(Nothing, "New", 1, {Box(Util, "Hello")}, Nothing, ex)
        NetType.InvokeMember(sb, "Append", 1, {Box(Util, ", .NET")}, Nothing, ex)
        Console.WriteLine(sb.ToString2())

        ' Hand a Basic procedure (address 42) to .NET as an Action(Of String) and call it.
        Util.AttachCallback(New Callback)
        Dim Table As INetBox = Nothing
        Util.NetTypeResolve(ctx, "System.Action`1[System.String]", NetType)
        Dim Action As Action(Of String) = CType(Util.ManageNetDelegates(Table, NetType.VT, New IntPtr(42)).GetValue(), Action(Of String))
        Action("called from .NET")
        Util.Cleanup()
    End Sub

End Module
