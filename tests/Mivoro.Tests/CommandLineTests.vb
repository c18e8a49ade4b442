''' <summary>
''' Tests of the command-line front end driven through the Harness. They check the help listing and
''' the refusal of unknown commands, direct expansion output with stats and recovery, loading of
''' permuted columns, prefix covers of ranges, and the permutation modes the tool derives from a
''' loaded classifier.
''' </summary>
Public Class CommandLineTests
    ''' <summary>
    ''' The lines are the format header with its permutation, the field names, the field bounds, and
    ''' two rules that each end with a decision.
    ''' </summary>
    Private Shared ReadOnly Acl() As String = {
        "! VELDATIX Standard Classifier format version 2 Permutation : 0;1;2",
        "sip,dport,proto",
        "0:4294967295,0:65535,0:255",
        "0:255,80:80,6:6,1",
        "0:4294967295,0:65535,0:255,0"}

    <Fact>
    Public Sub HelpListsEveryCommandAndUnknownNamesAreRefused()
        Dim H As New Harness
        Dim Listing As String = H.Run()
        Assert.Contains("Systematic Classifiers Application", Listing)
        For Each Name In {"FC :", "RR :", "TRazor :", "Razor :", "BitSwapCluster :", "ACL :", "DE :"}
            Assert.Contains(Name, Listing)
        Next
        Assert.Equal(Listing, H.Run("help"))
        Assert.Contains("mivoro FC file=temp.txt", H.Run("help", "FC"))
        Assert.Contains("mivoro FC file=temp.txt", H.Run("FC"))
        ' Line endings are normalized to CRLF before the comparison.
        Assert.Equal("Command not recognized" & vbCrLf, H.Run("NOPE").Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
        Assert.Contains("No Input", H.Run("DE", "stats=@/s.csv"))
    End Sub

    <Fact>
    Public Sub DirectExpansionWritesThePrefixPatternsInRuleOrder()
        Dim H As New Harness
        H.Write("acl.txt", "sip,dport", "0:255,0:65535", "0:255,1:2,7", "0:4294967295,0:65535,3")
        H.Write("b.txt", "sip", "0:255", "0:255,9")
        ' Each classifier of a folder gets its own output, however small another's is.
        H.Run("DE", "file=@/b.txt", "directory=@", "output=true", "results=@/out", "stats=@/s.csv")
        Assert.Equal("9", H.LoadTernary("out/b.de.txt").Single.Value.ToString)
        Dim Row = H.Stats.Single(Function(R) R("Classifier").EndsWith("acl.txt"))
        Assert.Equal("2", Row("Rules.original"))
        Assert.Equal("3", Row("Rules.expanded"))
        Dim Patterns = H.LoadTernary("out/acl.de.txt")
        ' Each field takes 32 characters, so sip 0:255 is 24 zeros followed by 8 stars.
        Dim Low As String = New String("0"c, 24) & New String("*"c, 8)
        ' dport 1:2 yields the prefixes for 1 and for 2, and dport 0:65535 yields 16 zeros
        ' followed by 16 stars.
        Assert.Equal({Low & New String("0"c, 31) & "1", Low & New String("0"c, 30) & "10", New String("*"c, 32) & New String("0"c, 16) & New String("*"c, 16)}, Patterns.Select(Function(P) P.Key))
        Assert.Equal({7L, 7L, 3L}, Patterns.Select(Function(P) P.Value))
        ' Every row recovered: nothing is computed, so nothing is written.
        H.Run("DE", "file=@/acl.txt", "output=true", "results=@/out", "stats=@/r.csv", "recover=@/s.csv")
        Assert.Equal(Patterns, H.LoadTernary("out/acl.de.txt"))
    End Sub

    <Fact>
    Public Sub LoaderPutsPermutedColumnsBackIntoTheirFields()
        Dim H As New Harness
        H.Write("p.txt", "! VELDATIX Standard Classifier format version 2 Permutation : 2;0;1", "a,b,c", "0:9,0:99,0:999", "", "5:5,1:1,30:30,4")
        Dim Item = H.Load("p.txt")
        Assert.Equal(H.Folder & Path.DirectorySeparatorChar & "p.txt", Item.Name)
        Assert.Equal({"a", "b", "c"}, Item.mFieldNames)
        Assert.Equal({9UL, 99UL, 999UL}, Item.Bounds.Select(Function(B) B.Max))
        ' The rule's column values come back third column first, while the names and bounds keep
        ' the file's order.
        Assert.Equal({30UL, 5UL, 1UL}, Item.Rules.Single.Key.Select(Function(K) K.Min))
        Assert.Equal(4L, Item.Rules.Single.Value.Color_Number)
    End Sub

    <Fact>
    Public Sub PrefixCoversAreTheFewestAlignedBlocks()
        Dim Cover = Function(Min As UInteger, Max As UInteger) Algorithms.Range_To_LeftPrefixes_32(Min, Max).Select(Function(P) P.ToString.TrimEnd("*"c)).ToArray
        Assert.Equal({New String("0"c, 31) & "1", New String("0"c, 30) & "1", New String("0"c, 29) & "10", New String("0"c, 29) & "110"}, Cover(1, 6))
        ' The whole 32-bit range is a single all-star prefix, which trims to the empty string.
        Assert.Equal({""}, Cover(0, UInteger.MaxValue))
        Assert.Equal({New String("1"c, 32)}, Cover(UInteger.MaxValue, UInteger.MaxValue))
        ' Each interval needs two prefixes, and their cross product gives 2×2=4.
        Assert.Equal(4, Algorithms.Prefix_Expand(New List(Of IInterval) From {New Interval(1, 2), New Interval(0, 2)}).Count)
    End Sub

    <Fact>
    Public Sub PermutationModes()
        Dim H As New Harness
        H.Write("c.txt", Acl)
        Dim Item = H.Load("c.txt")
        Dim Orders = Function(Mode As String) MIVORO.MIVORO.Get_Permutations(New Dictionary(Of String, String) From {{"permutation", Mode}}, Item).Select(Function(P) String.Concat(P)).ToArray
        ' Three fields give 3! orders.
        Assert.Equal(6, Orders("all").Length)
        Assert.Equal({"012", "021"}, Orders("0**"))
        Assert.Equal({"210"}, Orders("210"))
        ' Each field's rules cut it into ranges: proto into 3, dport into 3, sip into 2.
        Assert.Equal("0", Orders("any").Single.Substring(0, 1))
        Assert.Equal(3, Orders("any").Single.Length)
    End Sub
End Class
