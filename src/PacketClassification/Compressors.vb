Imports PacketClassification.Components
Imports PacketClassification.Experimental

Namespace PacketClassification.Lists.Commons
    Partial Public Class SingleMatchFDD(Of T)
        ''' <summary>
        ''' Firewall Compressor: each node's field gets the fewest weighted range rules. SubTableDepth
        ''' changes nothing here.
        ''' </summary>
        Public Function Compressor(SubTableDepth As Integer) As ITable
            Dim Rules = New Composition(Of IInterval)(Me, Function(Field) False, AddressOf ToInterval, False, Integer.MaxValue, Nothing).Rules(Root)
            Return New Table(Rules)
        End Function

        ''' <summary>
        ''' Prefix rules on the fields flagged True, ranges on the others; Nothing once a node's list
        ''' passes Cutoff rules.
        ''' </summary>
        Public Function ACLCompressor(Prefix() As Boolean, Cutoff As Integer) As ITable
            Dim Rules = New Composition(Of IInterval)(Me, Function(Field) Prefix(Field), AddressOf ToInterval, False, Cutoff, Nothing).Rules(Root)
            If Rules Is Nothing Then Return Nothing
            Return New Table(Rules)
        End Function

        ''' <summary>
        ''' TCAM Razor: prefix rules only; Nothing once a node's list passes Limit rules.
        ''' </summary>
        Public Function Razor(Limit As Integer, IncrementalRR As Boolean) As ITable
            Dim Reduce As Func(Of List(Of KeyValuePair(Of List(Of IInterval), Object)), List(Of KeyValuePair(Of List(Of IInterval), Object))) = Nothing
            If IncrementalRR Then Reduce = AddressOf RemoveRedundant
            Dim Rules = New Composition(Of IInterval)(Me, Function(Field) True, AddressOf ToInterval, False, Limit, Reduce).Rules(Root)
            If Rules Is Nothing Then Return Nothing
            Return New Table(Rules)
        End Function

        ''' <summary>
        ''' Ternary Razor: Razor's prefix rules, bit merged a field at a time before composing.
        ''' </summary>
        Public Function TernaryRazor() As ITTable
            Dim Rules = New Composition(Of TCAM64)(Me, Function(Field) True, Function(R) New TCAM64(R.Pattern), True, Integer.MaxValue, Nothing).Rules(Root)
            Return New TTable(Rules)
        End Function

        Private Shared Function ToInterval(Rule As FieldRule) As IInterval
            Return New Interval(Rule.Min, Rule.Max)
        End Function

        Private Function RemoveRedundant(Rules As List(Of KeyValuePair(Of List(Of IInterval), Object))) As List(Of KeyValuePair(Of List(Of IInterval), Object))
            Dim Typed = Rules.Select(Function(R) New KeyValuePair(Of List(Of IInterval), SingleMatch(Of T))(R.Key, CType(R.Value, SingleMatch(Of T)))).ToList
            Dim Kept = New Algorithms.RedundacyRemoval(Of SingleMatch(Of T))(Comparer).Remove(Typed, False, Permutation, False, False)
            Return Kept.Select(Function(R) New KeyValuePair(Of List(Of IInterval), Object)(R.Key, R.Value)).ToList
        End Function

        ''' <summary>
        ''' One rule on one field: the range Min to Max, or for prefix fields the ternary Pattern
        ''' too, leading to the node's child number Color.
        ''' </summary>
        Friend Class FieldRule
            Public Min, Max As ULong
            Public Pattern As String
            Public Color As Integer

            Public Shared Function FromPattern(Pattern As String, Color As Integer) As FieldRule
                Return New FieldRule With {.Pattern = Pattern, .Color = Color,
                    .Min = Convert.ToUInt64(Pattern.Replace("*"c, "0"c), 2), .Max = Convert.ToUInt64(Pattern.Replace("*"c, "1"c), 2)}
            End Function
        End Class

        ''' <summary>
        ''' Builds each node's first-match list bottom-up, once per node since nodes are shared. A
        ''' node's rules cover the fields from its depth on; the fields above stay whole.
        ''' </summary>
        Private Class Composition(Of K)
            Private Owner As SingleMatchFDD(Of T)
            Private Prefix As Func(Of Integer, Boolean)
            Private MakeKey As Func(Of FieldRule, K)
            Private Merge As Boolean
            Private Limit As Integer
            Private Reduce As Func(Of List(Of KeyValuePair(Of List(Of K), Object)), List(Of KeyValuePair(Of List(Of K), Object)))
            Private Lists As New Dictionary(Of Node, List(Of KeyValuePair(Of List(Of K), Object)))
            Private Complete As New Dictionary(Of Node, Boolean)

            Public Sub New(Owner As SingleMatchFDD(Of T), Prefix As Func(Of Integer, Boolean), MakeKey As Func(Of FieldRule, K), Merge As Boolean, Limit As Integer, Reduce As Func(Of List(Of KeyValuePair(Of List(Of K), Object)), List(Of KeyValuePair(Of List(Of K), Object))))
                Me.Owner = Owner
                Me.Prefix = Prefix
                Me.MakeKey = MakeKey
                Me.Merge = Merge
                Me.Limit = Limit
                Me.Reduce = Reduce
            End Sub

            ''' <summary>
            ''' A field's bounds, or for a prefix field the smallest prefix holding them: packets
            ''' outside the bounds never come, so the prefix may take them.
            ''' </summary>
            Private Function Whole(Field As Integer) As FieldRule
                Dim Bounds As IInterval = Owner.Bounds(Field)
                If Not Prefix(Field) Then Return New FieldRule With {.Min = Bounds.Min, .Max = Bounds.Max}
                Dim Low As String = Convert.ToString(CLng(Bounds.Min), 2).PadLeft(32, "0"c)
                Dim High As String = Convert.ToString(CLng(Bounds.Max), 2).PadLeft(32, "0"c)
                Dim Length As Integer = 0
                While Length < 32 AndAlso Low(Length) = High(Length)
                    Length += 1
                End While
                Return FieldRule.FromPattern(Low.Substring(0, Length).PadRight(32, "*"c), 0)
            End Function

            ''' <summary>
            ''' True when the node's subtree decides every packet it receives.
            ''' </summary>
            Private Function Decides(Item As Node) As Boolean
                Dim Result As Boolean
                If Complete.TryGetValue(Item, Result) Then Return Result
                If Item.Edges.Count = 0 Then
                    Result = Item.Decision IsNot Nothing
                Else
                    Result = Item.Edges.All(Function(E) Decides(E.Child))
                End If
                Complete.Add(Item, Result)
                Return Result
            End Function

            ''' <summary>
            ''' The node's first-match list, deciding every packet as the node does; Nothing when
            ''' some node's list passes Limit.
            ''' </summary>
            Public Function Rules(Item As Node) As List(Of KeyValuePair(Of List(Of K), Object))
                Dim Result As List(Of KeyValuePair(Of List(Of K), Object)) = Nothing
                If Lists.TryGetValue(Item, Result) Then Return Result
                Result = New List(Of KeyValuePair(Of List(Of K), Object))
                If Item.Edges.Count = 0 Then
                    If Item.Decision IsNot Nothing Then
                        Dim Key As New List(Of K)
                        For Field As Integer = 0 To Owner.Bounds.Count - 1
                            Key.Add(MakeKey(Whole(Field)))
                        Next
                        Result.Add(New KeyValuePair(Of List(Of K), Object)(Key, Item.Decision))
                    End If
                Else
                    Result = Composed(Item)
                End If
                If Result IsNot Nothing AndAlso Result.Count > Limit Then Result = Nothing
                Lists.Add(Item, Result)
                Return Result
            End Function

            Private Function Composed(Item As Node) As List(Of KeyValuePair(Of List(Of K), Object))
                Dim Field As Integer = Owner.Permutation(Item.Depth)
                Dim Children As New List(Of Node)
                Dim Pieces As New List(Of FieldRule)
                For Each E As Edge In Item.Edges
                    If Not Children.Contains(E.Child) Then Children.Add(E.Child)
                    For Each Range As IInterval In E.Intervals
                        Pieces.Add(New FieldRule With {.Min = Range.Min, .Max = Range.Max, .Color = Children.IndexOf(E.Child)})
                    Next
                Next
                Pieces.Sort(Function(A, B) A.Min.CompareTo(B.Min))
                Dim Blocks As New List(Of List(Of KeyValuePair(Of List(Of K), Object)))
                For Each Child As Node In Children
                    Blocks.Add(Rules(Child))
                    If Blocks.Last Is Nothing Then Return Nothing
                Next
                Dim Weights As List(Of Integer) = Blocks.Select(Function(B) B.Count).ToList

                ' A packet a child's block leaves undecided would fall through to a later block,
                ' so the pieces of such a child get rules that no rule of another child touches.
                Dim Open As List(Of Boolean) = Children.Select(Function(C) Not Decides(C)).ToList
                Dim Solution As List(Of FieldRule)
                If Prefix(Field) Then
                    Dim Universe As FieldRule = Whole(Field)
                    Pieces(0).Min = Universe.Min
                    Pieces(Pieces.Count - 1).Max = Universe.Max
                    Solution = PrefixMinimum(Pieces, Weights, Open, Universe.Pattern)
                    If Merge Then Solution = TernaryClustering(Of Integer).Cluster(Solution.Select(Function(R) New KeyValuePair(Of TCAM256, Integer)(New TCAM256(R.Pattern), R.Color)).ToList, Collections.Generic.Comparer(Of Integer).Default).Select(Function(R) FieldRule.FromPattern(R.Key.ToString, R.Value)).ToList
                Else
                    Solution = RangeMinimum(Pieces, Weights, Open)
                End If

                If Reduce Is Nothing AndAlso Solution.Sum(Function(R) CLng(Weights(R.Color))) > Limit Then Return Nothing
                Dim Result As New List(Of KeyValuePair(Of List(Of K), Object))
                For Each Rule As FieldRule In Solution
                    Dim Value As K = MakeKey(Rule)
                    For Each Inner In Blocks(Rule.Color)
                        Dim Key As New List(Of K)(Inner.Key)
                        Key(Field) = Value
                        Result.Add(New KeyValuePair(Of List(Of K), Object)(Key, Inner.Value))
                    Next
                Next
                If Reduce IsNot Nothing Then Result = Reduce(Result)
                Return Result
            End Function
        End Class

        ''' <summary>
        ''' The fewest weighted range rules, first match first, that give each of the consecutive
        ''' pieces its color; a rule of color C weighs Weights(C), and a piece of an Open color
        ''' is touched by no rule of another color. Painting the pieces with strokes, the last
        ''' stroke on top: the bottom stroke at the first piece can start there and end at a later
        ''' piece of its color, which splits the rest in two.
        ''' </summary>
        Friend Shared Function RangeMinimum(Pieces As List(Of FieldRule), Weights As List(Of Integer), Open As List(Of Boolean)) As List(Of FieldRule)
            Dim Runs As New List(Of FieldRule)
            For Each Piece As FieldRule In Pieces
                If Runs.Count > 0 AndAlso Runs.Last.Color = Piece.Color Then
                    Runs.Last.Max = Piece.Max
                Else
                    Runs.Add(New FieldRule With {.Min = Piece.Min, .Max = Piece.Max, .Color = Piece.Color})
                End If
            Next
            Dim N As Integer = Runs.Count
            ' Cost(I, J) paints runs I to J - 1; Split(I, J) is the run the stroke at I reaches, or -1.
            Dim Cost(N, N) As Long
            Dim Split(N, N) As Integer
            For I As Integer = N - 1 To 0 Step -1
                For J As Integer = I + 1 To N
                    Cost(I, J) = Weights(Runs(I).Color) + Cost(I + 1, J)
                    Split(I, J) = -1
                    For M As Integer = I + 1 To J - 1
                        If Open(Runs(M).Color) OrElse Open(Runs(I).Color) Then Exit For
                        If Runs(M).Color = Runs(I).Color AndAlso Cost(I + 1, M) + Cost(M, J) < Cost(I, J) Then
                            Cost(I, J) = Cost(I + 1, M) + Cost(M, J)
                            Split(I, J) = M
                        End If
                    Next
                Next
            Next
            Dim Result As New List(Of FieldRule)
            Paint(Runs, Split, 0, N, 0, Result)
            Return Result
        End Function

        ''' <summary>
        ''' Adds the rules of runs I to J - 1, top first, where the stroke at I starts at run Start.
        ''' </summary>
        Private Shared Sub Paint(Runs As List(Of FieldRule), Split As Integer(,), I As Integer, J As Integer, Start As Integer, Result As List(Of FieldRule))
            If I >= J Then Exit Sub
            Dim M As Integer = Split(I, J)
            If M < 0 Then
                Paint(Runs, Split, I + 1, J, I + 1, Result)
                Result.Add(New FieldRule With {.Min = Runs(Start).Min, .Max = Runs(I).Max, .Color = Runs(I).Color})
            Else
                Paint(Runs, Split, I + 1, M, I + 1, Result)
                Paint(Runs, Split, M, J, Start, Result)
            End If
        End Sub

        ''' <summary>
        ''' The fewest weighted prefix rules, first match first, that give each piece its color
        ''' inside the Universe prefix; the pieces of an Open color get their prefix covers, which
        ''' no rule of another color touches.
        ''' </summary>
        Friend Shared Function PrefixMinimum(Pieces As List(Of FieldRule), Weights As List(Of Integer), Open As List(Of Boolean), Universe As String) As List(Of FieldRule)
            ' The solver's highest color marks points that only the last rule may take, so the
            ' pieces of open colors get it, and a catch-all of it ends the line.
            Dim FallThrough As Integer = Weights.Count
            Dim Line As New Ternary_Projected_Line
            Dim Covers As New List(Of FieldRule)
            For Each Piece As FieldRule In Pieces
                For Each Entry As LeftPrefixEntry In Algorithms.Range_To_LeftPrefixes_32(CUInt(Piece.Min), CUInt(Piece.Max))
                    If Open(Piece.Color) Then
                        Covers.Add(FieldRule.FromPattern(Entry.ToString, Piece.Color))
                        Line.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256(Entry), FallThrough))
                    Else
                        Line.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256(Entry), Piece.Color))
                    End If
                Next
            Next
            Line.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256(Universe), FallThrough))
            For Color As Integer = 0 To Weights.Count - 1
                Line.Cost(Color) = Weights(Color)
            Next
            Dim Best As List(Of Universe1D.Rule) = Nothing
            Dim BestCost As Long = Long.MaxValue
            For Each Candidate As List(Of Universe1D.Rule) In Universe1D.Solver.MinimumRules(Line, New LeftPrefixEntry(Universe.TrimEnd("*"c), 32))
                Dim Total As Long = Candidate.Where(Function(R) R.Color <> FallThrough).Sum(Function(R) CLng(Weights(R.Color)))
                If Total < BestCost Then
                    Best = Candidate
                    BestCost = Total
                End If
            Next
            Dim Result As List(Of FieldRule) = Best.Where(Function(R) R.Color <> FallThrough).Select(Function(R) FieldRule.FromPattern(R.Entry.ToString, R.Color)).ToList
            Result.AddRange(Covers)
            Return Result
        End Function
    End Class
End Namespace
