Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' One .NET type as the host sees it. There is one NetType a type, kept with the type table of
''' _Util, so the cookie that the host connects to it stays.
''' </summary>
<System.Runtime.InteropServices.Guid("9C0E3F3B-6B8E-4F57-9D2A-51D7C4A3E1B6")> _
Public Class NetType
    Implements FendaLin.Basic.INetType

    Friend ReadOnly Type As System.Type
    Friend Cookie As IntPtr

#Region " Core "

    Friend Sub New(ByVal Type As System.Type)
        Me.Type = Type
    End Sub

    Public ReadOnly Property Name() As String Implements INetType.Name
        Get
            Return Me.Type.FullName
        End Get
    End Property

    Public ReadOnly Property VT() As Integer Implements INetType.VT
        Get
            Return _Util.TypeToVT(Me.Type)
        End Get
    End Property

    Public Sub Connect(ByVal cookie As IntPtr) Implements INetType.Connect
        Me.Cookie = cookie
    End Sub

    Public Sub Disconnect() Implements INetType.Disconnect
        Me.Cookie = IntPtr.Zero
    End Sub

    Public Function Createable() As Boolean Implements INetType.Createable
        Return _Util.IsCreateable(Me.Type)
    End Function

    Public Function Keywords() As String Implements INetType.Keywords
        Return _Util.JoinSorted(_Util.Members(Me.Type).Select(Function(m) m.Name), " ")
    End Function

#End Region

#Region " Members "

    ''' <summary>
    ''' InvokeKind takes COM's bits, as CallType numbers them: 1 a method, 2 a property get or field
    ''' read, 4 and 8 a property let or set or a field write, whose value is the last argument. Names
    ''' name the last arguments, as in Basic; the late binder wants the named ones first.
    ''' </summary>
    Public Function InvokeMember(ByVal Box As INetBox, ByVal MemberName As String, _
        ByVal InvokeKind As Short, ByRef Args() As INetBox, ByVal Names() As String, _
        ByRef Ex As INetBox) As INetBox Implements INetType.InvokeMember

        Dim R As Object = Nothing ' result
        Try
            Dim Target As Object = _Util.Unbox(Box)
            Dim Static_ As System.Type = If(Target Is Nothing, Me.Type, Nothing)
            Dim count As Integer = If(Args Is Nothing, 0, Args.Length)
            Dim named As Integer = If(Names Is Nothing, 0, Names.Length)
            Dim order As Integer() = Enumerable.Range(count - named, named) _
                .Concat(Enumerable.Range(0, count - named)).ToArray()
            Dim Boxes As INetBox() = Args
            Dim Values As Object() = order.Select(Function(i) _Util.Unbox(Boxes(i))).ToArray()
            Dim CopyBack(count - 1) As Boolean

            If (String.Equals(MemberName, "New", StringComparison.OrdinalIgnoreCase)) Then
                R = Activator.CreateInstance(Me.Type, Values)
            ElseIf ((InvokeKind And (CallType.Let Or CallType.Set)) <> 0) Then
                NewLateBinding.LateSet(Target, Static_, MemberName, Values, Names, Nothing)
            Else
                R = NewLateBinding.LateGet(Target, Static_, MemberName, Values, Names, Nothing, CopyBack)
            End If

            ' write ByRef arguments back into their boxes
            For j As Integer = 0 To count - 1
                If (CopyBack(j)) Then Args(order(j)).SetValue(Values(j))
            Next
        Catch exception As System.Exception
            Ex = New NetBox(exception, True)
            Throw
        End Try

        Return New NetBox(R)

    End Function

    ''' <summary>
    ''' Calls nothing. vts gives the arguments' codes, 0 or WW_VARIANT for any type. Returns the
    ''' code of the result of the first member that fits (0 for a Sub or a set), -1 when none does.
    ''' </summary>
    Public Function Validate(ByVal MemberName As String, ByVal InvokeKind As Short, _
                             ByVal vts() As Integer, ByVal Names() As String) As Integer Implements INetType.Validate

        If (vts Is Nothing) Then vts = New Integer() {}
        Dim setting As Boolean = ((InvokeKind And (CallType.Let Or CallType.Set)) <> 0)
        Dim Candidates As IEnumerable(Of MemberInfo)
        If (String.Equals(MemberName, "New", StringComparison.OrdinalIgnoreCase)) Then
            Candidates = Me.Type.GetConstructors()
        Else
            Candidates = Me.Type.GetMember(MemberName, _Util.AnyMember)
        End If

        For Each m As MemberInfo In Candidates
            Dim Method As MethodBase = Nothing
            Dim Result As System.Type = GetType(System.Void)
            Select Case m.MemberType
                Case MemberTypes.Constructor, MemberTypes.Method
                    If ((InvokeKind And CallType.Method) <> 0) Then Method = CType(m, MethodBase)
                    Result = If(TypeOf m Is MethodInfo, CType(m, MethodInfo).ReturnType, Me.Type)
                Case MemberTypes.Property
                    Dim p As PropertyInfo = CType(m, PropertyInfo)
                    If (setting) Then
                        Method = p.GetSetMethod()
                    ElseIf ((InvokeKind And CallType.Get) <> 0) Then
                        Method = p.GetGetMethod()
                        Result = p.PropertyType
                    End If
                Case MemberTypes.Field
                    Dim f As FieldInfo = CType(m, FieldInfo)
                    If (setting AndAlso vts.Length = 1 AndAlso Accepts(f.FieldType, vts(0))) Then Return 0
                    If ((InvokeKind And CallType.Get) <> 0 AndAlso vts.Length = 0) Then Return _Util.TypeToVT(f.FieldType)
            End Select
            If (Method Is Nothing = False AndAlso Fits(Method.GetParameters(), vts, Names)) Then
                Return _Util.TypeToVT(Result)
            End If
        Next
        Return -1

    End Function

    ''' <summary>
    ''' Whether the arguments bind to the parameters: positional ones first, then the named ones,
    ''' each once, and every parameter left out optional. A ParamArray takes the positional
    ''' arguments left over, each of its element type, or one array.
    ''' </summary>
    Private Shared Function Fits(ByVal ps() As ParameterInfo, ByVal vts() As Integer, ByVal Names() As String) As Boolean

        Dim last As Integer = ps.Length - 1
        Dim Params As Boolean = (last >= 0 AndAlso ps(last).IsDefined(GetType(ParamArrayAttribute), False))
        Dim positional As Integer = vts.Length - If(Names Is Nothing, 0, Names.Length)
        If (positional > ps.Length AndAlso Not Params) Then Return False
        Dim bound(last) As Boolean
        For i As Integer = 0 To vts.Length - 1
            Dim j As Integer = Math.Min(i, last)
            If (i >= positional) Then
                Dim name As String = Names(i - positional)
                j = Array.FindIndex(ps, Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            ElseIf (Params AndAlso j = last) Then
                If Not (Accepts(ps(last).ParameterType.GetElementType(), vts(i)) OrElse _
                        (positional = ps.Length AndAlso Accepts(ps(last).ParameterType, vts(i)))) Then Return False
                bound(last) = True
                Continue For
            End If
            If (j < 0 OrElse bound(j) OrElse Not Accepts(ps(j).ParameterType, vts(i))) Then Return False
            bound(j) = True
        Next
        Return Enumerable.Range(0, ps.Length).All(Function(j) bound(j) OrElse ps(j).IsOptional OrElse (Params AndAlso j = last))

    End Function

    ''' <summary>
    ''' As Basic converts: a value of a type the parameter takes, or one primitive to another.
    ''' </summary>
    Private Shared Function Accepts(ByVal ParameterType As System.Type, ByVal vt As Integer) As Boolean

        If (vt = 0 OrElse vt = WW_VARIANT) Then Return True
        Dim t As System.Type = _Util.VTToType(vt)
        If (ParameterType.IsByRef) Then ParameterType = ParameterType.GetElementType()
        Return (t Is Nothing = False) AndAlso (ParameterType.IsAssignableFrom(t) OrElse _
            (System.Type.GetTypeCode(ParameterType) <> TypeCode.Object AndAlso System.Type.GetTypeCode(t) <> TypeCode.Object))

    End Function

#End Region

End Class
