Imports PacketClassification.Experimental

Namespace PacketClassification.Lists.Commons
    ''' <summary>
    ''' A firewall decision diagram: each node tests one field, fields in permutation order, and
    ''' each leaf holds the decision of the first rule that matches its packets.
    ''' </summary>
    Partial Public Class SingleMatchFDD(Of T)
        ''' <summary>
        ''' A node tests the field Permutation(Depth) through its edges. A node without edges is a
        ''' leaf: Decision decides every packet of its sub-box (Nothing: no rule decides them). A
        ''' decided leaf stands at Depth = field count; an undecided one may stand higher.
        ''' </summary>
        Friend Class Node
            Public Depth As Integer
            Public Edges As New List(Of Edge)
            Public Decision As SingleMatch(Of T)
        End Class

        ''' <summary>
        ''' The values of the node's field that lead to Child: disjoint intervals in ascending order.
        ''' The edges of a node partition its field's bounds.
        ''' </summary>
        Friend Class Edge
            Public Intervals As List(Of IInterval)
            Public Child As Node
        End Class

        Friend Root As Node
        Friend Permutation As List(Of Integer)
        Friend Comparer As IEqualityComparer(Of SingleMatch(Of T))
        Private mBounds As List(Of IInterval)

        Public Sub New(Bounds As List(Of IInterval), Permutation As List(Of Integer), Comparer As IEqualityComparer(Of SingleMatch(Of T)))
            mBounds = Bounds
            If Permutation Is Nothing Then Permutation = Enumerable.Range(0, Bounds.Count).ToList
            Me.Permutation = Permutation
            Me.Comparer = Comparer
            Root = New Node
        End Sub

        Public ReadOnly Property Bounds As List(Of IInterval)
            Get
                Return mBounds
            End Get
        End Property

        ''' <summary>
        ''' Adds a rule below all earlier ones: only the packets of Key that no earlier rule decides
        ''' get Value.
        ''' </summary>
        Public Sub Update(Key As List(Of IInterval), Value As T)
            Dim Box As List(Of IInterval) = Clip(Key)
            If Box IsNot Nothing Then Apply(Root, Box, New SingleMatch(Of T)(Value), False)
        End Sub

        ''' <summary>
        ''' Adds a rule above all earlier ones: every packet of Key gets Value, whatever decided it
        ''' before.
        ''' </summary>
        Friend Sub Prepend(Key As List(Of IInterval), Value As T)
            Dim Box As List(Of IInterval) = Clip(Key)
            If Box IsNot Nothing Then Apply(Root, Box, New SingleMatch(Of T)(Value), True)
        End Sub

        ''' <summary>
        ''' The key cut to the bounds, or Nothing when it holds no packet inside them.
        ''' </summary>
        Private Function Clip(Key As List(Of IInterval)) As List(Of IInterval)
            Dim Box As New List(Of IInterval)(mBounds.Count)
            For F As Integer = 0 To mBounds.Count - 1
                Dim Part As IInterval = Meet(Key(F), mBounds(F))
                If Part Is Nothing Then Return Nothing
                Box.Add(Part)
            Next
            Return Box
        End Function

        Private Sub Apply(At As Node, Box As List(Of IInterval), Decision As SingleMatch(Of T), Overwrite As Boolean)
            If At.Edges.Count = 0 Then
                If At.Decision IsNot Nothing AndAlso Not Overwrite Then Exit Sub
                If At.Depth = mBounds.Count Then
                    At.Decision = Decision
                    Exit Sub
                End If
                ' An undecided leaf above the last depth becomes a node with one edge over its whole
                ' field; the loop below then splits off the key's part of it.
                At.Edges.Add(New Edge With {.Intervals = New List(Of IInterval) From {mBounds(Permutation(At.Depth))}, .Child = New Node With {.Depth = At.Depth + 1}})
            End If
            Dim Field As Integer = Permutation(At.Depth)
            Dim Split As Boolean = False
            ' Edges split off inside the loop hold only the key's values and are already done, so
            ' the bound is read once, before they are added.
            For I As Integer = 0 To At.Edges.Count - 1
                Dim Path As Edge = At.Edges(I)
                Dim Inside As New List(Of IInterval), Outside As New List(Of IInterval)
                Cut(Path.Intervals, Box(Field), Inside, Outside)
                If Inside.Count = 0 Then Continue For
                ' Under first match a fully decided subtree stays as it is: splitting would only copy it.
                If Not Overwrite AndAlso Decided(Path.Child) Then Continue For
                If Outside.Count > 0 Then
                    Path.Intervals = Outside
                    Path = New Edge With {.Intervals = Inside, .Child = Copy(Path.Child)}
                    At.Edges.Add(Path)
                    Split = True
                End If
                Apply(Path.Child, Box, Decision, Overwrite)
            Next
            If Split Then At.Edges.Sort(Function(A, B) A.Intervals(0).Min.CompareTo(B.Intervals(0).Min))
        End Sub

        Private Shared Function Decided(At As Node) As Boolean
            If At.Edges.Count = 0 Then Return At.Decision IsNot Nothing
            Return At.Edges.All(Function(E) Decided(E.Child))
        End Function

        Private Shared Function Copy(At As Node) As Node
            Dim Result As New Node With {.Depth = At.Depth, .Decision = At.Decision}
            For Each E As Edge In At.Edges
                Result.Edges.Add(New Edge With {.Intervals = New List(Of IInterval)(E.Intervals), .Child = Copy(E.Child)})
            Next
            Return Result
        End Function

        Private Shared Function Meet(A As IInterval, B As IInterval) As IInterval
            Dim Low As ULong = Math.Max(A.Min, B.Min), High As ULong = Math.Min(A.Max, B.Max)
            If Low > High Then Return Nothing
            Return New Interval(Low, High)
        End Function

        ''' <summary>
        ''' Sorts the values of Intervals into those inside K and those outside it, both ascending.
        ''' </summary>
        Private Shared Sub Cut(Intervals As List(Of IInterval), K As IInterval, Inside As List(Of IInterval), Outside As List(Of IInterval))
            For Each Part As IInterval In Intervals
                Dim Common As IInterval = Meet(Part, K)
                If Common Is Nothing Then
                    Outside.Add(Part)
                    Continue For
                End If
                If Part.Min < Common.Min Then Outside.Add(New Interval(Part.Min, Common.Min - 1UL))
                Inside.Add(Common)
                If Common.Max < Part.Max Then Outside.Add(New Interval(Common.Max + 1UL, Part.Max))
            Next
        End Sub

        ''' <summary>
        ''' Merges equal leaves, isomorphic nodes and the edges of a node that lead to one child.
        ''' Afterwards nodes are shared, so the diagram is no longer a tree. The one undecided leaf
        ''' left stands at Depth = field count, since parents of every depth share it.
        ''' </summary>
        Public Sub Compress()
            Root = New Reducer With {.Owner = Me, .Leaves = New Dictionary(Of SingleMatch(Of T), Node)(Comparer)}.Reduce(Root)
        End Sub

        Private Class Reducer
            Public Owner As SingleMatchFDD(Of T)
            Public Leaves As Dictionary(Of SingleMatch(Of T), Node)
            Public Undecided As Node
            Public Nodes As New Dictionary(Of String, Node)
            Public Ids As New Dictionary(Of Node, Integer)
            Public Done As New Dictionary(Of Node, Node)

            ''' <summary>
            ''' The one node kept for everything equal to At, At's children reduced first.
            ''' </summary>
            Public Function Reduce(At As Node) As Node
                Dim Result As Node = Nothing
                If Done.TryGetValue(At, Result) Then Return Result
                If At.Edges.Count = 0 AndAlso At.Decision Is Nothing Then
                    If Undecided Is Nothing Then
                        Undecided = At
                        At.Depth = Owner.mBounds.Count
                    End If
                    Result = Undecided
                ElseIf At.Edges.Count = 0 Then
                    If Not Leaves.TryGetValue(At.Decision, Result) Then
                        Result = At
                        Leaves.Add(At.Decision, At)
                    End If
                Else
                    Dim ByChild As New Dictionary(Of Node, Edge)
                    For Each E As Edge In At.Edges
                        Dim Child As Node = Reduce(E.Child)
                        Dim Joined As Edge = Nothing
                        If ByChild.TryGetValue(Child, Joined) Then
                            Joined.Intervals.AddRange(E.Intervals)
                        Else
                            ByChild.Add(Child, New Edge With {.Intervals = New List(Of IInterval)(E.Intervals), .Child = Child})
                        End If
                    Next
                    At.Edges = ByChild.Values.ToList
                    For Each E As Edge In At.Edges
                        E.Intervals = Join(E.Intervals)
                    Next
                    At.Edges.Sort(Function(A, B) A.Intervals(0).Min.CompareTo(B.Intervals(0).Min))
                    Dim Key As New Text.StringBuilder(At.Depth.ToString)
                    For Each E As Edge In At.Edges
                        Key.Append("|")
                        For Each Part As IInterval In E.Intervals
                            Key.Append(Part.Min).Append("-").Append(Part.Max).Append(",")
                        Next
                        Key.Append(">").Append(Ids(E.Child))
                    Next
                    If Not Nodes.TryGetValue(Key.ToString, Result) Then
                        Result = At
                        Nodes.Add(Key.ToString, At)
                    End If
                End If
                If Not Ids.ContainsKey(Result) Then Ids.Add(Result, Ids.Count)
                Done(At) = Result
                Return Result
            End Function

            ''' <summary>
            ''' The intervals sorted, touching ones joined: [1,3] and [4,6] give [1,6].
            ''' </summary>
            Private Shared Function Join(Intervals As List(Of IInterval)) As List(Of IInterval)
                Dim Result As New List(Of IInterval)
                For Each Part As IInterval In Intervals.OrderBy(Function(I) I.Min)
                    If Result.Count > 0 AndAlso Result(Result.Count - 1).Max + 1UL = Part.Min Then
                        Result(Result.Count - 1) = New Interval(Result(Result.Count - 1).Min, Part.Max)
                    Else
                        Result.Add(Part)
                    End If
                Next
                Return Result
            End Function
        End Class

        ''' <summary>
        ''' Disjoint boxes, keys in field order, covering exactly the decided packets of Region, each
        ''' with its decision.
        ''' </summary>
        Default Public ReadOnly Property Item(Region As List(Of IInterval)) As List(Of KeyValuePair(Of List(Of IInterval), SingleMatch(Of T)))
            Get
                Dim Result As New List(Of KeyValuePair(Of List(Of IInterval), SingleMatch(Of T)))
                Dim Box As List(Of IInterval) = Clip(Region)
                If Box IsNot Nothing Then Collect(Root, Box, Result)
                Return Result
            End Get
        End Property

        Private Sub Collect(At As Node, Box As List(Of IInterval), Result As List(Of KeyValuePair(Of List(Of IInterval), SingleMatch(Of T))))
            If At.Edges.Count = 0 Then
                If At.Decision IsNot Nothing Then Result.Add(New KeyValuePair(Of List(Of IInterval), SingleMatch(Of T))(New List(Of IInterval)(Box), At.Decision))
                Exit Sub
            End If
            Dim Field As Integer = Permutation(At.Depth)
            Dim Whole As IInterval = Box(Field)
            For Each E As Edge In At.Edges
                For Each Part As IInterval In E.Intervals
                    Box(Field) = Meet(Part, Whole)
                    If Box(Field) IsNot Nothing Then Collect(E.Child, Box, Result)
                Next
            Next
            Box(Field) = Whole
        End Sub

        ''' <summary>
        ''' True when every packet of Region inside the bounds is decided, each by a decision that
        ''' Accept takes.
        ''' </summary>
        Friend Function Decides(Region As List(Of IInterval), Accept As Func(Of SingleMatch(Of T), Boolean)) As Boolean
            Dim Box As List(Of IInterval) = Clip(Region)
            Return Box Is Nothing OrElse Decides(Root, Box, Accept)
        End Function

        Private Function Decides(At As Node, Box As List(Of IInterval), Accept As Func(Of SingleMatch(Of T), Boolean)) As Boolean
            If At.Edges.Count = 0 Then Return At.Decision IsNot Nothing AndAlso Accept(At.Decision)
            Dim Field As Integer = Permutation(At.Depth)
            For Each E As Edge In At.Edges
                If E.Intervals.Any(Function(Part) Meet(Part, Box(Field)) IsNot Nothing) AndAlso Not Decides(E.Child, Box, Accept) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The out-edge count of each distinct node, leaves included (0), breadth first from the
        ''' root, at most Max nodes.
        ''' </summary>
        Public Function NodeInfo(Max As Integer) As List(Of ULong)
            Dim Result As New List(Of ULong)
            Dim Seen As New HashSet(Of Node) From {Root}
            Dim Queue As New Queue(Of Node)
            Queue.Enqueue(Root)
            While Queue.Count > 0 AndAlso Result.Count < Max
                Dim At As Node = Queue.Dequeue
                Result.Add(CULng(At.Edges.Count))
                For Each E As Edge In At.Edges
                    If Seen.Add(E.Child) Then Queue.Enqueue(E.Child)
                Next
            End While
            Return Result
        End Function
    End Class
End Namespace
