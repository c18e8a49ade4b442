Imports PacketClassification.Lists.Commons
Imports Rule = ClassifierLoader.Commons.Rule

Public Class RedundancyTests
    Private Shared Function Key(ParamArray Bounds() As ULong) As List(Of IInterval)
        Dim Result As New List(Of IInterval)
        For I As Integer = 0 To Bounds.Length - 1 Step 2
            Result.Add(New Interval(Bounds(I), Bounds(I + 1)))
        Next
        Return Result
    End Function

    Private Shared Function Rules(ParamArray Entries()() As ULong) As List(Of KeyValuePair(Of List(Of IInterval), Rule))
        Return Entries.Select(Function(E) New KeyValuePair(Of List(Of IInterval), Rule)(Key(E.Take(E.Length - 1).ToArray), New Rule(CLng(E.Last), 0UL))).ToList
    End Function

    <Fact>
    Public Sub RRDropsShadowedAndDownwardRedundantRules()
        Dim H As New Harness
        ' Rule 2 lies inside rule 1; rule 1's packets get 1 from rule 5 too; rule 6 is never reached.
        H.Write("acl.txt", "sip,dport", "0:15,0:7", "0:7,2:5,1", "0:3,3:4,2", "0:15,0:1,2", "8:15,0:7,0", "0:7,0:7,1", "0:15,0:7,0")
        Dim Printed As String = H.Run("RR", "file=@/acl.txt", "results=@/out", "stats=@/s.csv", "verify=true")
        Assert.DoesNotContain("RR is broken.", Printed)
        Dim Row = H.Stats.Single
        Assert.Equal({"6", "3", "acl.txt"}, {Row("Rules.Original"), Row("Rules.RR"), Path.GetFileName(Row("Classifier").ToString)})
        Dim Result = H.Load("out/acl.txt")
        Assert.Equal({2L, 0L, 1L}, Result.Rules.Select(Function(R) R.Value.Color))
        Harness.AssertSame(H.Load("acl.txt"), Result)
    End Sub

    <Fact>
    Public Sub DiagramDecidesFirstMatchAndCompressesToSharedNodes()
        ' Field 1 is tested first; no rule decides field 1's values 10 to 12.
        Dim Bounds = Key(0, 9, 0, 12)
        Dim Given = Rules({0, 4, 0, 9, 1}, {2, 9, 5, 9, 2}, {0, 9, 0, 4, 1})
        Dim Diagram As New SingleMatchFDD(Of Rule)(Bounds, New List(Of Integer) From {1, 0}, New SingleMatch(Of Rule).Comp(Of Rule.SingleMatchComp))
        For Each R In Given
            Diagram.Update(R.Key, R.Value)
        Next
        Dim Check = Sub()
                        Dim Boxes = Diagram(Bounds)
                        For Each Packet In Harness.Packets(Bounds)
                            Dim Found = Boxes.Where(Function(B) Enumerable.Range(0, 2).All(Function(F) B.Key(F).Min <= Packet(F) AndAlso Packet(F) <= B.Key(F).Max)).Select(Function(B) B.Value.Value.Color).ToList
                            Assert.Equal(If(Packet(1) > 9, New List(Of Long), New List(Of Long) From {Harness.Decide(New Classifier With {.mRules = Given}, Packet)}), Found)
                        Next
                    End Sub
        Check()
        Dim Inside = Diagram(Key(6, 20, 8, 12)).Single
        Assert.Equal({6UL, 8UL, 9UL, 9UL}, {Inside.Key(0).Min, Inside.Key(1).Min, Inside.Key(0).Max, Inside.Key(1).Max})
        Assert.Equal(2L, Inside.Value.Value.Color)
        Diagram.Compress()
        Check()
        ' Root; field 0 under dport 0-4 (one edge: both parts lead to the same leaf) and under
        ' 5-9; the undecided leaf; the leaves of decisions 1 and 2.
        Assert.Equal({3UL, 1UL, 2UL, 0UL, 0UL, 0UL}, Diagram.NodeInfo(100))
    End Sub

    <Fact>
    Public Sub RemoveDropsRulesNoPacketNeedsAndKeepsTheRest()
        Dim RR As New Algorithms.RedundacyRemoval(Of Rule)(New Rule.SingleMatchComp)
        ' Rule 1 lies inside rule 0 and rule 3 inside rule 2: no packet reaches them. Once rule 3
        ' is gone, rule 4 decides rule 2's packets alike. Rule 0 differs from rule 5.
        Dim Given = Rules({0, 3, 2}, {1, 2, 1}, {4, 6, 1}, {4, 6, 3}, {4, 9, 1}, {0, 10, 3})
        Dim Kept = RR.Remove(Given, False, Nothing, False, False)
        Assert.Equal({Given(0), Given(4), Given(5)}, Kept)
        Assert.Equal(Kept, RR.Remove(Given, False, Nothing, True, False))
        Assert.Equal(Kept, RR.UpDownRemove(Given, False, New List(Of Integer) From {0}))
        Assert.Equal(Kept, RR.Remove(Kept, False, Nothing, False, False))
        ' A later rule that decides only part of rule 0's packets alike keeps it.
        Dim Overlap = Rules({0, 5, 1}, {3, 9, 1}, {0, 12, 2})
        Assert.Equal(Overlap, RR.Remove(Overlap, False, Nothing, False, False))
    End Sub

    <Fact>
    Public Sub SemanticsTellsEqualFromDifferentClassifiers()
        Dim Given = Rules({0, 3, 2, 5, 1}, {0, 9, 0, 9, 0})
        Dim Changed = Rules({0, 3, 2, 5, 1}, {0, 9, 0, 9, 0})
        Changed(0).Value.Color = 2
        ' Other rules, the same decisions.
        Dim Same = Rules({0, 3, 0, 1, 0}, {0, 3, 2, 5, 1}, {0, 9, 0, 9, 0})
        Dim Perm As New List(Of Integer) From {1, 0}
        Assert.False(MIVORO.MIVORO.Verify.Semantics(Given, Same, Perm, Key(0, 9, 0, 9)))
        Assert.True(MIVORO.MIVORO.Verify.Semantics(Given, Changed, Perm, Key(0, 9, 0, 9)))
    End Sub

    <Fact>
    Public Sub MeanLookupPositionCountsOnlyMatchedPackets()
        ' Rule 1 decides 0-3, rule 2 4-7, rule 3 10-11; 8 and 9 match nothing:
        ' (4 * 1 + 4 * 2 + 2 * 3) / 10.
        Dim RR As New Algorithms.RedundacyRemoval(Of Rule)(New Rule.SingleMatchComp)
        Assert.Equal(1.8, RR.Average_Uniform_Lookup_Time(Rules({0, 3, 0}, {2, 7, 1}, {10, 11, 2})), 9)
    End Sub

    <Fact>
    Public Sub TernaryRemovalWorksBitByBit()
        Dim RR As New Algorithms.RedundacyRemoval(Of Long)(EqualityComparer(Of Long).Default)
        ' "00**" reaches only 000* and "****" decides those alike; the last "0*1*" is shadowed.
        Dim Patterns = {"0*1*", "01**", "00**", "0*1*", "****"}
        Dim Decisions = {1L, 2L, 1L, 2L, 1L}
        Dim Given = Patterns.Select(Function(P, I) New KeyValuePair(Of TCAM256, Long)(New TCAM256(P), Decisions(I))).ToList
        Assert.Equal({Given(0), Given(1), Given(4)}, RR.Remove256(Given, 2, 2, False, New List(Of Integer) From {1, 0}))
        Dim Fields = Patterns.Select(Function(P, I) New KeyValuePair(Of List(Of TCAM64), Long)(New List(Of TCAM64) From {New TCAM64(P.Substring(0, 2)), New TCAM64(P.Substring(2))}, Decisions(I))).ToList
        Assert.Equal({Fields(0), Fields(1), Fields(4)}, RR.Remove64(Fields, False, Nothing))
    End Sub
End Class
