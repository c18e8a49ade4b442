Imports PacketClassification.Components

Namespace PacketClassification.Experimental
    ''' <summary>
    ''' Bit swapping and bit merging of ternary rule lists.
    ''' </summary>
    Public Class TernaryClustering(Of T)
        Public Shared Function FindBitSwapPermutation(Rules As List(Of KeyValuePair(Of TCAM256, T)), ByRef Width As Short, Tolerance As Short) As List(Of KeyValuePair(Of List(Of KeyValuePair(Of TCAM256, T)), List(Of Short)))
            Throw New NotImplementedException
        End Function

        Public Shared Function BitSwap(Rules As List(Of KeyValuePair(Of TCAM256, T)), Order As List(Of Short)) As List(Of KeyValuePair(Of TCAM256, T))
            Throw New NotImplementedException
        End Function

        Public Shared Function BitRevert(Rules As List(Of KeyValuePair(Of TCAM256, T)), Order As List(Of Short)) As List(Of KeyValuePair(Of TCAM256, T))
            Throw New NotImplementedException
        End Function

        Public Shared Function Cluster(Rules As List(Of KeyValuePair(Of TCAM256, T)), Comparer As IComparer(Of T)) As List(Of KeyValuePair(Of TCAM256, T))
            Throw New NotImplementedException
        End Function
    End Class

    ''' <summary>
    ''' A one-dimensional first-match list of ternary patterns, each with a color.
    ''' </summary>
    Public Class Ternary_Projected_Line
        Public Sub Add(Item As KeyValuePair(Of TCAM256, Integer))
            Throw New NotImplementedException
        End Sub

        Public ReadOnly Property Number_Of_Colors As Integer
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public Property Cost(Color As Integer) As Integer
            Get
                Throw New NotImplementedException
            End Get
            Set(value As Integer)
                Throw New NotImplementedException
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Bit weaving of a ternary rule list.
    ''' </summary>
    Public Class OnlineBitWeaver(Of T)
        Public Sub New(Rules As List(Of KeyValuePair(Of TCAM256, T)))
            Throw New NotImplementedException
        End Sub

        Public ReadOnly Property Rules As List(Of KeyValuePair(Of TCAM256, T))
            Get
                Throw New NotImplementedException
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
        Public Shared Function MinimumRules(Line As Ternary_Projected_Line, Universe As LeftPrefixEntry) As List(Of Rule)()
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
