Imports PacketClassification.Experimental
Imports PacketClassification.Lists.Commons

Namespace PacketClassification
    Partial Public Module Algorithms
        ''' <summary>
        ''' Removes the rules of a first-match list that no packet needs: a rule no packet reaches,
        ''' and a rule whose packets get the same decision from a later rule. Decisions are compared
        ''' with the comparer.
        ''' </summary>
        Public Class RedundacyRemoval(Of T)
            Private Comparer As IEqualityComparer(Of T)

            Public Sub New(Comparer As IEqualityComparer(Of T))
                Me.Comparer = Comparer
            End Sub

            Public Function Remove(Rules As List(Of KeyValuePair(Of List(Of IInterval), T)), Incremental As Boolean, Permutation As List(Of Integer), Prefilter As Boolean, Verbose As Boolean) As List(Of KeyValuePair(Of List(Of IInterval), T))
                If Rules.Count = 0 Then Return New List(Of KeyValuePair(Of List(Of IInterval), T))
                Dim Keys As List(Of List(Of IInterval)) = Rules.Select(Function(R) R.Key).ToList
                Return Keep(Keys, Rules.Select(Function(R) R.Value).ToList, Hull(Keys), Permutation, Prefilter).Select(Function(I) Rules(I)).ToList
            End Function

            ''' <summary>
            ''' Each pattern is one 32-character pattern a field joined; Permutation orders the fields.
            ''' </summary>
            Public Function Remove(Rules As List(Of KeyValuePair(Of TCAM256, T)), Incremental As Boolean, Permutation As List(Of Integer), Prefilter As Boolean, Verbose As Boolean) As List(Of KeyValuePair(Of TCAM256, T))
                Return KeepTernary(Rules.Select(Function(R) R.Key.ToString).ToList, Rules.Select(Function(R) R.Value).ToList, 32, Permutation, Prefilter).Select(Function(I) Rules(I)).ToList
            End Function

            ''' <summary>
            ''' Removes the rules no packet reaches and the rules later ones decide alike, in the same
            ''' single pass as Remove.
            ''' </summary>
            Public Function UpDownRemove(Rules As List(Of KeyValuePair(Of List(Of IInterval), T)), Incremental As Boolean, Permutation As List(Of Integer)) As List(Of KeyValuePair(Of List(Of IInterval), T))
                Return Remove(Rules, Incremental, Permutation, False, False)
            End Function

            Public Function Remove64(Rules As List(Of KeyValuePair(Of List(Of TCAM64), T)), Incremental As Boolean, Permutation As List(Of Integer)) As List(Of KeyValuePair(Of List(Of TCAM64), T))
                If Rules.Count = 0 Then Return New List(Of KeyValuePair(Of List(Of TCAM64), T))
                Dim Patterns As List(Of String) = Rules.Select(Function(R) String.Concat(R.Key.Select(Function(F) F.ToString))).ToList
                Return KeepTernary(Patterns, Rules.Select(Function(R) R.Value).ToList, Rules(0).Key(0).ToString.Length, Permutation, False).Select(Function(I) Rules(I)).ToList
            End Function

            Public Function Remove256(Rules As List(Of KeyValuePair(Of TCAM256, T)), BitsPerField As Integer, FieldCount As Byte, Incremental As Boolean, Permutation As List(Of Integer)) As List(Of KeyValuePair(Of TCAM256, T))
                Return KeepTernary(Rules.Select(Function(R) R.Key.ToString).ToList, Rules.Select(Function(R) R.Value).ToList, BitsPerField, Permutation, False).Select(Function(I) Rules(I)).ToList
            End Function

            ''' <summary>
            ''' For a packet drawn uniformly from those the list matches, the mean 1-based position of
            ''' its first matching rule; 0 when the list matches nothing.
            ''' </summary>
            Public Function Average_Uniform_Lookup_Time(Rules As List(Of KeyValuePair(Of List(Of IInterval), T))) As Double
                If Rules.Count = 0 Then Return 0
                Dim Keys As List(Of List(Of IInterval)) = Rules.Select(Function(R) R.Key).ToList
                Dim Owners As SingleMatchFDD(Of Integer) = Owner(Keys, Hull(Keys), Nothing, False)
                Dim Total, Weighted As Double
                For Each Box As KeyValuePair(Of List(Of IInterval), SingleMatch(Of Integer)) In Owners(Owners.Bounds)
                    ' Volumes may pass 2^64, so they are counted as Double.
                    Dim Volume As Double = 1
                    For Each Field As IInterval In Box.Key
                        Volume *= CDbl(Field.Max - Field.Min) + 1
                    Next
                    Total += Volume
                    Weighted += Volume * (Box.Value.Value + 1)
                Next
                If Total = 0 Then Return 0
                Return Weighted / Total
            End Function

            ''' <summary>
            ''' The indexes of the rules to keep, ascending. A first-match diagram whose decisions are
            ''' rule indexes gives each rule the boxes it decides. Going from the last rule to the
            ''' first, a second diagram holds the kept later rules; a rule that decides nothing, or
            ''' whose boxes that diagram decides wholly and alike, is dropped.
            ''' </summary>
            Private Function Keep(Keys As List(Of List(Of IInterval)), Values As List(Of T), Bounds As List(Of IInterval), Permutation As List(Of Integer), Prefilter As Boolean) As List(Of Integer)
                Dim Owned As New Dictionary(Of Integer, List(Of List(Of IInterval)))
                Dim Owners As SingleMatchFDD(Of Integer) = Owner(Keys, Bounds, Permutation, Prefilter)
                For Each Box As KeyValuePair(Of List(Of IInterval), SingleMatch(Of Integer)) In Owners(Bounds)
                    If Not Owned.ContainsKey(Box.Value.Value) Then Owned.Add(Box.Value.Value, New List(Of List(Of IInterval)))
                    Owned(Box.Value.Value).Add(Box.Key)
                Next
                Dim Later As New SingleMatchFDD(Of Integer)(Bounds, Permutation, New IndexComp)
                Dim Kept As New List(Of Integer)
                For I As Integer = Keys.Count - 1 To 0 Step -1
                    Dim Index As Integer = I
                    Dim Boxes As List(Of List(Of IInterval)) = Nothing
                    If Not Owned.TryGetValue(Index, Boxes) Then Continue For
                    If Boxes.All(Function(B) Later.Decides(B, Function(D) Comparer.Equals(Values(D.Value), Values(Index)))) Then Continue For
                    ' A kept rule comes before every rule already in the diagram.
                    Later.Prepend(Keys(Index), Index)
                    Kept.Add(Index)
                Next
                Kept.Reverse()
                Return Kept
            End Function

            ''' <summary>
            ''' The first-match diagram of the rules with each rule's index as its decision. With
            ''' Prefilter a rule that one earlier rule covers is left out: it decides nothing anyway.
            ''' </summary>
            Private Shared Function Owner(Keys As List(Of List(Of IInterval)), Bounds As List(Of IInterval), Permutation As List(Of Integer), Prefilter As Boolean) As SingleMatchFDD(Of Integer)
                Dim Result As New SingleMatchFDD(Of Integer)(Bounds, Permutation, New IndexComp)
                For I As Integer = 0 To Keys.Count - 1
                    Dim Key As List(Of IInterval) = Keys(I)
                    If Prefilter AndAlso Keys.Take(I).Any(Function(Earlier) Enumerable.Range(0, Key.Count).All(Function(F) Earlier(F).Min <= Key(F).Min AndAlso Key(F).Max <= Earlier(F).Max)) Then Continue For
                    Result.Update(Key, I)
                Next
                Return Result
            End Function

            ''' <summary>
            ''' Each ternary bit becomes a one-bit field: '0' is [0,0], '1' is [1,1], '*' is [0,1].
            ''' Patterns are FieldWidth bits a field, so Permutation orders blocks of bits.
            ''' </summary>
            Private Function KeepTernary(Patterns As List(Of String), Values As List(Of T), FieldWidth As Integer, Permutation As List(Of Integer), Prefilter As Boolean) As List(Of Integer)
                If Patterns.Count = 0 Then Return New List(Of Integer)
                Dim Width As Integer = Patterns(0).Length
                Dim Keys As List(Of List(Of IInterval)) = Patterns.Select(Function(P) P.Select(Function(C) CType(New Interval(If(C = "1"c, 1UL, 0UL), If(C = "0"c, 0UL, 1UL)), IInterval)).ToList).ToList
                Dim Order As List(Of Integer) = Nothing
                If Permutation IsNot Nothing AndAlso Permutation.Count * FieldWidth = Width Then
                    Order = Permutation.SelectMany(Function(F) Enumerable.Range(F * FieldWidth, FieldWidth)).ToList
                End If
                Dim Bounds As List(Of IInterval) = Enumerable.Repeat(Of IInterval)(New Interval(0, 1), Width).ToList
                Return Keep(Keys, Values, Bounds, Order, Prefilter)
            End Function

            ''' <summary>
            ''' Per field, the smallest interval holding every rule's: no packet outside it matters.
            ''' </summary>
            Private Shared Function Hull(Keys As List(Of List(Of IInterval))) As List(Of IInterval)
                Return Enumerable.Range(0, Keys(0).Count).Select(Function(F) CType(New Interval(Keys.Min(Function(K) K(F).Min), Keys.Max(Function(K) K(F).Max)), IInterval)).ToList
            End Function

            Private Class IndexComp
                Implements IEqualityComparer(Of SingleMatch(Of Integer))

                Public Overloads Function Equals(x As SingleMatch(Of Integer), y As SingleMatch(Of Integer)) As Boolean Implements IEqualityComparer(Of SingleMatch(Of Integer)).Equals
                    Return x.Value = y.Value
                End Function

                Public Overloads Function GetHashCode(obj As SingleMatch(Of Integer)) As Integer Implements IEqualityComparer(Of SingleMatch(Of Integer)).GetHashCode
                    Return obj.Value
                End Function
            End Class
        End Class
    End Module
End Namespace
