' Wraps one object of any type so callers through INetBox can query, convert and operate on it
' without knowing its type. All members share the single field value_: ExecMonadicOp and
' ExecDyadicOp pick a Visual Basic operator or runtime function by opnum, apply it late-bound to
' that value and return the result in a new box, while SetValue and ExecAssignOp replace the value
' in place. Dispose, GetIndexed and SetIndexed hand a failure back as a boxed exception through
' the ByRef Ex argument and then throw the caught exception again. Enumeration needs an order:
' GetEnumerator, then EnumeratorMoveNext on the returned box until False, reading
' EnumeratorCurrent after each True.
Option Explicit On
<System.Runtime.InteropServices.Guid("22B1F177-D132-4474-B704-F635BBA6BFFF")> _
Public Class NetBox
    Implements FendaLin.Basic.INetBox
    Implements System.IConvertible

    ''' <summary>
    ''' The only instance state; every member reads or replaces it, and it may be Nothing, which
    ''' GetTypeCode reports as TypeCode.Empty and GetTypeName as "Nothing".
    ''' </summary>
    Private value_ As Object

#Region " Core "

    ''' <summary>
    ''' Friend, so boxes are made only inside this assembly; the value goes through SetValue and is
    ''' stored as is, Nothing included.
    ''' </summary>
    Friend Sub New(ByVal [value] As Object)
        Me.SetValue([value])
    End Sub

    ''' <summary>
    ''' Dispose calls this with useInner True to box the root cause, so a TargetInvocationException
    ''' wrapping an ArgumentException stores the ArgumentException; with useInner False the
    ''' exception is stored unchanged.
    ''' </summary>
    Friend Sub New(ByVal excep As System.Exception, ByVal useInner As Boolean)

        ' Get the inner-most exception, if necessary.
        If (useInner = True) Then
            Do While (excep.InnerException Is Nothing = False)
                excep = excep.InnerException
            Loop
        End If

        Me.SetValue(excep)

    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        ' Note: We define "equals" so that one NetBox is equal to 
        ' another NetBox if each NetBox holds a value that is equal 
        ' to the value of the other.  We do not define "equals" in the
        ' way we have defined the logical equals operator (Eqop), where
        ' one NetBox "equals" another NetBox if each holds the same
        ' object.

        ' Everything ultimately defers to Object.Equals() except this
        ' overload for two Boxes, which returns a Boolean.

        Dim NetBox As NetBox
        ' TryCast yields Nothing for Nothing or any non-NetBox, so NetBox(5).Equals(5) falls to
        ' Object.Equals, which compares references, and gives False.
        NetBox = TryCast(obj, NetBox)
        If (NetBox Is Nothing = False) Then
            ' By Box.
            Return Me.Equals(NetBox)
        Else
            ' Punt.
            Return MyBase.Equals(obj)
        End If

    End Function

    ''' <summary>
    ''' Equality uses the stored object's own Equals, so a box holding the Integer 5 and one holding
    ''' the Long 5 are not equal, since Int32.Equals only matches another Int32; two boxes holding
    ''' Nothing are equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal NetBox As NetBox) As Boolean

        ' This overload handles two Boxes calling .Equals() with each 
        ' other; it prevents the overhead of re-boxing the NetBox 
        ' parameter if the stronger-typed .Equals() is not available (e.g.,
        ' the typed Object at compile-time is Object instead of Box).

        ' Get the Box value but use the Raw value.
        If (Me.value_ Is Nothing) Then
            Return (NetBox.GetValueRaw() Is Nothing)
        Else
            Return Me.value_.Equals(NetBox.GetValueRaw())
        End If

    End Function

    ''' <summary>
    ''' A non-null value supplies the hash, so boxes that are equal under Equals share a hash code.
    ''' Boxes holding Nothing all share the hash 0.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer

        ' Get the Box value but use the Raw value.
        If (Me.value_ Is Nothing) Then
            Return 0
        Else
            Return Me.value_.GetHashCode()
        End If

    End Function

    ''' <summary>
    ''' With Nothing stored, Object.ToString gives this class's full type name rather than an empty
    ''' string.
    ''' </summary>
    Public Overrides Function ToString() As String

        ' Get the Box value but use the Raw value.
        If (Me.value_ Is Nothing) Then
            Return MyBase.ToString()
        Else
            Return Me.value_.ToString()
        End If

    End Function

    ''' <summary>
    ''' Char is the only type changed on the way out: a stored "A"c comes back as the String "A",
    ''' while every other value, Nothing included (TypeCode.Empty), is returned as stored.
    ''' </summary>
    Public Function GetValue() As Object Implements INetBox.GetValue

        ' if Raw is Char type, return as String
        If (Me.GetTypeCode() = NetBox.CharTypeCode_) Then
            ' convert from Char to String
            Return CStr(Me.value_)
        Else
            ' native type, same as Raw
            Return Me.value_
        End If

    End Function

    ''' <summary>
    ''' Skips GetValue's Char-to-String change; Equals relies on this, so a box holding "A"c does
    ''' not equal one holding the String "A".
    ''' </summary>
    Friend Function GetValueRaw() As Object

        ' get the Raw value
        Return value_

    End Function

    Public Sub SetValue(ByRef value As Object) Implements INetBox.SetValue
        ' ref needed for MarshalByRefObject

        Me.value_ = value

    End Sub

#End Region

#Region " Monadic Operators "

    Public Function IsArray() As Boolean Implements INetBox.IsArray

        ' .IsArray is False for a null value (Nothing).
        Return Information.IsArray(Me.value_)

    End Function

    ''' <summary>
    ''' Checked on the runtime type of the stored value; Nothing gives False without reaching
    ''' GetType.
    ''' </summary>
    Public Function IsComObject() As Boolean Implements INetBox.IsComObject

        Return (Me.value_ Is Nothing = False AndAlso Me.value_.GetType().IsCOMObject = True)

    End Function

    Public Function IsError() As Boolean Implements INetBox.IsError

        Return Information.IsError(Me.value_)

    End Function

    Public Function IsMissing() As Boolean Implements INetBox.IsMissing

        ' Compares against the single Missing.Value instance by reference, not by value.
        Return (Me.value_ Is System.Reflection.Missing.Value)

    End Function

    Public Function IsNothing() As Boolean Implements INetBox.IsNothing

        Return Information.IsNothing(Me.value_)

    End Function

    Public Function IsReference() As Boolean Implements INetBox.IsReference

        Return Information.IsReference(Me.value_)

    End Function

    ''' <summary>
    ''' i is a zero-based dimension index and LBound takes a one-based rank, so i = 0 asks for the
    ''' first dimension; a non-array value fails in the cast.
    ''' </summary>
    Public Function GetLbound(ByVal i As Short) As Integer Implements INetBox.GetLbound
        ' after conversion from 1-based i is 0-based
        Return LBound(CType(Me.value_, System.Array), i + 1)
    End Function

    ''' <summary>
    ''' Same dimension numbering as GetLbound: for a zero-based 3-by-4 array, GetUbound(1) gives 3.
    ''' </summary>
    Public Function GetUbound(ByVal i As Short) As Integer Implements INetBox.GetUbound
        ' after conversion from 1-based i is 0-based
        Return UBound(CType(Me.value_, System.Array), i + 1)
    End Function

    ''' <summary>
    ''' Reads value_ without changing it and wraps whatever the selected function returns in a new
    ''' box, so the result type follows the function: CSTR gives a String, ISNUMERIC a Boolean.
    ''' Operands are typed Object, so operators and overloads are resolved at runtime from the
    ''' stored value's actual type.
    ''' </summary>
    Public Function ExecMonadicOp(ByVal Opnum As Short) As INetBox Implements INetBox.ExecMonadicOp

        Dim rbox As Object = Nothing

        Select Case Opnum

            Case WW_OPNUM_ABS
                ' Math.Abs has no Object overload, so the overload is chosen at runtime from the
                ' stored type.
                rbox = System.Math.Abs(Me.value_)
            Case WW_OPNUM_ASC
                ' Asc goes through the current code page and AscW takes the UTF-16 code unit; both
                ' read the first character of a string, so "ABC" gives 65.
                rbox = Asc(Me.value_)
            Case WW_OPNUM_ASCW
                rbox = AscW(Me.value_)
            Case WW_OPNUM_ATN
                rbox = System.Math.Atan(CDbl(Me.value_))
            Case WW_OPNUM_CBOOL
                rbox = CBool(Me.value_)
            Case WW_OPNUM_CBYTE
                rbox = CByte(Me.value_)
            Case WW_OPNUM_CHR
                ' Chr and ChrW return a Char, which GetValue on the result box hands back as a
                ' one-character String; ChrW(65) gives "A".
                rbox = Chr(CInt(Me.value_))
            Case WW_OPNUM_CHRW
                rbox = ChrW(CInt(Me.value_))
            Case WW_OPNUM_COS
                rbox = System.Math.Cos(CDbl(Me.value_))
            Case WW_OPNUM_CSBYTE
                rbox = CSByte(Me.value_)
            Case WW_OPNUM_CSHORT
                rbox = CShort(Me.value_)
            Case WW_OPNUM_CUSHORT
                rbox = CUShort(Me.value_)
            Case WW_OPNUM_CINT
                ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4; values outside the
                ' Integer range raise OverflowException.
                rbox = CInt(Me.value_)
            Case WW_OPNUM_CUINT
                rbox = CUInt(Me.value_)
            Case WW_OPNUM_CLNG
                rbox = CLng(Me.value_)
            Case WW_OPNUM_CULNG
                rbox = CULng(Me.value_)
            Case WW_OPNUM_CSNG
                rbox = CSng(Me.value_)
            Case WW_OPNUM_CDBL
                rbox = CDbl(Me.value_)
            Case WW_OPNUM_CDATE
                rbox = CDate(Me.value_)
            Case WW_OPNUM_CDEC
                rbox = CDec(Me.value_)
            Case WW_OPNUM_CCHAR
                rbox = CChar(Me.value_)
            Case WW_OPNUM_CSTR
                rbox = CStr(Me.value_)
            Case WW_OPNUM_EXP
                rbox = Math.Exp(CDbl(Me.value_))
            Case WW_OPNUM_FIX
                ' Fix truncates toward zero but Int floors, so -2.5 gives -2 here and -3 under
                ' WW_OPNUM_INT.
                rbox = Fix(Me.value_)
            Case WW_OPNUM_HEX
                ' Hex(255) gives "FF" and, below, Oct(8) gives "10".
                rbox = Hex(Me.value_)
            Case WW_OPNUM_INT
                rbox = Int(Me.value_)
            Case WW_OPNUM_ISARRAY
                rbox = Information.IsArray(Me.value_)
            Case WW_OPNUM_ISDATE
                rbox = IsDate(Me.value_)
            Case WW_OPNUM_ISDBNULL
                rbox = IsDBNull(Me.value_)
            Case WW_OPNUM_ISERROR
                rbox = Information.IsError(Me.value_)
            Case WW_OPNUM_ISNOTHING
                rbox = Information.IsNothing(Me.value_)
            Case WW_OPNUM_ISNUMERIC
                rbox = IsNumeric(Me.value_)
            Case WW_OPNUM_ISREFERENCE
                rbox = Information.IsReference(Me.value_)
            Case WW_OPNUM_LCASE
                rbox = LCase(Me.value_)
            Case WW_OPNUM_LEN
                rbox = Len(Me.value_)
            Case WW_OPNUM_LOG
                ' Natural logarithm; Log(0) gives negative infinity and a negative argument gives
                ' NaN rather than an exception.
                rbox = Math.Log(CDbl(Me.value_))
            Case WW_OPNUM_LTRIM
                rbox = LTrim(CStr(Me.value_))
            Case WW_OPNUM_NEG
                rbox = -Me.value_
            Case WW_OPNUM_NOT
                ' Not on an Integer is bitwise, so Not 0 gives -1, while on a Boolean it is
                ' logical.
                rbox = Not Me.value_
            Case WW_OPNUM_OCT
                rbox = Oct(Me.value_)
            Case WW_OPNUM_POS
                rbox = +Me.value_
            Case WW_OPNUM_RTRIM
                rbox = RTrim(CStr(Me.value_))
            Case WW_OPNUM_SGN
                rbox = _Util.Sgn(Me.value_)
            Case WW_OPNUM_SIN
                rbox = System.Math.Sin(CDbl(Me.value_))
            Case WW_OPNUM_SPACE
                rbox = Space(CInt(Me.value_))
            Case WW_OPNUM_SQR
                ' A negative argument gives NaN rather than an exception.
                rbox = System.Math.Sqrt(CDbl(Me.value_))
            Case WW_OPNUM_STR
                ' Str reserves a sign position, so Str(5) gives " 5" and Str(-5) gives "-5".
                rbox = Str(Me.value_)
            Case WW_OPNUM_STRREVERSE
                rbox = StrReverse(CStr(Me.value_))
            Case WW_OPNUM_SYSTEMTYPENAME
                ' The value is read as a Visual Basic type name, so "Integer" gives
                ' "System.Int32". WW_OPNUM_VBTYPENAME maps the other way.
                rbox = SystemTypeName(CStr(Me.value_))
            Case WW_OPNUM_TAN
                rbox = Math.Tan(CDbl(Me.value_))
            Case WW_OPNUM_TRIM
                rbox = Trim(CStr(Me.value_))
            Case WW_OPNUM_TYPENAME
                rbox = TypeName(Me.value_)
            Case WW_OPNUM_UCASE
                rbox = UCase(Me.value_)
            Case WW_OPNUM_VAL
                ' Val reads leading digits only, so Val("12abc") gives 12.
                rbox = Val(Me.value_)
            Case WW_OPNUM_VARTYPE
                rbox = VarType(Me.value_)
            Case WW_OPNUM_VBTYPENAME
                rbox = VbTypeName(CStr(Me.value_))
            Case Else
                ' Any opnum without a case here ends in this exception, so a new operation needs
                ' its own case.
                Throw New System.InvalidOperationException("Unknown monadic opnum.")

        End Select

        Return New NetBox(rbox)

    End Function

    ''' <summary>
    ''' The left operand is this box's value and the right one comes from Box; neither box changes
    ''' and the late-bound result goes into a new box, so 7 / 2 gives the Double 3.5 while 7 \ 2
    ''' gives 3.
    ''' </summary>
    Public Function ExecDyadicOp(ByVal Opnum As Short, ByVal Box As INetBox) As INetBox Implements INetBox.ExecDyadicOp

        ' get the Raw operand value
        Dim Value As Object = _Util.Unbox(Box)

        Dim R As Object = Nothing ' result

        Select Case Opnum

            Case WW_OPNUM_POW
                R = Me.value_ ^ Value
            Case WW_OPNUM_MUL
                R = Me.value_ * Value
            Case WW_OPNUM_DIV
                R = Me.value_ / Value
            Case WW_OPNUM_IDV
                R = Me.value_ \ Value
            Case WW_OPNUM_MOD
                ' Mod keeps the sign of the left operand, so 7 Mod 3 gives 1 and -7 Mod 3 gives
                ' -1.
                R = Me.value_ Mod Value
            Case WW_OPNUM_ADD
                ' + on two numbers adds, so 1 + 2 gives 3, whereas CAT below joins as strings and
                ' gives "12".
                R = Me.value_ + Value
            Case WW_OPNUM_SUB
                R = Me.value_ - Value
            Case WW_OPNUM_SHL
                ' The shift count is masked to the operand's width, so for an Integer 1 << 33
                ' shifts by 1 and gives 2.
                R = Me.value_ << Value
            Case WW_OPNUM_SHR
                R = Me.value_ >> Value
            Case WW_OPNUM_LT
                R = Me.value_ < Value
            Case WW_OPNUM_LE
                R = Me.value_ <= Value
            Case WW_OPNUM_GT
                R = Me.value_ > Value
            Case WW_OPNUM_GE
                R = Me.value_ >= Value
            Case WW_OPNUM_EQ
                ' These comparisons store the late-bound result in a box, unlike ExecBooleanOp,
                ' which hands back a plain Boolean.
                R = Me.value_ = Value
            Case WW_OPNUM_NE
                R = Me.value_ <> Value
            Case WW_OPNUM_AND
                ' And on two Integers is bitwise, so 6 And 3 gives 2, while ANDALSO converts both
                ' sides to Boolean first.
                R = Me.value_ And Value
            Case WW_OPNUM_ANDALSO
                ' The right side is not converted when the left converts to False, so a right
                ' operand that CBool cannot handle raises no error then.
                R = CBool(Me.value_) AndAlso CBool(Value)
            Case WW_OPNUM_OR
                R = Me.value_ Or Value
            Case WW_OPNUM_ORELSE
                ' CBool(Value) is skipped when the left side converts to True.
                R = CBool(Me.value_) OrElse CBool(Value)
            Case WW_OPNUM_XOR
                R = Me.value_ Xor Value
            Case WW_OPNUM_CAT
                R = Me.value_ & Value
            Case WW_OPNUM_IS
                ' Is compares object identity, not value. Two separately boxed 5s give False here
                ' but True under WW_OPNUM_EQ. Only the same instance, or both Nothing, gives True.
                R = (Me.value_ Is Value)
            Case WW_OPNUM_ISNOT
                R = (Not Me.value_ Is Value)
            Case WW_OPNUM_LIKE
                ' Like matches the left string against a pattern, so "abc" Like "a*" gives True.
                R = Me.value_ Like Value

            Case Else
                Throw New System.InvalidOperationException("Unknown dyadic opnum.")

        End Select

        Return New NetBox(R)

    End Function

    ''' <summary>
    ''' Same operator choices as the comparison and logical cases of ExecDyadicOp, but the result
    ''' comes back as a plain Boolean instead of a new box, and arithmetic opnums reach the Case
    ''' Else.
    ''' </summary>
    Public Function ExecBooleanOp(ByVal Opnum As Short, ByVal Box As INetBox) As Boolean Implements INetBox.ExecBooleanOp

        ' get the Raw operand value
        Dim Value As Object = _Util.Unbox(Box)

        Dim b As Boolean = False ' result

        Select Case Opnum

            Case WW_OPNUM_LT
                b = (Me.value_ < Value)
            Case WW_OPNUM_LE
                b = (Me.value_ <= Value)
            Case WW_OPNUM_GT
                b = (Me.value_ > Value)
            Case WW_OPNUM_GE
                b = (Me.value_ >= Value)
            Case WW_OPNUM_EQ
                b = (Me.value_ = Value)
            Case WW_OPNUM_NE
                b = (Me.value_ <> Value)
            Case WW_OPNUM_ANDALSO
                b = CBool(Me.value_) AndAlso CBool(Value)
            Case WW_OPNUM_ORELSE
                b = CBool(Me.value_) OrElse CBool(Value)
            Case WW_OPNUM_IS
                b = (Me.value_ Is Value)
            Case WW_OPNUM_ISNOT
                b = Not (Me.value_ Is Value)
            Case WW_OPNUM_LIKE
                b = CBool(Me.value_ Like Value)

            Case Else
                Throw New System.InvalidOperationException("Unknown boolean opnum.")

        End Select

        Return b

    End Function

    ''' <summary>
    ''' Unlike the other Exec methods this one changes the box itself: value_ is replaced by the
    ''' result, whose type may differ, so 5 with ASSIGN_DIV and 2 leaves the Double 2.5, and 5 with
    ''' ASSIGN_CAT and 3 leaves the String "53". Box is left unchanged.
    ''' </summary>
    Public Sub ExecAssignOp(ByVal Opnum As Short, ByVal Box As INetBox) Implements INetBox.ExecAssignOp

        ' get the raw operand value
        Dim Value As Object = _Util.Unbox(Box)

        Select Case Opnum

            Case WW_OPNUM_ASSIGN_ADD
                Me.value_ += Value
            Case WW_OPNUM_ASSIGN_SUB
                Me.value_ -= Value
            Case WW_OPNUM_ASSIGN_MUL
                Me.value_ *= Value
            Case WW_OPNUM_ASSIGN_DIV
                Me.value_ /= Value
            Case WW_OPNUM_ASSIGN_IDV
                Me.value_ \= Value
            Case WW_OPNUM_ASSIGN_POW
                Me.value_ ^= Value
            Case WW_OPNUM_ASSIGN_SHL
                Me.value_ <<= Value
            Case WW_OPNUM_ASSIGN_SHR
                Me.value_ >>= Value
            Case WW_OPNUM_ASSIGN_CAT
                Me.value_ &= Value

            Case Else
                Throw New System.InvalidOperationException("Unknown assign opnum.")

        End Select

    End Sub

#End Region

#Region " Global Methods "

    ''' <summary>
    ''' Interface route to the override above, so INetBox callers get the same text, including the
    ''' type name when Nothing is stored.
    ''' </summary>
    Public Function ToString2() As String Implements INetBox.ToString2
        Return Me.ToString()
    End Function

    ''' <summary>
    ''' On failure Ex receives a box of the innermost exception and the caught exception is then
    ''' thrown again, so the caller gets both; on success Ex stays as passed in. A value that is not
    ''' IDisposable fails in the cast and is reported the same way.
    ''' </summary>
    Public Sub Dispose(ByRef Ex As INetBox) Implements INetBox.Dispose

        Dim exception As System.Exception = Nothing
        ' Catch with an existing variable stores the caught exception there, which the check after
        ' the Try block reads.
        Try
            CType(Me.value_, System.IDisposable).Dispose()
        Catch exception
            Ex = New NetBox(exception, True)
        End Try
        'throw
        If (exception Is Nothing = False) Then
            Throw exception
        End If

    End Sub

#End Region

#Region " Reference Methods "

    ''' <summary>
    ''' Raw False gives the Visual Basic name, such as "Integer", Raw True the runtime full name,
    ''' such as "System.Int32"; Nothing gives the text "Nothing" either way.
    ''' </summary>
    Public Function GetTypeName(ByVal Raw As Boolean) As String Implements INetBox.GetTypeName
        '
        'Note that this function doesn't throw an exception on error,
        'and doesn't have a Box-out, as it is invoked by the debugger.
        '
        If (Me.value_ Is Nothing) Then
            Return "Nothing"
        ElseIf (Raw = False) Then
            Return TypeName(Me.value_)
        Else
            Return Me.value_.GetType().FullName
        End If

    End Function

#End Region

#Region " Array Methods "

    ''' <summary>
    ''' indexes go to Array.GetValue unchanged, one per dimension, so their count must match the
    ''' rank and each must lie within its dimension's bounds. On failure Ex gets a box of the
    ''' exception itself, not its innermost cause as in Dispose, and the exception is thrown again.
    ''' The element is returned raw, not boxed.
    ''' </summary>
    Public Function GetIndexed(ByVal indexes As Integer(), ByRef Ex As INetBox) As Object Implements INetBox.GetIndexed

        Dim exception As System.Exception = Nothing
        Dim rvalue As Object
        Try
            Dim values As System.Array = CType(Me.value_, System.Array)
            rvalue = values.GetValue(indexes)
        Catch exception
        End Try
        'throw
        If (exception Is Nothing = False) Then
            Ex = New NetBox(exception)
            Throw exception
        End If

        ' get the value
        Return rvalue

    End Function

    ''' <summary>
    ''' Writes value at the element given by indexes, with the same index rules and failure
    ''' reporting as GetIndexed. The array object itself changes, so every box holding the same
    ''' array, such as one made by Copy, sees the new element.
    ''' </summary>
    Public Sub SetIndexed(ByVal indexes As Integer(), ByRef Ex As INetBox, _
                          ByRef value As Object) Implements INetBox.SetIndexed
        ' ref needed for MarshalByRefObject

        Dim exception As System.Exception = Nothing
        Try
            Dim values As System.Array = CType(Me.value_, System.Array)
            values.SetValue(value, indexes)
        Catch exception
        End Try
        'throw
        If (exception Is Nothing = False) Then
            Ex = New NetBox(exception)
            Throw exception
        End If

    End Sub

#End Region

#Region " Collection Methods "

    ''' <summary>
    ''' Number of dimensions of the stored array; any other value fails in the cast.
    ''' </summary>
    Public Function GetRank() As Integer Implements INetBox.GetRank

        Dim values As System.Array = CType(Me.value_, System.Array)
        Return values.Rank

    End Function

    ''' <summary>
    ''' Returns a separate box holding the enumerator; EnumeratorReset, EnumeratorMoveNext and
    ''' EnumeratorCurrent must then be called on that returned box, not on the one holding the
    ''' collection.
    ''' </summary>
    Public Function GetEnumerator() As INetBox Implements INetBox.GetEnumerator

        Dim values As System.Collections.IEnumerable = CType(Me.value_, System.Collections.IEnumerable)
        Return New NetBox(values.GetEnumerator())

    End Function

    Public Sub EnumeratorReset() Implements INetBox.EnumeratorReset

        Dim values As System.Collections.IEnumerator = _
            CType(Me.value_, System.Collections.IEnumerator)
        ' Reset is left to the enumerator, and some enumerators throw NotSupportedException here.
        values.Reset()

    End Sub

    ''' <summary>
    ''' Must have returned True before EnumeratorCurrent is read; False means the end was passed.
    ''' </summary>
    Public Function EnumeratorMoveNext() As Boolean Implements INetBox.EnumeratorMoveNext

        Dim values As System.Collections.IEnumerator = _
            CType(Me.value_, System.Collections.IEnumerator)
        Return values.MoveNext()

    End Function

    Public Function EnumeratorCurrent() As INetBox Implements INetBox.EnumeratorCurrent

        Dim values As System.Collections.IEnumerator = _
            CType(Me.value_, System.Collections.IEnumerator)
        ' Each call makes a new box around the current element.
        Return New NetBox(values.Current)

    End Function

#End Region

#Region " Structural Methods "

    ''' <summary>
    ''' The new box gets the same object reference, not a clone: a later SetValue or ExecAssignOp on
    ''' either box replaces only its own value, while changes made inside a shared array or object
    ''' are seen through both.
    ''' </summary>
    Public Function Copy() As INetBox Implements INetBox.Copy

        Return New NetBox(value_)

    End Function

#End Region

#Region " Driver Methods "

    Public Sub ThrowException() Implements INetBox.ThrowException

        ' The stored value must be an Exception, such as one boxed into Ex by Dispose; anything
        ' else fails in the cast.
        Throw CType(Me.value_, System.Exception)

    End Sub

#End Region

#Region " Type Conversion "

    ''' <summary>
    ''' Nothing maps to TypeCode.Empty; otherwise the runtime type decides, so a boxed Integer gives
    ''' Int32 and a non-primitive object gives Object. GetValue relies on this to spot a stored
    ''' Char.
    ''' </summary>
    Public Function GetTypeCode() As System.TypeCode Implements System.IConvertible.GetTypeCode

        If (Me.value_ Is Nothing) Then
            Return TypeCode.Empty
        Else
            Return Type.GetTypeCode(Me.value_.GetType())
        End If

    End Function

    ''' <summary>
    ''' Each To method runs Convert.ChangeType with the target TypeCode and the caller's provider,
    ''' so the stored value must support IConvertible; the following cast only narrows the Object
    ''' result, which is already of the target type.
    ''' </summary>
    Public Function ToBoolean(ByVal provider As System.IFormatProvider) As Boolean Implements System.IConvertible.ToBoolean
        Return CBool(Convert.ChangeType(Me.value_, NetBox.BooleanTypeCode_, provider))
    End Function

    Public Function ToByte(ByVal provider As System.IFormatProvider) As Byte Implements System.IConvertible.ToByte
        Return CByte(Convert.ChangeType(Me.value_, NetBox.ByteTypeCode_, provider))
    End Function

    Public Function ToChar(ByVal provider As System.IFormatProvider) As Char Implements System.IConvertible.ToChar
        Return CChar(Convert.ChangeType(Me.value_, NetBox.CharTypeCode_, provider))
    End Function

    Public Function ToDateTime(ByVal provider As System.IFormatProvider) As Date Implements System.IConvertible.ToDateTime
        Return CDate(Convert.ChangeType(Me.value_, NetBox.DateTypeCode_, provider))
    End Function

    Public Function ToDecimal(ByVal provider As System.IFormatProvider) As Decimal Implements System.IConvertible.ToDecimal
        Return CDec(Convert.ChangeType(Me.value_, NetBox.DecimalTypeCode_, provider))
    End Function

    Public Function ToDouble(ByVal provider As System.IFormatProvider) As Double Implements System.IConvertible.ToDouble
        Return CDbl(Convert.ChangeType(Me.value_, NetBox.DoubleTypeCode_, provider))
    End Function

    Public Function ToInt16(ByVal provider As System.IFormatProvider) As Short Implements System.IConvertible.ToInt16
        Return CShort(Convert.ChangeType(Me.value_, NetBox.ShortTypeCode_, provider))
    End Function

    Public Function ToInt32(ByVal provider As System.IFormatProvider) As Integer Implements System.IConvertible.ToInt32
        Return CInt(Convert.ChangeType(Me.value_, NetBox.IntegerTypeCode_, provider))
    End Function

    Public Function ToInt64(ByVal provider As System.IFormatProvider) As Long Implements System.IConvertible.ToInt64
        Return CLng(Convert.ChangeType(Me.value_, NetBox.LongTypeCode_, provider))
    End Function

    Public Function ToSByte(ByVal provider As System.IFormatProvider) As SByte Implements System.IConvertible.ToSByte
        Return CSByte(Convert.ChangeType(Me.value_, NetBox.SByteTypeCode_, provider))
    End Function

    Public Function ToSingle(ByVal provider As System.IFormatProvider) As Single Implements System.IConvertible.ToSingle
        Return CSng(Convert.ChangeType(Me.value_, NetBox.SingleTypeCode_, provider))
    End Function

    Public Overloads Function ToString( _
                         ByVal provider As System.IFormatProvider) As String Implements System.IConvertible.ToString
        Return CStr(Convert.ChangeType(Me.value_, NetBox.StringTypeCode_, provider))
    End Function

    Public Function ToType( _
                         ByVal conversionType As System.Type, _
                         ByVal provider As System.IFormatProvider) As Object Implements System.IConvertible.ToType
        ' The one conversion that takes a Type rather than a cached TypeCode.
        Return Convert.ChangeType(Me.value_, conversionType, provider)
    End Function

    Public Function ToUInt16(ByVal provider As System.IFormatProvider) As UShort Implements System.IConvertible.ToUInt16
        Return CUShort(Convert.ChangeType(Me.value_, NetBox.UShortTypeCode_, provider))
    End Function

    Public Function ToUInt32(ByVal provider As System.IFormatProvider) As UInteger Implements System.IConvertible.ToUInt32
        Return CUInt(Convert.ChangeType(Me.value_, NetBox.UIntegerTypeCode_, provider))
    End Function

    Public Function ToUInt64(ByVal provider As System.IFormatProvider) As ULong Implements System.IConvertible.ToUInt64
        Return CULng(Convert.ChangeType(Me.value_, NetBox.ULongTypeCode_, provider))
    End Function

#End Region

#Region " TypeCodes "

    ''' <summary>
    ''' TypeCodes computed once for the class and shared by GetValue and the To methods;
    ''' IntegerTypeCode_, for example, holds TypeCode.Int32.
    ''' </summary>
    Private Shared BooleanTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Boolean))
    Private Shared ByteTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Byte))
    Private Shared SByteTypeCode_ As TypeCode = Type.GetTypeCode(GetType(SByte))
    Private Shared ShortTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Short))
    Private Shared UShortTypeCode_ As TypeCode = Type.GetTypeCode(GetType(UShort))
    Private Shared IntegerTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Integer))
    Private Shared UIntegerTypeCode_ As TypeCode = Type.GetTypeCode(GetType(UInteger))
    Private Shared LongTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Long))
    Private Shared ULongTypeCode_ As TypeCode = Type.GetTypeCode(GetType(ULong))
    Private Shared SingleTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Single))
    Private Shared DoubleTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Double))
    Private Shared DecimalTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Decimal))
    Private Shared DateTypeCode_ As TypeCode = Type.GetTypeCode(GetType(DateTime))
    Private Shared CharTypeCode_ As TypeCode = Type.GetTypeCode(GetType(Char))
    Private Shared StringTypeCode_ As TypeCode = Type.GetTypeCode(GetType(String))

#End Region

End Class
