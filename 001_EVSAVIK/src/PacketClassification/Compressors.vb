Imports PacketClassification.Experimental

Namespace PacketClassification.Lists.Commons
    Partial Public Class SingleMatchFDD(Of T)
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
