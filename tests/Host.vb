Imports Xunit

' The type table is shared, and NetUtil.Cleanup empties it, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part: makes NetUtil as the engine does, and boxes as it does.
''' </summary>
Friend Module Host

    Friend ReadOnly Util As INetUtil = CType(CreateObject("FendaLin.Basic.NetUtil"), INetUtil)

    Friend Function Box(ByVal Value As Object) As INetBox
        Dim b As INetBox = Util.CreateBox()
        b.SetValue(Value)
        Return b
    End Function

    ''' <summary>
    ''' A context that knows mscorlib, this test assembly and the import System.Text.
    ''' </summary>
    Friend Function Context() As INetContext
        Dim ctx As INetContext = Util.CreateNetContext(Nothing)
        ctx.AddAssembly(0, 0, Util.LoadAssembly("mscorlib"))
        ctx.AddAssembly(0, 0, Util.LoadAssemblyFile(GetType(Host).Assembly.Location))
        ctx.AddImport("System.Text")
        Return ctx
    End Function

    Friend Function Resolve(ByVal Name As String) As INetType
        Dim NetType As INetType = Nothing
        Util.NetTypeResolve(Context(), Name, NetType)
        Return NetType
    End Function

End Module
