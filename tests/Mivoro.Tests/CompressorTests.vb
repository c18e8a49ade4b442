Imports PacketClassification.Lists.Commons
Imports Rule = ClassifierLoader.Commons.Rule
Imports FieldRule = PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule).FieldRule

Public Class CompressorTests
    ''' <summary>
    ''' No rule decides a in 10 to 15 with b outside 7, nor a in 0 to 1 or b outside 3 to 6.
    ''' </summary>
    Private Shared ReadOnly Incomplete() As String = {"a,b", "0:15,0:15", "2:5,3:6,1", "4:9,0:15,2", "0:15,7:7,1"}

    Private Shared Function Diagram(Item As Classifier) As SingleMatchFDD(Of Rule)
        Dim Result As New SingleMatchFDD(Of Rule)(Item.Bounds, New List(Of Integer) From {0, 1}, New SingleMatch(Of Rule).Comp(Of Rule.SingleMatchComp))
        For Each R In Item.Rules
            Result.Update(R.Key, R.Value)
        Next
        Result.Compress()
        Return Result
    End Function

    Private Shared Function AsClassifier(Rules As List(Of KeyValuePair(Of List(Of IInterval), Object)), Bounds As List(Of IInterval)) As Classifier
        Return New Classifier With {.mBounds = Bounds, .mRules = Rules.Select(Function(R) New KeyValuePair(Of List(Of IInterval), Rule)(R.Key, CType(R.Value, SingleMatch(Of Rule)).Value)).ToList}
    End Function

    ''' <summary>
    ''' Pieces two values wide from 0 on, of the colors given.
    ''' </summary>
    Private Shared Function Pieces(ParamArray Colors() As Integer) As List(Of FieldRule)
        Return Enumerable.Range(0, Colors.Length).Select(Function(I) New FieldRule With {.Min = CULng(2 * I), .Max = CULng(2 * I + 1), .Color = Colors(I)}).ToList
    End Function

    Private Shared Function IsPrefix(Range As IInterval) As Boolean
        Return Algorithms.Range_To_LeftPrefixes_32(CUInt(Range.Min), CUInt(Range.Max)).Count = 1
    End Function

    <Fact>
    Public Sub FCMergesPortPiecesOfOneDecisionInEveryOrder()
        Dim H As New Harness
        H.Write("acl.txt", "sip,dport", "0:15,0:15", "0:7,0:3,1", "0:7,4:9,1", "0:7,10:15,1", "0:15,0:15,0")
        H.Run("FC", "file=@/acl.txt", "output=true", "results=@/out", "stats=@/s.csv", "permutation=all")
        Assert.Equal({"01:4:2", "10:4:2"}, H.Stats.Select(Function(Row) Row("Permutation") & ":" & Row("Rules.Original") & ":" & Row("Rules.Compressor")))
        Dim Result = H.Load("out/acl.txt")
        Assert.Equal(2, Result.Rules.Count)
        Harness.AssertSame(H.Load("acl.txt"), Result)
    End Sub

    <Fact>
    Public Sub ACLGivesEachFileItsRowAndGivesUpPastTheCutoff()
        Dim H As New Harness
        H.Write("acl.txt", "sip,dport", "0:15,0:15", "0:7,0:3,1", "0:7,4:9,1", "0:7,10:15,1", "0:15,0:15,0")
        H.Write("part.txt", Incomplete)
        H.Run("ACL", "directory=@", "output=true", "results=@/out", "stats=@/s.csv")
        Assert.Equal({"acl.txt:4:2", "part.txt:3:6"}, H.Stats.Select(Function(Row) Path.GetFileName(Row("Classifier").ToString) & ":" & Row("Rules.Original") & ":" & Row("Rules.Compressor")).OrderBy(Function(S) S))
        For Each Name In {"acl.txt", "part.txt"}
            Harness.AssertSame(H.Load(Name), H.Load("out/" & Name))
        Next
        ' The compressor needs 6 rules: a cutoff of 2 times 3 rules lets it finish, 1 times not,
        ' and the row then counts the redundancy-removed list plus one.
        H.Run("ACL", "file=@/part.txt", "stats=@/s.csv", "cutoff=2")
        Assert.Equal("6", H.Stats.Single()("Rules.Compressor"))
        H.Run("ACL", "file=@/part.txt", "stats=@/s.csv", "cutoff=1")
        Assert.Equal("4", H.Stats.Single()("Rules.Compressor"))
    End Sub

    <Fact>
    Public Sub RazorWritesPrefixRulesNoMoreThanTheDirectExpansion()
        Dim H As New Harness
        H.Write("acl.txt", "sip,dport", "0:15,0:15", "1:6,3:12,1", "0:3,0:15,2", "8:15,4:4,1", "0:15,0:15,0")
        Dim Printed As String = H.Run("Razor", "file=@/acl.txt", "output=true", "results=@/out", "stats=@/s.csv", "permutation=all", "verify=true")
        Assert.DoesNotContain("Razor is broken.", Printed)
        Assert.Equal(2, H.Stats.Count)
        Assert.All(H.Stats, Sub(Row) Assert.InRange(CInt(Row("Rules.Razor.RR")), 1, CInt(Row("Rules.DirectExpansion"))))
        Dim Result = H.Load("out/acl.razor.txt")
        Assert.All(Result.Rules, Sub(R) Assert.True(R.Key.All(AddressOf IsPrefix)))
        Harness.AssertSame(H.Load("acl.txt"), Result)
    End Sub

    <Fact>
    Public Sub TRazorMergesPatternsRazorCannot()
        Dim H As New Harness
        ' 1 and 5 differ in one bit: one ternary pattern holds both, no prefix does.
        H.Write("acl.txt", "a", "0:7", "1:1,1", "5:5,1", "0:7,0")
        H.Run("Razor", "file=@/acl.txt", "stats=@/s.csv")
        Assert.Equal("3", H.Stats.Single()("Rules.Razor"))
        H.Run("TRazor", "file=@/acl.txt", "output=true", "results=@/out", "stats=@/s.csv")
        Assert.Equal({"2", "2"}, {H.Stats.Single()("Rules.TRazor"), H.Stats.Single()("Rules.TRazor.RR")})
        Dim Patterns = H.LoadTernary("out/acl.trazor.txt")
        Assert.Equal(New String("0"c, 29) & "*01", Patterns(0).Key)
        Dim Input = H.Load("acl.txt")
        For Each Packet In Harness.Packets(Input.Bounds)
            Assert.Equal(Harness.Decide(Input, Packet), Harness.DecideTernary(Patterns, Packet))
        Next
        ' Every row recovered: nothing is computed, so nothing is written.
        H.Run("TRazor", "file=@/acl.txt", "output=true", "results=@/out", "stats=@/r.csv", "recover=@/s.csv")
        Assert.Equal(Patterns, H.LoadTernary("out/acl.trazor.txt"))
    End Sub

    <Fact>
    Public Sub RangeMinimumWeighsEachChildByItsListAndFencesUndecidedPieces()
        Dim FirstMatch = Function(List As List(Of FieldRule), Value As Integer) List.First(Function(R) R.Min <= CULng(Value) AndAlso CULng(Value) <= R.Max).Color
        ' A B A B A with A weighing 1 and B 5: A under all and B twice costs 11, three rules as
        ' well; A under all, B over the middle three and A on top costs 7.
        Dim Rules = SingleMatchFDD(Of Rule).RangeMinimum(Pieces(0, 1, 0, 1, 0), New List(Of Integer) From {1, 5}, New List(Of Boolean) From {False, False})
        Assert.Equal(7, Rules.Sum(Function(R) If(R.Color = 0, 1, 5)))
        Assert.Equal(Enumerable.Range(0, 10).Select(Function(V) V \ 2 Mod 2), Enumerable.Range(0, 10).Select(Function(V) FirstMatch(Rules, V)))
        ' A B A where B leaves packets undecided: no A rule may cross B, so A needs two.
        Rules = SingleMatchFDD(Of Rule).RangeMinimum(Pieces(0, 1, 0), New List(Of Integer) From {1, 1}, New List(Of Boolean) From {False, True})
        Assert.Equal({"0-1:0", "2-3:1", "4-5:0"}, Rules.Select(Function(R) R.Min & "-" & R.Max & ":" & R.Color).OrderBy(Function(S) S))
    End Sub

    <Fact>
    Public Sub EveryCompressorDecidesLikeAnIncompleteInput()
        Dim H As New Harness
        H.Write("part.txt", Incomplete)
        Dim Input = H.Load("part.txt")
        Dim Tables = {Diagram(Input).Compressor(1), Diagram(Input).ACLCompressor({True, False}, 100), Diagram(Input).Razor(1000, False), Diagram(Input).Razor(1000, True)}
        For Each Table In Tables
            Harness.AssertSame(Input, AsClassifier(Table.Rules, Input.Bounds))
        Next
        Assert.All(Tables(2).Rules, Sub(R) Assert.True(R.Key.All(AddressOf IsPrefix)))
        Dim Ternary = Diagram(Input).TernaryRazor
        Assert.InRange(Ternary.Rules.Count, 1, Tables(2).Rules.Count)
        Dim Patterns = Ternary.Rules.Select(Function(R) New KeyValuePair(Of String, Long)(String.Concat(R.Key), CType(R.Value, SingleMatch(Of Rule)).Value.Color)).ToList
        For Each Packet In Harness.Packets(Input.Bounds)
            Assert.Equal(Harness.Decide(Input, Packet), Harness.DecideTernary(Patterns, Packet))
        Next
        Assert.Null(Diagram(Input).Razor(Tables(2).Rules.Count - 1, False))
    End Sub

    <Fact>
    Public Sub PrefixMinimumWeighsChildrenAndComposesTheirListsInOrder()
        Dim Universe As String = New String("0"c, 29) & "***"
        ' 0-1 and 4-5 are A (weight 1), 2-3 and 6-7 B (weight 5): two A rules over B is cheapest.
        Dim Rules = SingleMatchFDD(Of Rule).PrefixMinimum(Pieces(0, 1, 0, 1), New List(Of Integer) From {1, 5}, New List(Of Boolean) From {False, False}, Universe)
        Assert.Equal({0, 0, 1}, Rules.Select(Function(R) R.Color))
        Assert.Equal(Universe, Rules.Last.Pattern)
        ' a in 0 to 6 leads to a node of two rules, a = 7 to a leaf: 7 -> leaf, then everything
        ' -> the node's two rules in their order, not three prefixes for 0 to 6.
        Dim Input As New Classifier With {.mBounds = New List(Of IInterval) From {New Interval(0, 7), New Interval(0, 7)}, .mRules = New List(Of KeyValuePair(Of List(Of IInterval), Rule))}
        For Each R In {({7, 7, 0, 7, 2}), ({0, 6, 0, 3, 1}), ({0, 6, 4, 7, 3})}
            Input.mRules.Add(New KeyValuePair(Of List(Of IInterval), Rule)(New List(Of IInterval) From {New Interval(CULng(R(0)), CULng(R(1))), New Interval(CULng(R(2)), CULng(R(3)))}, New Rule(R(4), 0)))
        Next
        Dim Result = AsClassifier(Diagram(Input).Razor(100, False).Rules, Input.Bounds)
        Assert.Equal({"7-7:2", "0-7:" & Result.Rules(1).Value.Color, "0-7:" & (4 - Result.Rules(1).Value.Color)}, Result.Rules.Select(Function(R) R.Key(0).Min & "-" & R.Key(0).Max & ":" & R.Value.Color))
        Assert.Equal({4UL, 7UL}, {Result.Rules(1).Key(1).Max - Result.Rules(1).Key(1).Min + 1UL, Result.Rules(2).Key(1).Max})
        Harness.AssertSame(Input, Result)
    End Sub
End Class
