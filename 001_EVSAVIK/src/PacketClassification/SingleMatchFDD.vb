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
    End Class
End Namespace
