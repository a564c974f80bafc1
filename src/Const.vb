''' <summary>
''' Defines shared numeric and string codes for operators, cast kinds, packed type descriptors and
''' member-category flags, plus two value types that pair reflection metadata with a native code
''' address. The operator numbers form three separate zero-based groups (monadic, dyadic, compound
''' assignment), each closed by a count constant. Type descriptors split an Integer into bit ranges
''' set by the shift and mask constants. _DelegateTarget and _EventTarget have no setters after
''' construction, and they compare, hash and print themselves from exactly two fields, so they can
''' act as keys in hashed collections.
''' </summary>
Friend Module _Constant
    ''' <summary>
    ''' Monadic numbers run from &amp;H0 to &amp;H37 with no gaps, so WW_OPNUM_MONADIC_COUNT
    ''' (&amp;H38, 56) equals how many there are and can bound a table indexed by them.
    ''' </summary>
    Friend Const WW_OPNUM_ABS As Integer = &H0
    Friend Const WW_OPNUM_ASC As Integer = &H1
    Friend Const WW_OPNUM_ASCW As Integer = &H2
    Friend Const WW_OPNUM_ATN As Integer = &H3
    Friend Const WW_OPNUM_CBOOL As Integer = &H4
    Friend Const WW_OPNUM_CBYTE As Integer = &H5
    Friend Const WW_OPNUM_CHR As Integer = &H6
    Friend Const WW_OPNUM_CHRW As Integer = &H7
    Friend Const WW_OPNUM_COS As Integer = &H8
    Friend Const WW_OPNUM_CSBYTE As Integer = &H9
    Friend Const WW_OPNUM_CSHORT As Integer = &HA
    Friend Const WW_OPNUM_CUSHORT As Integer = &HB
    Friend Const WW_OPNUM_CINT As Integer = &HC
    Friend Const WW_OPNUM_CUINT As Integer = &HD
    Friend Const WW_OPNUM_CLNG As Integer = &HE
    Friend Const WW_OPNUM_CULNG As Integer = &HF
    Friend Const WW_OPNUM_CSNG As Integer = &H10
    Friend Const WW_OPNUM_CDBL As Integer = &H11
    Friend Const WW_OPNUM_CDATE As Integer = &H12
    Friend Const WW_OPNUM_CDEC As Integer = &H13
    Friend Const WW_OPNUM_CCHAR As Integer = &H14
    Friend Const WW_OPNUM_CSTR As Integer = &H15
    Friend Const WW_OPNUM_EXP As Integer = &H16
    Friend Const WW_OPNUM_FIX As Integer = &H17
    Friend Const WW_OPNUM_HEX As Integer = &H18
    Friend Const WW_OPNUM_INT As Integer = &H19
    Friend Const WW_OPNUM_ISARRAY As Integer = &H1A
    Friend Const WW_OPNUM_ISDATE As Integer = &H1B
    Friend Const WW_OPNUM_ISDBNULL As Integer = &H1C
    Friend Const WW_OPNUM_ISERROR As Integer = &H1D
    Friend Const WW_OPNUM_ISNOTHING As Integer = &H1E
    Friend Const WW_OPNUM_ISNUMERIC As Integer = &H1F
    Friend Const WW_OPNUM_ISREFERENCE As Integer = &H20
    Friend Const WW_OPNUM_LCASE As Integer = &H21
    Friend Const WW_OPNUM_LEN As Integer = &H22
    Friend Const WW_OPNUM_LOG As Integer = &H23
    Friend Const WW_OPNUM_LTRIM As Integer = &H24
    Friend Const WW_OPNUM_NEG As Integer = &H25
    Friend Const WW_OPNUM_NOT As Integer = &H26
    Friend Const WW_OPNUM_OCT As Integer = &H27
    Friend Const WW_OPNUM_POS As Integer = &H28
    Friend Const WW_OPNUM_RTRIM As Integer = &H29
    Friend Const WW_OPNUM_SGN As Integer = &H2A
    Friend Const WW_OPNUM_SIN As Integer = &H2B
    Friend Const WW_OPNUM_SPACE As Integer = &H2C
    Friend Const WW_OPNUM_SQR As Integer = &H2D
    Friend Const WW_OPNUM_STR As Integer = &H2E
    Friend Const WW_OPNUM_STRREVERSE As Integer = &H2F
    Friend Const WW_OPNUM_SYSTEMTYPENAME As Integer = &H30
    Friend Const WW_OPNUM_TAN As Integer = &H31
    Friend Const WW_OPNUM_TRIM As Integer = &H32
    Friend Const WW_OPNUM_TYPENAME As Integer = &H33
    Friend Const WW_OPNUM_UCASE As Integer = &H34
    Friend Const WW_OPNUM_VAL As Integer = &H35
    Friend Const WW_OPNUM_VARTYPE As Integer = &H36
    Friend Const WW_OPNUM_VBTYPENAME As Integer = &H37
    Friend Const WW_OPNUM_MONADIC_COUNT As Integer = &H38

    ''' <summary>
    ''' Dyadic numbers restart at zero, so the group must be known from context: &amp;H5 is
    ''' WW_OPNUM_ADD here, WW_OPNUM_CBYTE among monadic numbers and WW_OPNUM_ASSIGN_POW among
    ''' assignment numbers. The 24 values &amp;H0 to &amp;H17 are contiguous, matching
    ''' WW_OPNUM_DYADIC_COUNT.
    ''' </summary>
    Friend Const WW_OPNUM_POW As Integer = &H0
    Friend Const WW_OPNUM_MUL As Integer = &H1
    Friend Const WW_OPNUM_DIV As Integer = &H2
    Friend Const WW_OPNUM_IDV As Integer = &H3
    Friend Const WW_OPNUM_MOD As Integer = &H4
    Friend Const WW_OPNUM_ADD As Integer = &H5
    Friend Const WW_OPNUM_SUB As Integer = &H6
    Friend Const WW_OPNUM_SHL As Integer = &H7
    Friend Const WW_OPNUM_SHR As Integer = &H8
    Friend Const WW_OPNUM_LT As Integer = &H9
    Friend Const WW_OPNUM_LE As Integer = &HA
    Friend Const WW_OPNUM_GT As Integer = &HB
    Friend Const WW_OPNUM_GE As Integer = &HC
    Friend Const WW_OPNUM_EQ As Integer = &HD
    Friend Const WW_OPNUM_NE As Integer = &HE
    Friend Const WW_OPNUM_AND As Integer = &HF
    Friend Const WW_OPNUM_ANDALSO As Integer = &H10
    Friend Const WW_OPNUM_OR As Integer = &H11
    Friend Const WW_OPNUM_ORELSE As Integer = &H12
    Friend Const WW_OPNUM_XOR As Integer = &H13
    Friend Const WW_OPNUM_CAT As Integer = &H14
    Friend Const WW_OPNUM_IS As Integer = &H15
    Friend Const WW_OPNUM_ISNOT As Integer = &H16
    Friend Const WW_OPNUM_LIKE As Integer = &H17
    Friend Const WW_OPNUM_DYADIC_COUNT As Integer = &H18

    ''' <summary>
    ''' This third zero-based group is ordered differently from the dyadic one (ADD is 0 here but 5
    ''' there, MUL is 2 here but 1 there), so no fixed offset maps one group onto the other. Its
    ''' nine values match WW_OPNUM_ASSIGN_COUNT.
    ''' </summary>
    Friend Const WW_OPNUM_ASSIGN_ADD As Integer = &H0
    Friend Const WW_OPNUM_ASSIGN_SUB As Integer = &H1
    Friend Const WW_OPNUM_ASSIGN_MUL As Integer = &H2
    Friend Const WW_OPNUM_ASSIGN_DIV As Integer = &H3
    Friend Const WW_OPNUM_ASSIGN_IDV As Integer = &H4
    Friend Const WW_OPNUM_ASSIGN_POW As Integer = &H5
    Friend Const WW_OPNUM_ASSIGN_SHL As Integer = &H6
    Friend Const WW_OPNUM_ASSIGN_SHR As Integer = &H7
    Friend Const WW_OPNUM_ASSIGN_CAT As Integer = &H8
    Friend Const WW_OPNUM_ASSIGN_COUNT As Integer = &H9

    Friend Const WW_CAST_CTYPE As Integer = &H0
    Friend Const WW_CAST_DIRECT As Integer = &H1
    Friend Const WW_CAST_TRY As Integer = &H2

    ' Types

    Friend Const WW_KINDSHIFT As Integer = 20
    ''' <summary>
    ''' A shift of 28 leaves bits 28 to 31 of a 32-bit Integer. As a signed field, these four bits
    ''' hold -8 through 7, exactly the span from WW_UNKDIM to WW_MAXDIM; -8 shifted left by 28 gives
    ''' &amp;H80000000, the sign bit.
    ''' </summary>
    Friend Const WW_DIMSHIFT As Integer = 28
    Friend Const WW_MAXDIM As Integer = 7
    Friend Const WW_UNKDIM As Integer = -8
    ''' <summary>
    ''' &amp;HFFFFFFF covers bits 0 to 27, everything below WW_DIMSHIFT, so masking with it clears
    ''' the dimension bits and keeps the kind and type bits.
    ''' </summary>
    Friend Const WW_VALUEDESC As Integer = &HFFFFFFF
    ''' <summary>
    ''' &amp;HFFFFF covers bits 0 to 19, everything below WW_KINDSHIFT; for example WW_INT32
    ''' (&amp;H100008) And WW_TYPEDESC is 8, while its bits from 20 up equal WW_NUM.
    ''' </summary>
    Friend Const WW_TYPEDESC As Integer = &HFFFFF

    ''' <summary>
    ''' Category values lie wholly at or above bit 20. WW_VARIANT (&amp;H1F00000) sets bits 20 to
    ''' 24, so it contains both WW_NUM (&amp;H100000) and WW_STR (&amp;H200000).
    ''' </summary>
    Friend Const WW_NUM As Integer = &H100000
    Friend Const WW_STR As Integer = &H200000
    Friend Const WW_VARIANT As Integer = &H1F00000

    Friend Const WW_ENUMTYPE As Integer = &H4100000
    Friend Const WW_FIXEDSTR As Integer = &H4200000
    Friend Const WW_RECDEFTYPE As Integer = &H4800000
    Friend Const WW_OBJECT As Integer = &H5F00000
    Friend Const WW_NETENUMTYPE As Integer = &H8100000
    Friend Const WW_NETRECTYPE As Integer = &H8800000
    Friend Const WW_NETOBJTYPE As Integer = &H9000000
    Friend Const WW_NETDELEGATETYPE As Integer = &HB000000
    Friend Const WW_BOX As Integer = &HBB00000

    ''' <summary>
    ''' Each constant here is WW_NUM plus a small low value, so its bits above 19 equal WW_NUM;
    ''' WW_BOOL has no low bits and holds the same value as WW_NUM itself.
    ''' </summary>
    Friend Const WW_BOOL As Integer = &H100000
    Friend Const WW_INT8 As Integer = &H100002
    Friend Const WW_UINT8 As Integer = &H100003
    Friend Const WW_INT16 As Integer = &H100004
    Friend Const WW_UINT16 As Integer = &H100005
    Friend Const WW_INT32 As Integer = &H100008
    Friend Const WW_UINT32 As Integer = &H100009
    Friend Const WW_INT64 As Integer = &H100010
    Friend Const WW_UINT64 As Integer = &H100011
    Friend Const WW_SNG As Integer = &H100020
    Friend Const WW_DBL As Integer = &H100040
    Friend Const WW_CUR As Integer = &H100080
    Friend Const WW_DAT As Integer = &H100100
    Friend Const WW_DEC As Integer = &H100200
    ''' <summary>
    ''' Not every scalar sits under WW_NUM: WW_CHAR is WW_FIXEDSTR plus 1, WW_NETTYPE and
    ''' WW_NETEXCEPTION are WW_NETOBJTYPE plus 1 and 2, and WW_NETTIMESPAN is WW_NETRECTYPE plus 3.
    ''' </summary>
    Friend Const WW_CHAR As Integer = &H4200001
    Friend Const WW_NETTYPE As Integer = &H9000001
    Friend Const WW_NETEXCEPTION As Integer = &H9000002
    Friend Const WW_NETTIMESPAN As Integer = &H8800003

    ' The following Ruleset codes wll always be whitespace delimited
    Friend Const MC_METHOD As String = " A"
    ''' <summary>
    ''' Each code is a space followed by a single capital letter, assigned in order from A through
    ''' P, so the letter alone tells the categories apart.
    ''' </summary>
    Friend Const MC_PROPERTY As String = " B"
    Friend Const MC_DEFAULTPROPERTY As String = " C"
    Friend Const MC_EVENT As String = " D"
    Friend Const MC_CONSTANT As String = " E"
    Friend Const MC_ENUM As String = " F"
    Friend Const MC_BUILTINTYPE As String = " G"
    ' VB Types all must start with capital letter.
    Friend Const MC_CLASS As String = " H"
    Friend Const MC_MODULE As String = " I"
    Friend Const MC_RECORD As String = " J"
    Friend Const MC_INTERFACE As String = " K"
    Friend Const MC_DELEGATE As String = " L"
    Friend Const MC_PREDECLAREDID As String = " M"
    Friend Const MC_LIBRARY As String = " N"

    Friend Const MC_NAMESPACE As String = " O"
    Friend Const MC_SPECIAL As String = " P"

    ''' <summary>
    ''' The modes in the low byte are plain numbers rather than single bits (MC_FLAG_MEMBERS, 3,
    ''' equals MC_FLAG_NAMESPACES Or MC_FLAG_TYPES). A mode must therefore be compared as a whole
    ''' value after masking with MC_FLAG_MODEMASK, since testing one bit would confuse modes.
    ''' </summary>
    Friend Const MC_FLAG_MODEMASK As Integer = &HFF
    Friend Const MC_FLAG_NONE As Integer = &H0
    Friend Const MC_FLAG_NAMESPACES As Integer = &H1
    Friend Const MC_FLAG_TYPES As Integer = &H2
    Friend Const MC_FLAG_MEMBERS As Integer = &H3
    Friend Const MC_FLAG_MEMBER As Integer = &H4
    Friend Const MC_FLAG_TYPENAME As Integer = &H5
    Friend Const MC_FLAG_SIGNATURES As Integer = &H6
    Friend Const MC_FLAG_ASSEMBLIES As Integer = &H7

    ''' <summary>
    ''' Option bits start at &amp;H100, above the mode byte, so they can be combined with any mode
    ''' without changing it. MC_FLAG_CREATEABLE and MC_FLAG_STATIC share &amp;H100, so a combined
    ''' value cannot tell them apart.
    ''' </summary>
    Friend Const MC_FLAG_CREATEABLE As Integer = &H100
    Friend Const MC_FLAG_STATIC As Integer = &H100
    Friend Const MC_FLAG_EVENTS As Integer = &H200
    Friend Const MC_FLAG_PROTOTYPE As Integer = &H400
    Friend Const MC_FLAG_CONTEXTUAL As Integer = &H800
    Friend Const MC_FLAG_QUALIFIEDNAME As Integer = &H1000
    Friend Const MC_FLAG_COMPLETENAME As Integer = &H2000

End Module

#Region "_DelegateTarget structure"

''' <summary>
''' HandlerType is kept for callers but plays no part in equality, hashing or ToString; only the
''' looked-up Invoke method and the address identify a target.
''' </summary>
Friend Structure _DelegateTarget

    Private m_HandlerType As System.Type  'Stores the method type.
    Private m_MethodInfo As System.Reflection.MethodInfo 'Stores the Invoke method.
    Private m_ComDelegate As IntPtr 'Stores the Passed ActiveX Code address.

    Public Sub New(ByVal HandlerType As System.Type, ByVal ComDelegate As IntPtr)
        m_HandlerType = HandlerType
        ' GetHashCode, Equals and ToString all dereference m_MethodInfo, so HandlerType needs a
        ' public method named Invoke. GetMethod returns Nothing when there is none and throws when
        ' the name is overloaded.
        m_MethodInfo = HandlerType.GetMethod("Invoke")
        m_ComDelegate = ComDelegate
    End Sub

    Public ReadOnly Property ComDelegate() As IntPtr
        Get
            Return m_ComDelegate
        End Get
    End Property

    Public ReadOnly Property HandlerType() As System.Type
        Get
            Return m_HandlerType
        End Get
    End Property

    Public ReadOnly Property MethodInfo() As System.Reflection.MethodInfo
        Get
            Return m_MethodInfo
        End Get
    End Property

    Public Overrides Function GetHashCode() As Integer
        ' Hashing the same two fields that Equals compares keeps the two consistent: equal targets
        ' always produce equal hashes.
        Return m_MethodInfo.GetHashCode Xor m_ComDelegate.GetHashCode
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' The TypeOf test yields False for Nothing or any other type, so the CType cast that
        ' follows cannot fail.
        Return ((TypeOf obj Is _DelegateTarget) AndAlso Me.Equals(CType(obj, _DelegateTarget)))
    End Function

    Public Overloads Function Equals(ByVal d As _DelegateTarget) As Boolean
        If Not m_MethodInfo.Equals(d.MethodInfo) Then Return False
        ' IntPtr.Equals compares address values, so two targets built separately from the same
        ' type and address count as equal.
        If Not m_ComDelegate.Equals(d.ComDelegate) Then Return False
        Return True
    End Function

    Public Overrides Function ToString() As String
        ' The address is printed in hex after the method signature; for example, an address of
        ' 4096 appends " (0x1000)". Converting with ToInt64 keeps the full width of a 64-bit
        ' address.
        Return m_MethodInfo.ToString & " (0x" & Hex(m_ComDelegate.ToInt64) & ")"
    End Function

End Structure
#End Region

#Region "_EventTarget structure"

''' <summary>
''' Has the same shape as _DelegateTarget, but the EventInfo is stored exactly as passed, with no
''' lookup. GetHashCode, Equals and ToString dereference it, so they need it to be non-Nothing.
''' </summary>
Friend Structure _EventTarget
    Private m_EventInfo As System.Reflection.EventInfo
    Private m_ComDelegate As IntPtr

    Public Sub New(ByVal ei As System.Reflection.EventInfo, ByVal ComDelegate As System.IntPtr)
        m_EventInfo = ei
        m_ComDelegate = ComDelegate
    End Sub

    Public ReadOnly Property ComDelegate() As System.IntPtr
        Get
            Return m_ComDelegate
        End Get
    End Property

    Public ReadOnly Property EventInfo() As System.Reflection.EventInfo
        Get
            Return m_EventInfo
        End Get
    End Property

    Public Overrides Function GetHashCode() As Integer
        Return m_EventInfo.GetHashCode Xor m_ComDelegate.GetHashCode
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return ((TypeOf obj Is _EventTarget) AndAlso Me.Equals(CType(obj, _EventTarget)))
    End Function

    Public Overloads Function Equals(ByVal d As _EventTarget) As Boolean
        If Not m_EventInfo.Equals(d.EventInfo) Then Return False
        If Not m_ComDelegate.Equals(d.ComDelegate) Then Return False
        Return True
    End Function

    Public Overrides Function ToString() As String
        ' Uses the same format as _DelegateTarget.ToString, with the event's description in place
        ' of the Invoke signature.
        Return m_EventInfo.ToString & " (0x" & Hex(m_ComDelegate.ToInt64) & ")"
    End Function
End Structure
#End Region
