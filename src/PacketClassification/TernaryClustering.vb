Imports PacketClassification.Components

Namespace PacketClassification.Experimental
    ''' <summary>
    ''' Bit swapping and bit merging of ternary rule lists.
    ''' </summary>
    Public Class TernaryClustering(Of T)
        ''' <summary>
        ''' Cuts the list, in rule order, into the longest runs that one bit order turns into prefix
        ''' patterns, and sets Width to the pattern width. A pattern is a prefix once its star bits
        ''' stand last, which one order gives a run when the run's star-bit sets form a chain under
        ''' inclusion. With Tolerance, each pattern puts into the chain a core of its star bits that
        ''' leaves out at most Tolerance of them; those stand before its last fixed bit once swapped.
        ''' Each run comes with its order: swapped position i takes original bit Order(i).
        ''' </summary>
        Public Shared Function FindBitSwapPermutation(Rules As List(Of KeyValuePair(Of TCAM256, T)), ByRef Width As Short, Tolerance As Short) As List(Of KeyValuePair(Of List(Of KeyValuePair(Of TCAM256, T)), List(Of Short)))
            Dim Result As New List(Of KeyValuePair(Of List(Of KeyValuePair(Of TCAM256, T)), List(Of Short)))
            If Rules.Count = 0 Then Return Result
            Width = CShort(Rules(0).Key.ToString.Length)
            Dim Run As List(Of KeyValuePair(Of TCAM256, T)) = Nothing
            ' The cores of the run's patterns, smallest first, each inside the next.
            Dim Chain As New List(Of ULong())
            For Each Item As KeyValuePair(Of TCAM256, T) In Rules
                Dim Stars As ULong() = StarsOf(Item.Key.ToString)
                ' Below is the number of chain sets inside Stars; the core may only grow up to the
                ' next set, so the widest core Stars can have is its part of that set.
                Dim Below As Integer = 0
                While Below < Chain.Count AndAlso Inside(Chain(Below), Stars)
                    Below += 1
                End While
                Dim Core As ULong() = Stars
                If Below < Chain.Count Then Core = Stars.Select(Function(W, I) W And Chain(Below)(I)).ToArray
                If Run Is Nothing OrElse Count(Stars.Select(Function(W, I) W And Not Core(I)).ToArray) > Tolerance Then
                    If Run IsNot Nothing Then Result.Add(New KeyValuePair(Of List(Of KeyValuePair(Of TCAM256, T)), List(Of Short))(Run, OrderOf(Chain, Width)))
                    Run = New List(Of KeyValuePair(Of TCAM256, T))
                    Chain.Clear()
                    Below = 0
                    Core = Stars
                End If
                If Not ((Below > 0 AndAlso Inside(Core, Chain(Below - 1))) OrElse (Below < Chain.Count AndAlso Inside(Chain(Below), Core))) Then Chain.Insert(Below, Core)
                Run.Add(Item)
            Next
            Result.Add(New KeyValuePair(Of List(Of KeyValuePair(Of TCAM256, T)), List(Of Short))(Run, OrderOf(Chain, Width)))
            Return Result
        End Function

        Private Shared Function StarsOf(Text As String) As ULong()
            Dim Mask(3) As ULong
            For I As Integer = 0 To Text.Length - 1
                If Text(I) = "*"c Then Mask(I >> 6) = Mask(I >> 6) Or (1UL << (I And 63))
            Next
            Return Mask
        End Function

        Private Shared Function Inside(Part As ULong(), Whole As ULong()) As Boolean
            For I As Integer = 0 To 3
                If (Part(I) And Not Whole(I)) <> 0UL Then Return False
            Next
            Return True
        End Function

        Private Shared Function Count(Mask As ULong()) As Integer
            Return Enumerable.Range(0, 256).Count(Function(Bit) Has(Mask, Bit))
        End Function

        Private Shared Function Has(Mask As ULong(), Bit As Integer) As Boolean
            Return (Mask(Bit >> 6) >> (Bit And 63) And 1UL) = 1UL
        End Function

        ''' <summary>
        ''' Bits in no core first, then the widest core's own bits, down to the smallest core last,
        ''' so that every core is a suffix of the order.
        ''' </summary>
        Private Shared Function OrderOf(Chain As List(Of ULong()), Width As Short) As List(Of Short)
            Dim Order As New List(Of Short)
            For Level As Integer = Chain.Count To 0 Step -1
                For Bit As Short = 0 To CShort(Width - 1)
                    Dim InLevel As Boolean = Level = Chain.Count OrElse Has(Chain(Level), Bit)
                    Dim InLower As Boolean = Level > 0 AndAlso Has(Chain(Level - 1), Bit)
                    If InLevel AndAlso Not InLower Then Order.Add(Bit)
                Next
            Next
            Return Order
        End Function

        Public Shared Function BitSwap(Rules As List(Of KeyValuePair(Of TCAM256, T)), Order As List(Of Short)) As List(Of KeyValuePair(Of TCAM256, T))
            Return Rearrange(Rules, Order, False)
        End Function

        Public Shared Function BitRevert(Rules As List(Of KeyValuePair(Of TCAM256, T)), Order As List(Of Short)) As List(Of KeyValuePair(Of TCAM256, T))
            Return Rearrange(Rules, Order, True)
        End Function

        ''' <summary>
        ''' Swapped position I holds original bit Order(I); Back moves the bits the other way.
        ''' </summary>
        Private Shared Function Rearrange(Rules As List(Of KeyValuePair(Of TCAM256, T)), Order As List(Of Short), Back As Boolean) As List(Of KeyValuePair(Of TCAM256, T))
            Dim Result As New List(Of KeyValuePair(Of TCAM256, T))(Rules.Count)
            For Each Item As KeyValuePair(Of TCAM256, T) In Rules
                Dim Text As String = Item.Key.ToString
                Dim Moved(Order.Count - 1) As Char
                For I As Integer = 0 To Order.Count - 1
                    If Back Then Moved(Order(I)) = Text(I) Else Moved(I) = Text(Order(I))
                Next
                Result.Add(New KeyValuePair(Of TCAM256, T)(New TCAM256(New String(Moved)), Item.Value))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Bit merging: joins two patterns of equal decision that differ in one bit, 0 in one and
        ''' 1 in the other, into one with '*' there, at the place of either of them, until none
        ''' joins. The joined pattern takes the later one's place when no rule of another decision
        ''' between them overlaps the earlier one, else the earlier one's place when none overlaps
        ''' the later one; otherwise the pair stays apart, since some packet would change hands.
        ''' </summary>
        Public Shared Function Cluster(Rules As List(Of KeyValuePair(Of TCAM256, T)), Comparer As IComparer(Of T)) As List(Of KeyValuePair(Of TCAM256, T))
            Dim Texts As List(Of String) = Rules.Select(Function(R) R.Key.ToString).ToList
            Dim Values As List(Of T) = Rules.Select(Function(R) R.Value).ToList
            ' Whether no rule between First and Last of another decision than Last's overlaps Moving.
            Dim Free = Function(First As Integer, Last As Integer, Moving As String) Enumerable.Range(First + 1, Last - First - 1).All(Function(K) Comparer.Compare(Values(K), Values(Last)) = 0 OrElse Not Overlap(Texts(K), Moving))
            Dim Joined As Boolean = True
            While Joined
                Joined = False
                Dim I As Integer = 0
                While I < Texts.Count
                    Dim J As Integer = I + 1
                    While J < Texts.Count
                        Dim Bit As Integer = OneBitApart(Texts(I), Texts(J))
                        If Bit >= 0 AndAlso Comparer.Compare(Values(I), Values(J)) = 0 Then
                            Dim Merged As String = Texts(I).Remove(Bit, 1).Insert(Bit, "*")
                            If Free(I, J, Texts(I)) Then
                                Texts(J) = Merged
                                Texts.RemoveAt(I)
                                Values.RemoveAt(I)
                                Joined = True
                                J = I
                            ElseIf Free(I, J, Texts(J)) Then
                                Texts(I) = Merged
                                Texts.RemoveAt(J)
                                Values.RemoveAt(J)
                                Joined = True
                                J -= 1
                            End If
                        End If
                        J += 1
                    End While
                    I += 1
                End While
            End While
            Return Enumerable.Range(0, Texts.Count).Select(Function(K) New KeyValuePair(Of TCAM256, T)(New TCAM256(Texts(K)), Values(K))).ToList
        End Function

        ''' <summary>
        ''' The one position where A and B hold 0 and 1, when all their other characters agree;
        ''' otherwise -1.
        ''' </summary>
        Private Shared Function OneBitApart(A As String, B As String) As Integer
            Dim Bit As Integer = -1
            For I As Integer = 0 To A.Length - 1
                If A(I) <> B(I) Then
                    If Bit >= 0 OrElse A(I) = "*"c OrElse B(I) = "*"c Then Return -1
                    Bit = I
                End If
            Next
            Return Bit
        End Function

        Private Shared Function Overlap(A As String, B As String) As Boolean
            For I As Integer = 0 To A.Length - 1
                If A(I) <> B(I) AndAlso A(I) <> "*"c AndAlso B(I) <> "*"c Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A one-dimensional first-match list of ternary patterns, each with a color.
    ''' </summary>
    Public Class Ternary_Projected_Line
        Friend ReadOnly Entries As New List(Of KeyValuePair(Of TCAM256, Integer))
        Private Costs As New Dictionary(Of Integer, Integer)
        Private Highest As Integer = -1

        Public Sub Add(Item As KeyValuePair(Of TCAM256, Integer))
            Entries.Add(Item)
            Highest = Math.Max(Highest, Item.Value)
        End Sub

        ''' <summary>
        ''' The highest color added, plus one.
        ''' </summary>
        Public ReadOnly Property Number_Of_Colors As Integer
            Get
                Return Highest + 1
            End Get
        End Property

        ''' <summary>
        ''' What one rule of the color costs; 1 until set.
        ''' </summary>
        Public Property Cost(Color As Integer) As Integer
            Get
                Dim Value As Integer
                If Costs.TryGetValue(Color, Value) Then Return Value
                Return 1
            End Get
            Set(value As Integer)
                Costs(Color) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Bit weaving of a ternary rule list: the list is cut into runs that one bit order each turns
    ''' into prefixes, each run is swapped, replaced by its fewest prefix rules, bit merged and
    ''' swapped back. Packets a run leaves undecided fall through to the next run, so the result
    ''' decides every packet as the input does.
    ''' </summary>
    Public Class OnlineBitWeaver(Of T)
        Private mRules As New List(Of KeyValuePair(Of TCAM256, T))

        Public Sub New(Rules As List(Of KeyValuePair(Of TCAM256, T)))
            ' A decision's color is the index of its first value; callers hand in one object per
            ' decision, so the default equality groups them.
            Dim Values As New List(Of T)
            Dim Width As Short
            For Each Run As KeyValuePair(Of List(Of KeyValuePair(Of TCAM256, T)), List(Of Short)) In TernaryClustering(Of T).FindBitSwapPermutation(Rules, Width, 0)
                Dim Line As New Ternary_Projected_Line
                For Each Item As KeyValuePair(Of TCAM256, T) In TernaryClustering(Of T).BitSwap(Run.Key, Run.Value)
                    If Not Values.Contains(Item.Value) Then Values.Add(Item.Value)
                    Line.Add(New KeyValuePair(Of TCAM256, Integer)(Item.Key, Values.IndexOf(Item.Value)))
                Next
                ' The run's undecided packets get a color above all others: they fall through.
                Dim FallThrough As Integer = Line.Number_Of_Colors
                Line.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256(New LeftPrefixEntry("", CUInt(Width))), FallThrough))
                Dim Smallest As List(Of Universe1D.Rule) = Nothing
                For Each Candidate As List(Of Universe1D.Rule) In Universe1D.Solver.MinimumRules(Line, New LeftPrefixEntry("", CUInt(Width)))
                    If Smallest Is Nothing OrElse Candidate.Count < Smallest.Count Then Smallest = Candidate
                Next
                Dim Colored As New List(Of KeyValuePair(Of TCAM256, Integer))
                For Each R As Universe1D.Rule In Smallest
                    If R.Color <> FallThrough Then Colored.Add(New KeyValuePair(Of TCAM256, Integer)(New TCAM256(R.Entry), R.Color))
                Next
                Dim Merged As New List(Of KeyValuePair(Of TCAM256, T))
                For Each Item As KeyValuePair(Of TCAM256, Integer) In TernaryClustering(Of Integer).Cluster(Colored, Comparer(Of Integer).Default)
                    Merged.Add(New KeyValuePair(Of TCAM256, T)(Item.Key, Values(Item.Value)))
                Next
                mRules.AddRange(TernaryClustering(Of T).BitRevert(Merged, Run.Value))
            Next
        End Sub

        Public ReadOnly Property Rules As List(Of KeyValuePair(Of TCAM256, T))
            Get
                Return mRules
            End Get
        End Property
    End Class
End Namespace

Namespace PacketClassification.Experimental.Universe1D
    ''' <summary>
    ''' One prefix rule of a one-dimensional list.
    ''' </summary>
    Public Class Rule
        Public Entry As LeftPrefixEntry
        Public Color As Integer
    End Class

    Public Class Solver
        Private Const Infinite As Long = Long.MaxValue \ 4

        ''' <summary>
        ''' A region of the universe: uniform (Color, an index into Colors, is its color) or split
        ''' into its Low and High halves, with the least cost of deciding it under each background
        ''' color (the color that falls into it from a rule above).
        ''' </summary>
        Private Class Part
            Public Prefix As String
            Public Color As Integer = -1
            Public Low, High As Part
            Public Cost() As Long
            Public Best As Long = Infinite
            Public BestColor As Integer
        End Class

        Private Class Node
            Public Child(1) As Node
            Public Index As Integer = Integer.MaxValue
        End Class

        Private Line As Ternary_Projected_Line
        Private Universe As LeftPrefixEntry
        Private Colors As List(Of Integer)
        Private Costs() As Long
        Private FallThrough As Integer

        ''' <summary>
        ''' The least-cost first-match prefix lists that decide every point of Universe as the line
        ''' does, one for each color c that can end such a list with the rule Universe -> c, in
        ''' the order of c. Points no entry matches are decided by the line's highest color.
        ''' The line's highest color is the fall-through color: it may stand only in a list's last
        ''' rule, because BitSwapAndCluster drops that color's rules and lets its points fall to
        ''' the next partition. The rule holds for every caller alike, so a caller whose colors are
        ''' all ordinary (TCAM Razor) should end its line with a catch-all entry of one more color,
        ''' which nothing reaches when its entries cover the universe, and skip the list ending
        ''' with it; else its highest color can end a list only.
        ''' Entries are patterns as wide as the universe; a '*' before an entry's last fixed bit is
        ''' expanded into both values, so the entry stands for some prefixes. No point is visited:
        ''' the work is a dynamic program over the binary trie of the prefixes (Suri's algorithm for
        ''' weighted one-dimensional prefix lists): a region either leaves its points to the
        ''' background, deciding its halves under it, or gets a rule of one color below the rules
        ''' of its halves, which are then decided under that color.
        ''' </summary>
        Public Shared Function MinimumRules(Line As Ternary_Projected_Line, Universe As LeftPrefixEntry) As List(Of Rule)()
            Dim S As New Solver With {.Line = Line, .Universe = Universe}
            S.Colors = Line.Entries.Select(Function(E) E.Value).Distinct.OrderBy(Function(C) C).ToList
            If S.Colors.Count = 0 Then Return New List(Of Rule)() {}
            S.FallThrough = S.Colors.Count - 1
            S.Costs = S.Colors.Select(Function(C) CLng(Line.Cost(C))).ToArray
            Dim Trie As New Node
            For Index As Integer = 0 To Line.Entries.Count - 1
                For Each Prefix As String In Expand(Line.Entries(Index).Key.ToString)
                    If Prefix.StartsWith(Universe.Prefix, StringComparison.Ordinal) OrElse Universe.Prefix.StartsWith(Prefix, StringComparison.Ordinal) Then Insert(Trie, Prefix.Substring(Math.Min(Prefix.Length, Universe.Prefix.Length)), Index)
                Next
            Next
            Dim Root As Part = S.Build(Trie, "", Integer.MaxValue)
            Dim Result As New List(Of List(Of Rule))
            For C As Integer = 0 To S.Colors.Count - 1
                If S.CostOf(Root, C) >= Infinite Then Continue For
                Dim Rules As New List(Of Rule)
                S.Emit(Root, C, Rules)
                Rules.Add(New Rule With {.Entry = Universe, .Color = S.Colors(C)})
                Result.Add(Rules)
            Next
            Return Result.ToArray
        End Function

        ''' <summary>
        ''' The prefixes the pattern stands for, each cut at its last fixed bit.
        ''' </summary>
        Private Shared Function Expand(Text As String) As List(Of String)
            Dim Fixed As String = Text.Substring(0, Text.LastIndexOfAny("01".ToCharArray) + 1)
            Dim Result As New List(Of String) From {Fixed}
            Dim Star As Integer = Fixed.IndexOf("*"c)
            While Star >= 0
                Result = Result.SelectMany(Function(P) {"0", "1"}.Select(Function(C) P.Remove(Star, 1).Insert(Star, C))).ToList
                Star = Fixed.IndexOf("*"c, Star + 1)
            End While
            Return Result
        End Function

        ''' <summary>
        ''' Puts the entry's index at the prefix's node, unless an earlier entry's prefix covers it.
        ''' </summary>
        Private Shared Sub Insert(Trie As Node, Prefix As String, Index As Integer)
            For Each Bit As Char In Prefix
                If Trie.Index <> Integer.MaxValue Then Exit Sub
                Dim Side As Integer = If(Bit = "1"c, 1, 0)
                If Trie.Child(Side) Is Nothing Then Trie.Child(Side) = New Node
                Trie = Trie.Child(Side)
            Next
            If Trie.Index = Integer.MaxValue Then Trie.Index = Index
        End Sub

        ''' <summary>
        ''' The region of the trie node (Nothing when no entry starts below), where Covering is the
        ''' first entry matching the whole region from above.
        ''' </summary>
        Private Function Build(Trie As Node, Prefix As String, Covering As Integer) As Part
            If Trie IsNot Nothing AndAlso Trie.Index <> Integer.MaxValue Then Covering = Trie.Index
            If Trie Is Nothing OrElse (Trie.Child(0) Is Nothing AndAlso Trie.Child(1) Is Nothing) Then
                Return New Part With {.Prefix = Prefix, .Color = If(Covering = Integer.MaxValue, FallThrough, Colors.IndexOf(Line.Entries(Covering).Value))}
            End If
            Dim Result As New Part With {.Prefix = Prefix, .Low = Build(Trie.Child(0), Prefix & "0", Covering), .High = Build(Trie.Child(1), Prefix & "1", Covering)}
            If Result.Low.Color >= 0 AndAlso Result.Low.Color = Result.High.Color Then Return New Part With {.Prefix = Prefix, .Color = Result.Low.Color}
            Dim Split(Colors.Count - 1) As Long
            For C As Integer = 0 To Colors.Count - 1
                Split(C) = Math.Min(Infinite, CostOf(Result.Low, C) + CostOf(Result.High, C))
                If C <> FallThrough AndAlso Costs(C) + Split(C) < Result.Best Then
                    Result.Best = Costs(C) + Split(C)
                    Result.BestColor = C
                End If
            Next
            Result.Cost = Split.Select(Function(V) Math.Min(V, Result.Best)).ToArray
            Return Result
        End Function

        ''' <summary>
        ''' The least cost of deciding the region under the background color. A uniform region of
        ''' another color needs one rule, which the fall-through color may not have.
        ''' </summary>
        Private Function CostOf(Region As Part, Background As Integer) As Long
            If Region.Color < 0 Then Return Region.Cost(Background)
            If Region.Color = Background Then Return 0
            Return If(Region.Color = FallThrough, Infinite, Costs(Region.Color))
        End Function

        ''' <summary>
        ''' Appends the region's least-cost rules under the background, its halves' rules before
        ''' its own.
        ''' </summary>
        Private Sub Emit(Region As Part, Background As Integer, Rules As List(Of Rule))
            Dim Color As Integer = Background
            If Region.Color >= 0 Then
                Color = Region.Color
            ElseIf CostOf(Region.Low, Background) + CostOf(Region.High, Background) > Region.Best Then
                Color = Region.BestColor
                Emit(Region.Low, Color, Rules)
                Emit(Region.High, Color, Rules)
            Else
                Emit(Region.Low, Color, Rules)
                Emit(Region.High, Color, Rules)
            End If
            If Color <> Background Then Rules.Add(New Rule With {.Entry = New LeftPrefixEntry(Universe.Prefix & Region.Prefix, Universe.Length), .Color = Colors(Color)})
        End Sub
    End Class
End Namespace
