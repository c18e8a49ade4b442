Imports PacketClassification.Components
Imports PacketClassification.Experimental

Namespace PacketClassification
    Partial Public Module Algorithms
        ''' <summary>
        ''' The fewest 32-bit prefixes whose union is the range Min to Max, in ascending order.
        ''' </summary>
        Public Function Range_To_LeftPrefixes_32(Min As UInt32, Max As UInt32) As List(Of LeftPrefixEntry)
            Dim Result As New List(Of LeftPrefixEntry)
            Dim Low As ULong = Min
            While Low <= Max
                ' The largest aligned block that starts at Low and stays inside the range.
                Dim Size As Integer = 0
                While Size < 32 AndAlso (Low And ((1UL << (Size + 1)) - 1UL)) = 0UL AndAlso Low + (1UL << (Size + 1)) - 1UL <= Max
                    Size += 1
                End While
                Dim Bits As String = Convert.ToString(CLng(Low), 2).PadLeft(32, "0"c)
                Result.Add(New LeftPrefixEntry(Bits.Substring(0, 32 - Size), 32UI))
                Low += 1UL << Size
            End While
            Return Result
        End Function

        ''' <summary>
        ''' Every combination of one prefix a field, fields in key order.
        ''' </summary>
        Public Function Prefix_Expand(Key As List(Of IInterval)) As List(Of List(Of LeftPrefixEntry))
            Dim Result As New List(Of List(Of LeftPrefixEntry)) From {New List(Of LeftPrefixEntry)}
            For Each Field As IInterval In Key
                Dim Grown As New List(Of List(Of LeftPrefixEntry))
                Dim Prefixes As List(Of LeftPrefixEntry) = Range_To_LeftPrefixes_32(CUInt(Field.Min), CUInt(Field.Max))
                For Each Head As List(Of LeftPrefixEntry) In Result
                    For Each Prefix As LeftPrefixEntry In Prefixes
                        Grown.Add(New List(Of LeftPrefixEntry)(Head) From {Prefix})
                    Next
                Next
                Result = Grown
            Next
            Return Result
        End Function

        Public Class Permutations
            ''' <summary>
            ''' Every order of the items; the first is the items' own order.
            ''' </summary>
            Public Shared Function Generate(Of T)(Items As List(Of T)) As List(Of List(Of T))
                Dim Result As New List(Of List(Of T))
                If Items.Count = 0 Then
                    Result.Add(New List(Of T))
                    Return Result
                End If
                For I As Integer = 0 To Items.Count - 1
                    Dim Rest As New List(Of T)(Items)
                    Rest.RemoveAt(I)
                    For Each Tail As List(Of T) In Generate(Rest)
                        Tail.Insert(0, Items(I))
                        Result.Add(Tail)
                    Next
                Next
                Return Result
            End Function
        End Class
    End Module
End Namespace
