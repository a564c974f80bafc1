Imports System.Reflection

''' <summary>
''' The assemblies and namespace imports against which the host's names resolve. A context made
''' with a parent searches the parent's assemblies and imports too.
''' </summary>
<System.Runtime.InteropServices.Guid("5E1A7C2D-0F4B-4B8E-A6D3-2C9B8F7E6A15")> _
Public Class NetContext
    Implements FendaLin.Basic.INetContext

    ''' <summary>
    ''' Searched in the order added; AddAssembly keeps each assembly here once.
    ''' </summary>
    Private ReadOnly Assemblies_ As New List(Of System.Reflection.Assembly)
    ''' <summary>
    ''' Prefixes without a trailing dot, each kept once ignoring case.
    ''' </summary>
    Private ReadOnly Imports_ As New List(Of String)
    ''' <summary>
    ''' Searched after this context; Nothing makes a root.
    ''' </summary>
    Private Parent_ As NetContext

#Region " Core "

    Friend Sub New(ByVal Parent As NetContext)
        Me.Parent_ = Parent
    End Sub

    ''' <summary>
    ''' Assembly is an Assembly, as LoadAssembly hands out, or an assembly name to load. Sys and
    ''' User are the host's.
    ''' </summary>
    Public Function AddAssembly(ByVal Sys As Short, ByVal User As Short, ByVal Assembly As Object) As Boolean Implements INetContext.AddAssembly

        ' Anything not an Assembly is taken as a name for Assembly.Load, so a name that fails to
        ' load throws instead of returning False.
        Dim a As System.Reflection.Assembly = TryCast(Assembly, System.Reflection.Assembly)
        If (a Is Nothing) Then a = System.Reflection.Assembly.Load(CStr(Assembly))
        If (Me.Assemblies_.Contains(a)) Then Return False
        Me.Assemblies_.Add(a)
        Return True

    End Function

    Public Function AddImport(ByVal Prefix As String) As Boolean Implements INetContext.AddImport

        ' Ignoring case, "system.text" after "System.Text" returns False and the first spelling
        ' stays.
        If (Me.Imports_.Contains(Prefix, StringComparer.OrdinalIgnoreCase)) Then Return False
        Me.Imports_.Add(Prefix)
        Return True

    End Function

    ''' <summary>
    ''' The parent's own lists are left alone; only the link to it is dropped.
    ''' </summary>
    Public Sub Detach() Implements INetContext.Detach
        Me.Assemblies_.Clear()
        Me.Imports_.Clear()
        Me.Parent_ = Nothing
    End Sub

    ''' <summary>
    ''' This context's assemblies come first, then each ancestor's; Union drops repeats, so one
    ''' added at two levels is searched once. The chain is walked anew at every call.
    ''' </summary>
    Private Function AllAssemblies() As IEnumerable(Of System.Reflection.Assembly)
        If (Me.Parent_ Is Nothing) Then Return Me.Assemblies_
        Return Me.Assemblies_.Union(Me.Parent_.AllAssemblies())
    End Function

    ''' <summary>
    ''' Union compares case-sensitively here, so imports differing only in case are both tried, with
    ''' the same outcome.
    ''' </summary>
    Private Function AllImports() As IEnumerable(Of String)
        If (Me.Parent_ Is Nothing) Then Return Me.Imports_
        Return Me.Imports_.Union(Me.Parent_.AllImports())
    End Function

    ''' <summary>
    ''' The type that Name gives, ignoring case, as written or behind an import; Nothing when none.
    ''' </summary>
    Friend Function Resolve(ByVal Name As String) As System.Type

        ' The empty prefix comes first, so a name as written beats every import, and each prefix
        ' is tried in every assembly before the next: "StringBuilder" with the import System.Text
        ' ends at "System.Text.StringBuilder".
        For Each Prefix As String In New String() {""}.Concat(Me.AllImports().Select(Function(i) i & "."))
            For Each a As System.Reflection.Assembly In Me.AllAssemblies()
                ' No error on a miss, and case is ignored.
                Dim t As System.Type = a.GetType(Prefix & Name, False, True)
                If (t Is Nothing = False) Then Return t
            Next
        Next
        Return Nothing

    End Function

#End Region

#Region " Names "

    ''' <summary>
    ''' Names for completion, sorted, each once, one a line: the name, then its MC_ code. The mode
    ''' is Flags And MC_FLAG_MODEMASK. Imports is whitespace-delimited.
    ''' </summary>
    Public Function NetNames(ByVal Flags As Integer, ByVal Prefix As String, ByVal [Imports] As String) As String Implements INetContext.NetNames

        ' An unknown mode, or a name that does not resolve, leaves this empty and yields an empty
        ' string.
        Dim Names As IEnumerable(Of String) = New String() {}
        ' Public top-level types only; nested types appear in no mode.
        Dim Types As IEnumerable(Of System.Type) = Me.AllAssemblies().SelectMany(Function(a) a.GetExportedTypes()).Where(Function(t) Not t.IsNested)

        Select Case Flags And MC_FLAG_MODEMASK

            Case MC_FLAG_NAMESPACES
                ' The trailing dot stops "Sys" from matching "System".
                Dim Under As String = If(Prefix = "", "", Prefix & ".")
                ' The added dot ends every namespace, so a segment always ends at one: with Under
                ' "System.", "System.Text." gives "Text"; "System." itself and the global
                ' namespace, ".", fail the length test.
                Names = Types.Select(Function(t) t.Namespace & ".") _
                    .Where(Function(n) n.Length > Under.Length + 1 AndAlso n.StartsWith(Under, StringComparison.OrdinalIgnoreCase)) _
                    .Select(Function(n) n.Substring(Under.Length, n.IndexOf("."c, Under.Length) - Under.Length) & MC_NAMESPACE)

            Case MC_FLAG_TYPES
                ' MC_FLAG_CONTEXTUAL adds the context's imports and the caller's
                ' whitespace-separated Imports, a Nothing one counting as empty.
                Dim Spaces As IEnumerable(Of String) = New String() {Prefix}
                If ((Flags And MC_FLAG_CONTEXTUAL) <> 0) Then
                    Spaces = Spaces.Concat(Me.AllImports()).Concat(([Imports] & "").Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))
                End If
                ' Appending "" makes the global namespace "", so an empty Prefix lists global
                ' types.
                Names = Types.Where(Function(t) Spaces.Contains(t.Namespace & "", StringComparer.OrdinalIgnoreCase) AndAlso _
                        ((Flags And MC_FLAG_CREATEABLE) = 0 OrElse _Util.IsCreateable(t))) _
                    .Select(Function(t) If((Flags And MC_FLAG_QUALIFIEDNAME) <> 0, t.FullName, t.Name) & KindCode(t))

            Case MC_FLAG_MEMBERS
                Dim t As System.Type = Me.Resolve(Prefix)
                If (t Is Nothing = False) Then
                    ' MC_FLAG_STATIC and MC_FLAG_EVENTS each narrow the list only when set.
                    Names = _Util.Members(t).Where(Function(m) _
                        ((Flags And MC_FLAG_STATIC) = 0 OrElse IsShared(m)) AndAlso _
                        ((Flags And MC_FLAG_EVENTS) = 0 OrElse m.MemberType = MemberTypes.Event)) _
                        .Select(Function(m) m.Name & MemberCode(m))
                End If

            Case MC_FLAG_MEMBER, MC_FLAG_SIGNATURES
                ' Prefix is type, dot, member: "System.Text.StringBuilder.Append" splits at the
                ' last dot; no dot, or one only at the start, gives no type.
                Dim dot As Integer = Prefix.LastIndexOf("."c)
                Dim t As System.Type = If(dot > 0, Me.Resolve(Prefix.Substring(0, dot)), Nothing)
                If (t Is Nothing = False) Then
                    Dim Found As IEnumerable(Of MemberInfo) = _Util.Members(t).Where(Function(m) _
                        String.Equals(m.Name, Prefix.Substring(dot + 1), StringComparison.OrdinalIgnoreCase))
                    ' Overloads share a name, so one suffices here; signatures give a line per
                    ' overload.
                    If ((Flags And MC_FLAG_MODEMASK) = MC_FLAG_MEMBER) Then
                        Names = Found.Select(Function(m) m.Name & MemberCode(m)).Take(1)
                    Else
                        Names = Found.Select(AddressOf Signature)
                    End If
                End If

            ' A single full name, not a list; "" when unresolved.
            Case MC_FLAG_TYPENAME
                Dim t As System.Type = Me.Resolve(Prefix)
                Return If(t Is Nothing, "", t.FullName)

            Case MC_FLAG_ASSEMBLIES
                Names = Me.AllAssemblies().Select(Function(a) a.FullName)

        End Select

        ' Repeats dropped, sorted ignoring case, one per line.
        Return _Util.JoinSorted(Names, vbCrLf)

    End Function

    ''' <summary>
    ''' Order matters: an enum is a value type too and must be caught before MC_RECORD; a Basic
    ''' Module is marked by StandardModuleAttribute.
    ''' </summary>
    Private Shared Function KindCode(ByVal t As System.Type) As String
        If (t.IsEnum) Then
            Return MC_ENUM
        ElseIf (t.IsSubclassOf(GetType(System.MulticastDelegate))) Then
            Return MC_DELEGATE
        ElseIf (t.IsInterface) Then
            Return MC_INTERFACE
        ElseIf (t.IsValueType) Then
            Return MC_RECORD
        ElseIf (t.IsDefined(GetType(CompilerServices.StandardModuleAttribute), False)) Then
            Return MC_MODULE
        Else
            Return MC_CLASS
        End If
    End Function

    ''' <summary>
    ''' Methods, events and Const fields return at once; other fields and properties fall through,
    ''' and only the one the declaring type names as its default member, ignoring case, gets
    ''' MC_DEFAULTPROPERTY.
    ''' </summary>
    Private Shared Function MemberCode(ByVal m As MemberInfo) As String
        Select Case m.MemberType
            Case MemberTypes.Method
                Return MC_METHOD
            Case MemberTypes.Event
                Return MC_EVENT
            Case MemberTypes.Field
                If (CType(m, FieldInfo).IsLiteral) Then Return MC_CONSTANT
        End Select
        Dim Default_ As DefaultMemberAttribute = CType(Attribute.GetCustomAttribute(m.DeclaringType, GetType(DefaultMemberAttribute)), DefaultMemberAttribute)
        If (Default_ Is Nothing = False AndAlso String.Equals(Default_.MemberName, m.Name, StringComparison.OrdinalIgnoreCase)) Then
            Return MC_DEFAULTPROPERTY
        End If
        Return MC_PROPERTY
    End Function

    ''' <summary>
    ''' Case Else takes the member as an event: Members, which supplies these, yields only methods,
    ''' properties, fields and events.
    ''' </summary>
    Private Shared Function IsShared(ByVal m As MemberInfo) As Boolean
        Select Case m.MemberType
            Case MemberTypes.Method
                Return CType(m, MethodInfo).IsStatic
            Case MemberTypes.Field
                Return CType(m, FieldInfo).IsStatic
            Case MemberTypes.Property
                Return CType(m, PropertyInfo).GetAccessors()(0).IsStatic
            Case Else
                Return CType(m, EventInfo).GetAddMethod().IsStatic
        End Select
    End Function

    ''' <summary>
    ''' One overload in Visual Basic's form, for example "Append(value As String) As StringBuilder".
    ''' </summary>
    Private Shared Function Signature(ByVal m As MemberInfo) As String

        ' Stays empty for fields and events, which get no parentheses.
        Dim ps As ParameterInfo() = New ParameterInfo() {}
        Dim Result As System.Type = Nothing
        Select Case m.MemberType
            Case MemberTypes.Method
                ps = CType(m, MethodInfo).GetParameters()
                Result = CType(m, MethodInfo).ReturnType
            Case MemberTypes.Property
                ps = CType(m, PropertyInfo).GetIndexParameters()
                Result = CType(m, PropertyInfo).PropertyType
            Case MemberTypes.Field
                Result = CType(m, FieldInfo).FieldType
            Case MemberTypes.Event
                Result = CType(m, EventInfo).EventHandlerType
        End Select

        Dim s As String = m.Name
        ' Methods always get parentheses, "ToString()" included; properties only when indexed.
        If (m.MemberType = MemberTypes.Method OrElse ps.Length > 0) Then
            s &= "(" & String.Join(", ", ps.Select(Function(p) _
                If(p.ParameterType.IsByRef, "ByRef ", "") & p.Name & " As " & VbName(p.ParameterType))) & ")"
        End If
        If (Result Is Nothing = False AndAlso Result Is GetType(System.Void) = False) Then
            s &= " As " & VbName(Result)
        End If
        Return s

    End Function

    ''' <summary>
    ''' "Integer" for System.Int32, "String()" for a String array, the plain name otherwise.
    ''' </summary>
    Private Shared Function VbName(ByVal t As System.Type) As String
        ' ByRef is unwrapped here and shown by Signature instead.
        If (t.IsByRef) Then
            Return VbName(t.GetElementType())
        ElseIf (t.IsArray) Then
            ' Rank minus one commas: "String()" for rank 1, "String(,)" for rank 2.
            Return VbName(t.GetElementType()) & "(" & New String(","c, t.GetArrayRank() - 1) & ")"
        End If
        Return If(VbTypeName(t.Name), t.Name)
    End Function

#End Region

End Class
