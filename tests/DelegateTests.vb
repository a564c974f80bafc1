Imports Xunit

''' <summary>
''' Two arguments and a Long result, so a call shows both what reaches the callback and how its
''' answer comes back.
''' </summary>
Public Delegate Function Joiner(ByVal Text As String, ByVal Count As Integer) As Long

Public Class Ticker
    Public Event Tick(ByVal n As Integer)
    Public Sub Raise(ByVal n As Integer)
        RaiseEvent Tick(n)
    End Sub
End Class

Public Class DelegateTests

    ''' <summary>
    ''' The host's part: notes each call and answers with the number of arguments.
    ''' </summary>
    Private Class Callback
        Implements ICOMCallback
        ''' <summary>
        ''' One entry per call, in order: the host address, a colon, then the argument values.
        ''' </summary>
        Public ReadOnly Calls As New List(Of String)
        Public Function Invoke(ByVal ComDelegate As IntPtr, ByRef Args() As INetBox) As INetBox Implements ICOMCallback.Invoke
            Calls.Add(ComDelegate.ToInt32() & ":" & String.Join(",", Args.Select(Function(a) a.GetValue())))
            ' Answers with the argument count, so a Joiner call returns 2.
            Return Box(Args.Length)
        End Function
    End Class

    <Fact> Public Sub DelegateReachesTheCallbackAndReturnsItsResult()
        Dim cb As New Callback
        Util.AttachCallback(cb)
        Dim Table As INetBox = Nothing
        ' The delegate type's code and host address 9 give a Joiner that routes to cb.
        Dim f As Joiner = CType(Util.ManageNetDelegates(Table, Resolve("FendaLin.Basic.Tests.Joiner").VT, New IntPtr(9)).GetValue(), Joiner)
        Assert.Equal(2L, f("a", 1))
        Assert.Equal({"9:a,1"}, cb.Calls)
        Util.Cleanup()
        ' After Cleanup the delegate object remains but calling it throws.
        Assert.Throws(Of NullReferenceException)(Function() f("b", 2))
    End Sub

    <Fact> Public Sub SamePairGivesSameDelegateUntilReleased()
        Dim Table As INetBox = Nothing
        Dim vt As Integer = Resolve("FendaLin.Basic.Tests.Joiner").VT
        Dim d As Object = Util.ManageNetDelegates(Table, vt, New IntPtr(9)).GetValue()
        ' Same type and address give the same delegate; address 10 gives a new one, and after
        ' ReleaseNetDelegates address 9 does too.
        Assert.Same(d, Util.ManageNetDelegates(Table, vt, New IntPtr(9)).GetValue())
        Assert.NotSame(d, Util.ManageNetDelegates(Table, vt, New IntPtr(10)).GetValue())
        Util.ReleaseNetDelegates(Table)
        Assert.NotSame(d, Util.ManageNetDelegates(Table, vt, New IntPtr(9)).GetValue())
    End Sub

    <Fact> Public Sub EventHandlerAddedAndRemoved()
        Dim cb As New Callback
        Util.AttachCallback(cb)
        Dim t As New Ticker
        Dim Table As INetBox = Nothing
        ' The event is named "tick" here and "Tick" below, yet the removal holds: only the raise
        ' of 3 is recorded.
        Util.AddRemoveHandler(Box(t), "Tick", Util.ManageNetDelegates2(Table, Box(t), "tick", New IntPtr(5)), True)
        t.Raise(3)
        Util.AddRemoveHandler(Box(t), "Tick", Util.ManageNetDelegates2(Table, Box(t), "Tick", New IntPtr(5)), False)
        t.Raise(4)
        Assert.Equal({"5:3"}, cb.Calls)
    End Sub

End Class
