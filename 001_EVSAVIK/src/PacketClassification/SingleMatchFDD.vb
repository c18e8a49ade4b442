Imports PacketClassification.Experimental

Namespace PacketClassification.Lists.Commons
    ''' <summary>
    ''' A firewall decision diagram: each node tests one field, fields in permutation order, and
    ''' each leaf holds the decision of the first rule that matches its packets.
    ''' </summary>
    Partial Public Class SingleMatchFDD(Of T)
        Public Sub New(Bounds As List(Of IInterval), Permutation As List(Of Integer), Comparer As IEqualityComparer(Of SingleMatch(Of T)))
            Throw New NotImplementedException
        End Sub

        Public ReadOnly Property Bounds As List(Of IInterval)
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public Sub Update(Key As List(Of IInterval), Value As T)
            Throw New NotImplementedException
        End Sub

        Public Sub Compress()
            Throw New NotImplementedException
        End Sub

        Default Public ReadOnly Property Item(Region As List(Of IInterval)) As List(Of KeyValuePair(Of List(Of IInterval), SingleMatch(Of T)))
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public Function NodeInfo(Max As Integer) As List(Of ULong)
            Throw New NotImplementedException
        End Function

        Public Function Compressor(SubTableDepth As Integer) As ITable
            Throw New NotImplementedException
        End Function

        Public Function ACLCompressor(Prefix() As Boolean, Cutoff As Integer) As ITable
            Throw New NotImplementedException
        End Function

        Public Function Razor(Limit As Integer, IncrementalRR As Boolean) As ITable
            Throw New NotImplementedException
        End Function

        Public Function TernaryRazor() As ITTable
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
