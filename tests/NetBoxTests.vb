Imports Xunit

''' <summary>
''' Each test goes through Host's shared NetUtil and its Box helper.
''' </summary>
Public Class NetBoxTests

    <Fact> Public Sub ValueGoesInAndOutWithACharAsString()
        Assert.Equal(5, Box(5).GetValue())
        ' A Char comes out of GetValue as the String "A".
        Assert.Equal(CObj("A"), Box("A"c).GetValue())
        Assert.Equal("A", Box("A"c).ToString2())
    End Sub

    <Fact> Public Sub ValueQueries()
        ' A fresh box holds Nothing; a boxed 0 does not.
        Assert.True(Util.CreateBox().IsNothing())
        Assert.False(Box(0).IsNothing())
        Assert.True(Box(New Integer() {1}).IsArray())
        Assert.False(Box("a").IsArray())
        Assert.True(Box(New Object).IsReference())
        Assert.False(Box(1).IsReference())
        ' Missing.Value counts as missing and an Exception value as an error.
        Assert.True(Box(System.Reflection.Missing.Value).IsMissing())
        Assert.True(Box(New Exception()).IsError())
        Assert.False(Box(1).IsComObject())
    End Sub

    <Fact> Public Sub ArrayBoundsAndRank()
        ' Lengths 3 and 5 with lower bounds 1 and 0: dimension 0 runs 1 to 3, dimension 1 runs 0
        ' to 4.
        Dim b As INetBox = Box(Array.CreateInstance(GetType(Integer), {3, 5}, {1, 0}))
        Assert.Equal(2, b.GetRank())
        Assert.Equal(1, b.GetLbound(0))
        Assert.Equal(3, b.GetUbound(0))
        Assert.Equal(4, b.GetUbound(1))
    End Sub

    <Fact> Public Sub IndexedGetAndSetWithExBoxOnABadIndex()
        ' A 2 by 2 array, indices 0 to 1 in each dimension, so 2 and 5 are out of range.
        Dim b As INetBox = Box(New String(1, 1) {})
        Dim ex As INetBox = Nothing
        b.SetIndexed({1, 0}, ex, CObj("x"))
        Assert.Equal(CObj("x"), b.GetIndexed({1, 0}, ex))
        Assert.Null(ex)
        ' A bad index both throws and leaves the exception in ex; ex is reset before the next
        ' check.
        Assert.Throws(Of IndexOutOfRangeException)(Function() b.GetIndexed({2, 0}, ex))
        Assert.IsType(Of IndexOutOfRangeException)(ex.GetValue())
        ex = Nothing
        Assert.Throws(Of IndexOutOfRangeException)(Sub() b.SetIndexed({0, 5}, ex, CObj("y")))
        Assert.IsType(Of IndexOutOfRangeException)(ex.GetValue())
    End Sub

    <Fact> Public Sub MonadicOperators()
        ' Operators are chosen by number, as the trailing comments name them; 56 is refused with
        ' InvalidOperationException.
        Assert.Equal(3, Box(-3).ExecMonadicOp(0).GetValue()) ' abs
        Assert.Equal(CObj("ABC"), Box("abc").ExecMonadicOp(52).GetValue()) ' ucase
        Assert.Equal(-1, Box(-2.5).ExecMonadicOp(42).GetValue()) ' sgn
        Assert.Throws(Of InvalidOperationException)(Function() Box(1).ExecMonadicOp(56))
    End Sub

    <Fact> Public Sub DyadicOperatorsWithIsAgainstEqualsAndLike()
        Assert.Equal(5, Box(2).ExecDyadicOp(5, Box(3)).GetValue()) ' add
        Assert.Equal(CObj("a1"), Box("a").ExecDyadicOp(20, Box(1)).GetValue()) ' concat
        Dim five As INetBox = Box(5)
        ' Two boxes of 5 are equal by = (13) but not the same by Is (21), while a box and its Copy
        ' share one object and are.
        Assert.True(CBool(five.ExecDyadicOp(13, Box(5)).GetValue())) ' =
        Assert.False(CBool(five.ExecDyadicOp(21, Box(5)).GetValue())) ' Is
        Dim o As INetBox = Box(New Object)
        Assert.True(CBool(o.ExecDyadicOp(21, o.Copy()).GetValue()))
        Assert.True(CBool(Box("abc").ExecDyadicOp(23, Box("a*")).GetValue())) ' Like
        Assert.Throws(Of InvalidOperationException)(Function() five.ExecDyadicOp(24, five))
        Dim empty As INetBox = Util.CreateBox()
        ' Two empty boxes are Equal with equal hash codes; an empty box is not equal to a boxed 5.
        Assert.True(empty.Equals(Util.CreateBox()))
        Assert.Equal(empty.GetHashCode(), Util.CreateBox().GetHashCode())
        Assert.False(empty.Equals(five))
    End Sub

    <Fact> Public Sub BooleanOperators()
        ' ExecBooleanOp returns a Boolean itself; 5, which is add for ExecDyadicOp, is refused
        ' here.
        Assert.True(Box(1).ExecBooleanOp(9, Box(2))) ' <
        ' Two separate boxed 5s are not the same object, so IsNot holds.
        Assert.True(Box(5).ExecBooleanOp(22, Box(5))) ' IsNot
        Assert.False(Box("abc").ExecBooleanOp(23, Box("b*"))) ' Like
        Assert.Throws(Of InvalidOperationException)(Function() Box(1).ExecBooleanOp(5, Box(2)))
    End Sub

    <Fact> Public Sub AssignmentOperatorsLeaveACopyAlone()
        Dim b As INetBox = Box(2)
        Dim copy As INetBox = b.Copy()
        ' Assignment operators change b in place: 2 += 3 gives 5, then &= "!" gives "5!", while
        ' the earlier Copy keeps 2.
        b.ExecAssignOp(0, Box(3)) ' +=
        b.ExecAssignOp(8, Box("!")) ' &=
        Assert.Equal(CObj("5!"), b.GetValue())
        Assert.Equal(2, copy.GetValue())
        Assert.Throws(Of InvalidOperationException)(Sub() b.ExecAssignOp(9, Box(1)))
    End Sub

    <Fact> Public Sub Enumeration()
        ' Over {1, 2}: two MoveNext calls succeed, the third fails, and Reset starts again at 1.
        Dim e As INetBox = Box(New Integer() {1, 2}).GetEnumerator()
        Assert.True(e.EnumeratorMoveNext())
        Assert.Equal(1, e.EnumeratorCurrent().GetValue())
        Assert.True(e.EnumeratorMoveNext())
        Assert.False(e.EnumeratorMoveNext())
        e.EnumeratorReset()
        Assert.True(e.EnumeratorMoveNext())
        Assert.Equal(1, e.EnumeratorCurrent().GetValue())
    End Sub

    <Fact> Public Sub CopySharesTheReference()
        Dim b As INetBox = Box(New System.Text.StringBuilder("a"))
        Dim copy As INetBox = b.Copy()
        ' Appending through the original shows in the copy, so Copy shares the object instead of
        ' cloning it.
        CType(b.GetValue(), System.Text.StringBuilder).Append("b")
        Assert.Equal("ab", copy.ToString2())
    End Sub

    <Fact> Public Sub DisposeAndItsExBox()
        Dim ex As INetBox = Nothing
        Dim stream As New IO.MemoryStream()
        ' Dispose closes the stream and leaves ex Nothing; a boxed 5 has nothing to dispose, and
        ' the InvalidCastException is both thrown and put in ex.
        Box(stream).Dispose(ex)
        Assert.Null(ex)
        Assert.False(stream.CanRead)
        Assert.Throws(Of InvalidCastException)(Sub() Box(5).Dispose(ex))
        Assert.IsType(Of InvalidCastException)(ex.GetValue())
    End Sub

    <Fact> Public Sub ThrowExceptionThrowsTheValue()
        Assert.Throws(Of ArgumentException)(Sub() Box(New ArgumentException("x")).ThrowException())
        Assert.Throws(Of InvalidCastException)(Sub() Box("not one").ThrowException())
    End Sub

    <Fact> Public Sub TypeNames()
        ' False gives the Basic name, True the full .NET name; an empty box gives "Nothing".
        Assert.Equal("Integer", Box(5).GetTypeName(False))
        Assert.Equal("System.Int32", Box(5).GetTypeName(True))
        Assert.Equal("Nothing", Util.CreateBox().GetTypeName(True))
    End Sub

    <Fact> Public Sub IConvertibleConversions()
        ' The box converts its contents: "12" to 12, 12.0 and 12L; an empty box gives Nothing as a
        ' string and refuses ToBoolean.
        Dim b As IConvertible = CType(Box("12"), IConvertible)
        Assert.Equal(TypeCode.String, b.GetTypeCode())
        Assert.Equal(12, b.ToInt32(Nothing))
        Assert.Equal(12.0, b.ToDouble(Nothing))
        Assert.Equal(12L, CLng(b.ToType(GetType(Long), Nothing)))
        Dim empty As IConvertible = CType(Util.CreateBox(), IConvertible)
        Assert.Null(empty.ToString(Nothing))
        Assert.Throws(Of InvalidCastException)(Function() empty.ToBoolean(Nothing))
    End Sub

End Class
