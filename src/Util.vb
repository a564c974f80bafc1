Imports System.Reflection

''' <summary>
''' Helpers shared by NetBox, NetUtil, NetType and NetContext: operand values, and the type codes
''' of src/Const.vb with the table that numbers every other .NET type.
''' </summary>
Friend Module _Util

#Region " Values "

    ''' <summary>
    ''' A NetBox gives its raw value, so a Char stays a Char for the operators.
    ''' </summary>
    Friend Function Unbox(ByVal Box As INetBox) As Object

        Dim NetBox As NetBox = TryCast(Box, NetBox)
        If (NetBox Is Nothing = False) Then
            Return NetBox.GetValueRaw()
        ElseIf (Box Is Nothing = False) Then
            Return Box.GetValue()
        Else
            Return Nothing
        End If

    End Function

    Friend Function Sgn(ByVal Value As Object) As Integer
        Return System.Math.Sign(CDbl(Value))
    End Function

    ''' <summary>
    ''' Each item once, sorted ignoring case, joined by Separator.
    ''' </summary>
    Friend Function JoinSorted(ByVal Items As IEnumerable(Of String), ByVal Separator As String) As String
        Return String.Join(Separator, Items.Distinct().OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase))
    End Function

#End Region

#Region " Type Codes "

    ' The built-in codes and their types, pair by pair; the first code of a type is its own.
    Private ReadOnly BuiltinVTs As Integer() = {WW_BOOL, WW_INT8, WW_UINT8, WW_INT16, WW_UINT16, _
        WW_INT32, WW_UINT32, WW_INT64, WW_UINT64, WW_SNG, WW_DBL, WW_DEC, WW_CUR, WW_DAT, WW_STR, _
        WW_CHAR, WW_VARIANT, WW_OBJECT}
    Private ReadOnly BuiltinTypes As Type() = {GetType(Boolean), GetType(SByte), GetType(Byte), _
        GetType(Short), GetType(UShort), GetType(Integer), GetType(UInteger), GetType(Long), _
        GetType(ULong), GetType(Single), GetType(Double), GetType(Decimal), GetType(Decimal), _
        GetType(Date), GetType(String), GetType(Char), GetType(Object), GetType(Object)}

    ''' <summary>
    ''' Every other type, numbered in the order it is first met. Index 0 is unused, and 1 to 3
    ''' belong to Type, Exception and TimeSpan, which Cleanup keeps.
    ''' </summary>
    Friend ReadOnly Table As New List(Of NetType)(New NetType() {Nothing, _
        New NetType(GetType(System.Type)), New NetType(GetType(System.Exception)), _
        New NetType(GetType(System.TimeSpan))})
    Private ReadOnly BuiltinNetTypes As New Dictionary(Of Type, NetType)

    Private Function KindOf(ByVal t As Type) As Integer
        If (t.IsEnum) Then
            Return WW_NETENUMTYPE
        ElseIf (t.IsSubclassOf(GetType(System.MulticastDelegate))) Then
            Return WW_NETDELEGATETYPE
        ElseIf (t.IsValueType) Then
            Return WW_NETRECTYPE
        Else
            Return WW_NETOBJTYPE
        End If
    End Function

    ''' <summary>
    ''' Nothing for an unknown code. A dimension count of WW_UNKDIM gives System.Array.
    ''' </summary>
    Friend Function VTToType(ByVal vt As Integer) As Type

        Dim rank As Integer = vt >> WW_DIMSHIFT
        If (rank = WW_UNKDIM) Then Return GetType(System.Array)

        Dim desc As Integer = vt And WW_VALUEDESC
        Dim t As Type = Nothing
        Dim i As Integer = Array.IndexOf(BuiltinVTs, desc)
        Dim index As Integer = desc And WW_TYPEDESC
        If (i >= 0) Then
            t = BuiltinTypes(i)
        ElseIf (index > 0 AndAlso index < Table.Count) Then
            t = Table(index).Type
            If (KindOf(t) Or index) <> desc Then t = Nothing
        End If

        If (t Is Nothing OrElse rank = 0) Then
            Return t
        ElseIf (rank = 1) Then
            Return t.MakeArrayType()
        ElseIf (rank > 1) Then
            Return t.MakeArrayType(rank)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' 0 for Void (a Sub's result). A type met for the first time joins the table.
    ''' </summary>
    Friend Function TypeToVT(ByVal t As Type) As Integer

        If (t Is GetType(System.Void)) Then
            Return 0
        ElseIf (t Is GetType(System.Array)) Then
            Return (WW_UNKDIM << WW_DIMSHIFT) Or WW_VARIANT
        ElseIf (t.IsArray) Then
            Return TypeToVT(t.GetElementType()) Or (t.GetArrayRank() << WW_DIMSHIFT)
        End If

        Dim i As Integer = Array.IndexOf(BuiltinTypes, t)
        If (i >= 0) Then Return BuiltinVTs(i)
        Return KindOf(t) Or Table.IndexOf(NetTypeOf(t))

    End Function

    ''' <summary>
    ''' The one NetType of a type, so what the host connects to it stays.
    ''' </summary>
    Friend Function NetTypeOf(ByVal t As Type) As NetType

        SyncLock Table
            Dim NetType As NetType = Table.Find(Function(n) n IsNot Nothing AndAlso n.Type Is t)
            If (NetType Is Nothing AndAlso (Array.IndexOf(BuiltinTypes, t) >= 0 OrElse t.IsArray)) Then
                If Not BuiltinNetTypes.TryGetValue(t, NetType) Then
                    NetType = New NetType(t)
                    BuiltinNetTypes.Add(t, NetType)
                End If
            ElseIf (NetType Is Nothing) Then
                NetType = New NetType(t)
                Table.Add(NetType)
            End If
            Return NetType
        End SyncLock

    End Function

    ''' <summary>
    ''' Empties the table but for its first three entries.
    ''' </summary>
    Friend Sub ClearTable()
        SyncLock Table
            Table.RemoveRange(4, Table.Count - 4)
        End SyncLock
    End Sub

#End Region

#Region " Members "

    Friend Const AnyMember As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or _
        BindingFlags.Static Or BindingFlags.FlattenHierarchy Or BindingFlags.IgnoreCase

    ''' <summary>
    ''' The public methods, properties, fields and events of a type, without constructors and
    ''' accessors.
    ''' </summary>
    Friend Function Members(ByVal t As Type) As IEnumerable(Of MemberInfo)
        Return t.GetMembers(AnyMember).Where(Function(m) _
            m.MemberType = MemberTypes.Property OrElse m.MemberType = MemberTypes.Field OrElse _
            m.MemberType = MemberTypes.Event OrElse _
            (m.MemberType = MemberTypes.Method AndAlso Not CType(m, MethodInfo).IsSpecialName))
    End Function

    Friend Function IsCreateable(ByVal t As Type) As Boolean
        Return t.IsValueType OrElse _
            (t.IsClass AndAlso Not t.IsAbstract AndAlso t.GetConstructors().Length > 0)
    End Function

#End Region

End Module
