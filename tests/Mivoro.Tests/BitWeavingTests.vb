''' <summary>
''' Tests of ternary rewriting that compare decisions against first-match semantics. End-to-end runs
''' of the BitSwapCluster command go through a Harness that writes classifier files, runs the tool
''' and reads back stats and pattern files. Unit tests cover partitioning by bit swaps, the
''' one-dimensional solver, clustering and the online bit weaver. The private helpers build rule
''' lists from alternating pattern/decision arguments and enumerate every point of a small width to
''' check that two lists decide alike.
''' </summary>
Public Class BitWeavingTests
    <Fact>
    Public Sub BitSwapClusterWritesATernaryClassifierThatDecidesLikeItsInput()
        Dim H As New Harness
        H.Write("acl.txt", "sip,dport", "0:15,0:15", "1:6,3:12,1", "0:3,0:15,2", "8:15,4:4,1")
        H.Write("empty.txt", "sip", "0:15")
        ' Each classifier gets its own output, though the smaller one comes first.
        H.Run("BitSwapCluster", "file=@/empty.txt", "directory=@", "output=true", "results=@/out", "stats=@/s.csv", "tolorance=3")
        Dim Row = H.Stats.Single(Function(R) R("Classifier").EndsWith("acl.txt"))
        ' The first rule expands into 4 prefixes for 1:6 times 4 for 3:12, which is 16 pairs; the
        ' other two rules give one pair each, for a total of 18.
        Assert.Equal({"18", "1", "16"}, {Row("Rules.Expanded"), Row("PartialFirewalls"), Row("Rules.RR.SwappedAndClustered.RR")})
        Dim Input = H.Load("acl.txt"), Patterns = H.LoadTernary("out/acl.bitweaving.txt")
        Assert.Equal(16, Patterns.Count)
        For Each Packet In Harness.Packets(Input.Bounds)
            ' The written patterns must give the same decision as the interval rules for each
            ' packet the harness yields from the bounds.
            Assert.Equal(Harness.Decide(Input, Packet), Harness.DecideTernary(Patterns, Packet))
        Next
        Assert.All(H.Stats.Where(Function(R) R("Classifier").EndsWith("empty.txt")), Sub(R) Assert.Equal("0", R("Rules.SwappedAndClustered")))
        ' Every row recovered: nothing is computed, so nothing is written.
        H.Run("BitSwapCluster", "file=@/acl.txt", "output=true", "results=@/out", "stats=@/r.csv", "recover=@/s.csv")
        ' The file left by the first run must be unchanged after the recovered run.
        Assert.Equal(Patterns, H.LoadTernary("out/acl.bitweaving.txt"))
    End Sub

    Private Shared Function Rules(Of T)(ParamArray Items() As Object) As List(Of KeyValuePair(Of TCAM256, T))
        ' Items are read in pairs as pattern then decision, so an odd trailing item is dropped by
        ' the integer division.
        Return Enumerable.Range(0, Items.Length \ 2).Select(Function(I) New KeyValuePair(Of TCAM256, T)(New TCAM256(CStr(Items(2 * I))), CType(Items(2 * I + 1), T))).ToList
    End Function

    Private Shared Function Patterns(Of T)(List As List(Of KeyValuePair(Of TCAM256, T))) As String()
        Return List.Select(Function(R) R.Key.ToString).ToArray
    End Function

    ''' <summary>
    ''' The first matching rule's decision at every point of the width, Missing where none matches.
    ''' </summary>
    Private Shared Function Decisions(Of T)(List As List(Of KeyValuePair(Of TCAM256, T)), Width As Integer, Missing As T) As T()
        ' Each V from 0 to 2^Width−1 becomes a Width-bit string with the high bit first; for
        ' example, V=5 at width 4 gives "0101". A rule matches when each of its first Width
        ' characters is '*' or equals that bit, and any characters past Width are ignored.
        Return Enumerable.Range(0, 1 << Width).Select(Function(V) Convert.ToString(V, 2).PadLeft(Width, "0"c)).Select(Function(Bits) List.Where(Function(R) Enumerable.Range(0, Width).All(Function(I) R.Key.ToString(I) = "*"c OrElse R.Key.ToString(I) = Bits(I))).Select(Function(R) R.Value).DefaultIfEmpty(Missing).First).ToArray
    End Function

    <Fact>
    Public Sub PartitionsEndWhereStarSetsStopFormingAChainAndSwapsRevert()
        ' Star bits {2,3} and {1,3} need different orders; {3} fits the second.
        Dim Input = Rules(Of Integer)("01**", 1, "1*0*", 2, "110*", 3)
        Dim Width As Short
        Dim Parts = TernaryClustering(Of Integer).FindBitSwapPermutation(Input, Width, 0)
        Assert.Equal(4S, Width)
        ' "01**" is left alone, while "1*0*" and "110*" share the order 0,2,1,3, which gives
        ' "10**" and "101*".
        Assert.Equal({1, 2}, Parts.Select(Function(P) P.Key.Count))
        Assert.Equal({"10**", "101*"}, Patterns(TernaryClustering(Of Integer).BitSwap(Parts(1).Key, Parts(1).Value)))
        For Each Part In Parts
            Dim Swapped = TernaryClustering(Of Integer).BitSwap(Part.Key, Part.Value)
            ' After swapping, each pattern has all of its fixed bits before all of its stars,
            ' which is prefix form.
            Assert.All(Patterns(Swapped), Sub(P) Assert.Matches("^[01]*\**$", P))
            Assert.Equal(Patterns(Part.Key), Patterns(TernaryClustering(Of Integer).BitRevert(Swapped, Part.Value)))
        Next
        ' With tolerance 1, "1*0*" may keep its star bit 1 before its fixed bit 2.
        Dim Whole = TernaryClustering(Of Integer).FindBitSwapPermutation(Input, Width, 1).Single
        Assert.Equal(Patterns(Input), Patterns(Whole.Key))
        ' With tolerance 1, at most one star may come before the last fixed bit.
        Assert.All(Patterns(TernaryClustering(Of Integer).BitSwap(Input, Whole.Value)), Sub(P) Assert.Matches("^[01]*\*?[01]*\**$", P))
    End Sub

    <Fact>
    Public Sub SolverKeepsTheFallThroughColorInTheLastRuleOnly()
        ' 1x0x falls through (color 2); "1*1*" stands for the prefixes 101 and 111.
        Dim Input = Rules(Of Integer)("00**", 0, "0***", 1, "1*1*", 0, "****", 2)
        Dim Line As New Ternary_Projected_Line
        Input.ForEach(Sub(R) Line.Add(R))
        Line.Cost(2) = 536870912
        Dim Only = Universe1D.Solver.MinimumRules(Line, New LeftPrefixEntry("", 4UI)).Single
        ' The input decides 00xx→0, 01xx→1, 1x1x→0 and 1x0x→2, and the solver covers this in five
        ' rules.
        Assert.Equal(5, Only.Count)
        Assert.DoesNotContain(2, Only.Take(4).Select(Function(R) R.Color))
        Assert.Equal(Decisions(Input, 4, -1), Decisions(Rules(Of Integer)(Only.SelectMany(Function(R) {R.Entry.ToString, CObj(R.Color)}).ToArray), 4, -1))

        ' [0,6] -> 0 and 7 -> 1: color 1, being highest, may only end a list, until a color above it
        ' that nothing reaches takes that part.
        Line = New Ternary_Projected_Line
        Line.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256("111"), 1))
        Line.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256("***"), 0))
        ' 0** covers 0–3, 10* covers 4–5 and 110 covers 6, which leaves 7 for the final ***.
        Assert.Equal({"0**", "10*", "110", "***"}, Universe1D.Solver.MinimumRules(Line, New LeftPrefixEntry("", 3UI)).Single.Select(Function(R) R.Entry.ToString))
        Line.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256("***"), 2))
        ' Several candidate lists come back here, and the shortest one is taken.
        Dim Best = Universe1D.Solver.MinimumRules(Line, New LeftPrefixEntry("", 3UI)).OrderBy(Function(C) C.Count).First
        Assert.Equal({"111:1", "***:0"}, Best.Select(Function(R) R.Entry.ToString & ":" & R.Color))
    End Sub

    <Fact>
    Public Sub ClusteringJoinsEqualDecisionsOnlyWherePacketsKeepTheirDecision()
        Dim Check = Function(Input As List(Of KeyValuePair(Of TCAM256, Integer))) As String()
                        Dim Output = TernaryClustering(Of Integer).Cluster(Input, Comparer(Of Integer).Default)
                        Assert.Equal(Decisions(Input, 3, -1), Decisions(Output, 3, -1))
                        Return Output.Select(Function(R) R.Key.ToString & ":" & R.Value).ToArray
                    End Function
        ' 000 and 001 never overlap 01*, so they join into 00* behind it.
        Assert.Equal({"01*:2", "00*:1"}, Check(Rules(Of Integer)("000", 1, "01*", 2, "001", 1)))
        ' "*00" overlaps only the earlier one, so the join stays in the earlier one's place.
        Assert.Equal({"00*:1", "*00:2"}, Check(Rules(Of Integer)("000", 1, "*00", 2, "001", 1)))
        ' A join placed before 0** would give 001 decision 1, and a join placed after it would
        ' give 000 decision 2, so the rules stay apart.
        Assert.Equal({"000:1", "0**:2", "001:1"}, Check(Rules(Of Integer)("000", 1, "0**", 2, "001", 1)))
    End Sub

    <Fact>
    Public Sub BitWeaverDecidesLikeItsInputAndLeavesUnmatchedPacketsUnmatched()
        Dim Input = Rules(Of String)("0000", "x", "0001", "x", "001*", "x", "01**", "y", "*1*1", "z")
        Dim Woven = New OnlineBitWeaver(Of String)(Input).Rules
        ' The three x rules together cover 00**, which leaves 00**, 01** and *1*1.
        Assert.Equal(3, Woven.Count)
        Assert.Equal(Decisions(Input, 4, "none"), Decisions(Woven, 4, "none"))
    End Sub
End Class
