Imports PacketClassification.Experimental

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
                Throw New NotImplementedException
            End Function

            Public Function Remove(Rules As List(Of KeyValuePair(Of TCAM256, T)), Incremental As Boolean, Permutation As List(Of Integer), Prefilter As Boolean, Verbose As Boolean) As List(Of KeyValuePair(Of TCAM256, T))
                Throw New NotImplementedException
            End Function

            Public Function UpDownRemove(Rules As List(Of KeyValuePair(Of List(Of IInterval), T)), Incremental As Boolean, Permutation As List(Of Integer)) As List(Of KeyValuePair(Of List(Of IInterval), T))
                Throw New NotImplementedException
            End Function

            Public Function Remove64(Rules As List(Of KeyValuePair(Of List(Of TCAM64), T)), Incremental As Boolean, Permutation As List(Of Integer)) As List(Of KeyValuePair(Of List(Of TCAM64), T))
                Throw New NotImplementedException
            End Function

            Public Function Remove256(Rules As List(Of KeyValuePair(Of TCAM256, T)), BitsPerField As Integer, FieldCount As Byte, Incremental As Boolean, Permutation As List(Of Integer)) As List(Of KeyValuePair(Of TCAM256, T))
                Throw New NotImplementedException
            End Function

            Public Function Average_Uniform_Lookup_Time(Rules As List(Of KeyValuePair(Of List(Of IInterval), T))) As Double
                Throw New NotImplementedException
            End Function
        End Class
    End Module
End Namespace
