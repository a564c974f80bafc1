Imports Xunit

Public Class NetUtilTests

    ''' <summary>
    ''' Version must match the string exactly, while CompatibilityCheck accepts a different third
    ''' part ("1.0.7"), rejects a different second part ("1.1"), and returns False rather than
    ''' throwing for a non-numeric string.
    ''' </summary>
    <Fact> Public Sub VersionAndCompatibilityCheck()
        Assert.Equal("1.0.0.0", Util.Version)
        Assert.True(Util.CompatibilityCheck("1.0.7"))
        Assert.False(Util.CompatibilityCheck("1.1"))
        Assert.False(Util.CompatibilityCheck("one"))
    End Sub

    <Fact> Public Sub CreateCOMExceptionAndRaiseError()
        Dim ex As INetBox = Util.CreateCOMException(&H800A000D, "Script", "Type mismatch", "help.chm", 7)
        ' The box from CreateCOMException only holds the error; RaiseError throws it, and the help
        ' file and context number are joined with "#" into HelpLink.
        Dim e As Runtime.InteropServices.COMException = Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() Util.RaiseError(ex))
        Assert.Equal(&H800A000D, e.ErrorCode)
        Assert.Equal("Script", e.Source)
        Assert.Equal("Type mismatch", e.Message)
        Assert.Equal("help.chm#7", e.HelpLink)
    End Sub

    <Fact> Public Sub BoxFormat()
        ' "#,##0.00" groups thousands and pads to two decimals, so 1234.5 becomes "1,234.50" under
        ' a culture with comma grouping and a period decimal.
        Assert.Equal("1,234.50", Util.BoxFormat(Box(1234.5), "#,##0.00"))
    End Sub

    <Fact> Public Sub GACListsByNameIgnoringCase()
        ' GAC returns one assembly per CRLF-separated line, filtered by a case-insensitive name
        ' prefix and sorted ignoring case; an empty filter lists everything, System included.
        Dim Lines As String() = Split(Util.GAC("system.xml"), vbCrLf)
        Assert.Contains(Lines, Function(l) l.StartsWith("System.Xml, Version=4.0.0.0"))
        Assert.All(Lines, Sub(l) Assert.StartsWith("system.xml", l, StringComparison.OrdinalIgnoreCase))
        Assert.Equal(Lines.OrderBy(Function(l) l, StringComparer.OrdinalIgnoreCase), Lines)
        Assert.Contains(Split(Util.GAC(""), vbCrLf), Function(l) l.StartsWith("System, Version="))
    End Sub

    <Fact> Public Sub AssemblyNamesAndLoading()
        Dim Location As String = GetType(NetUtilTests).Assembly.Location
        Assert.Equal(GetType(NetUtilTests).Assembly.FullName, Util.GetAssemblyName(Location))
        Assert.Same(GetType(NetUtilTests).Assembly, Util.LoadAssemblyFile(Location))
        Assert.Same(GetType(Object).Assembly, Util.LoadAssembly("mscorlib"))
        ' Loading an already loaded assembly returns the same Assembly object, and an unknown name
        ' surfaces as FileNotFoundException.
        Assert.Throws(Of IO.FileNotFoundException)(Function() Util.LoadAssembly("No.Such.Assembly"))
    End Sub

    <Fact> Public Sub ReferenceMatchAndBetter()
        Const Full As String = "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        ' ReferenceBetter is True only for the same assembly name with a higher version than the
        ' second reference; a different name gives False whatever the version.
        Assert.True(Util.ReferenceMatch("System", Full))
        Assert.False(Util.ReferenceMatch("mscorlib", Full))
        Assert.True(Util.ReferenceBetter(Full, "System, Version=2.0.0.0"))
        Assert.False(Util.ReferenceBetter("System, Version=2.0.0.0", Full))
        Assert.False(Util.ReferenceBetter("mscorlib, Version=9.0.0.0", Full))
    End Sub

End Class
