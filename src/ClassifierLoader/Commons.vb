Imports System.IO
Imports PacketClassification.Experimental

Namespace ClassifierLoader.Commons
    ''' <summary>
    ''' A named first-match list of rules over the fields, with the bounds of each field.
    ''' </summary>
    Public Class Classifier
        Public Name As String
        Public mFieldNames As List(Of String)
        Public mBounds As List(Of IInterval)
        Public mRules As List(Of KeyValuePair(Of List(Of IInterval), Rule))

        Public ReadOnly Property Bounds As List(Of IInterval)
            Get
                Return mBounds
            End Get
        End Property

        Public ReadOnly Property Rules As List(Of KeyValuePair(Of List(Of IInterval), Rule))
            Get
                Return mRules
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A rule's decision. Color is the decision compared by the algorithms and written back as the
    ''' decision number; Number is the rule's position in its file.
    ''' </summary>
    Public Class Rule
        Public Color As Long
        Private Number As ULong

        Public Sub New(Color As Long, Number As ULong)
            Me.Color = Color
            Me.Number = Number
        End Sub

        Public ReadOnly Property Color_Number As Long
            Get
                Return Color
            End Get
        End Property

        ''' <summary>
        ''' Two rules are equal when they make the same decision.
        ''' </summary>
        Public Class SingleMatchComp
            Implements IEqualityComparer(Of Rule)

            Public Overloads Function Equals(x As Rule, y As Rule) As Boolean Implements IEqualityComparer(Of Rule).Equals
                Return x.Color = y.Color
            End Function

            Public Overloads Function GetHashCode(obj As Rule) As Integer Implements IEqualityComparer(Of Rule).GetHashCode
                Return obj.Color.GetHashCode
            End Function
        End Class
    End Class

    Public Class Loader
        ''' <summary>
        ''' Reads a classifier file: '!' header lines (one may name the column permutation), the
        ''' field names, the bounds, then one rule a line, min:max per field and the decision.
        ''' </summary>
        Public Shared Function Load(Path As String) As List(Of Classifier)
            Dim Permutation As List(Of Integer) = Nothing
            Dim Result As New Classifier With {.Name = Path, .mRules = New List(Of KeyValuePair(Of List(Of IInterval), Rule))}
            For Each Line As String In File.ReadAllLines(Path)
                Line = Line.Trim
                If Line = "" Then Continue For
                If Line.StartsWith("!") Then
                    Dim At As Integer = Line.IndexOf("Permutation")
                    If At >= 0 Then
                        Permutation = New List(Of Integer)
                        For Each Item As String In Line.Substring(Line.IndexOf(":"c, At) + 1).Split(";"c)
                            Permutation.Add(Integer.Parse(Item))
                        Next
                    End If
                ElseIf Result.mFieldNames Is Nothing Then
                    Result.mFieldNames = New List(Of String)(Line.Split(","c))
                ElseIf Result.mBounds Is Nothing Then
                    Result.mBounds = ToIntervals(Line.Split(","c))
                Else
                    Dim Items() As String = Line.Split(","c)
                    Dim Columns As List(Of IInterval) = ToIntervals(Items.Take(Items.Length - 1))
                    Dim Key As New List(Of IInterval)(Columns)
                    If Permutation IsNot Nothing Then
                        ' The writer put field K into column Permutation(K).
                        For K As Integer = 0 To Key.Count - 1
                            Key(K) = Columns(Permutation(K))
                        Next
                    End If
                    Result.mRules.Add(New KeyValuePair(Of List(Of IInterval), Rule)(Key, New Rule(Long.Parse(Items(Items.Length - 1)), CULng(Result.mRules.Count + 1))))
                End If
            Next
            Return New List(Of Classifier) From {Result}
        End Function

        Private Shared Function ToIntervals(Items As IEnumerable(Of String)) As List(Of IInterval)
            Dim Result As New List(Of IInterval)
            For Each Item As String In Items
                Dim Ends() As String = Item.Split(":"c)
                Result.Add(New Interval(ULong.Parse(Ends(0)), ULong.Parse(Ends(1))))
            Next
            Return Result
        End Function
    End Class
End Namespace
