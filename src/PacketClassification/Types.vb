Imports PacketClassification.Components

Namespace PacketClassification.Experimental
    ''' <summary>
    ''' A closed range of unsigned field values.
    ''' </summary>
    Public Interface IInterval
        ReadOnly Property Min As ULong
        ReadOnly Property Max As ULong
    End Interface

    Public Class Interval
        Implements IInterval

        Private mMin, mMax As ULong

        Public Sub New(Min As ULong, Max As ULong)
            mMin = Min
            mMax = Max
        End Sub

        Public ReadOnly Property Min As ULong Implements IInterval.Min
            Get
                Return mMin
            End Get
        End Property

        Public ReadOnly Property Max As ULong Implements IInterval.Max
            Get
                Return mMax
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A ternary pattern of '0', '1' and '*' of at most 64 characters.
    ''' </summary>
    Public Class TCAM64
        Private Text As String

        Public Sub New(Text As String)
            Me.Text = Text
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>
    ''' A ternary pattern of '0', '1' and '*' of at most 256 characters.
    ''' </summary>
    Public Class TCAM256
        Private Text As String

        Public Sub New(Text As String)
            Me.Text = Text
        End Sub

        Public Sub New(Entry As LeftPrefixEntry)
            Me.Text = Entry.ToString
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class
End Namespace

Namespace PacketClassification.Components
    ''' <summary>
    ''' The prefix bits followed by '*' up to Length characters.
    ''' </summary>
    Public Class LeftPrefixEntry
        Public ReadOnly Prefix As String
        Public ReadOnly Length As UInteger

        Public Sub New(Prefix As String, Length As UInteger)
            Me.Prefix = Prefix
            Me.Length = Length
        End Sub

        Public Overrides Function ToString() As String
            Return Prefix.PadRight(CInt(Length), "*"c)
        End Function
    End Class
End Namespace

Namespace PacketClassification.Lazy
    ''' <summary>
    ''' A payload that can be shared by several owners and copied when one of them changes it.
    ''' </summary>
    Public Interface ILazy(Of T)
        Inherits ICloneable
        Overloads Function Clone(Count As Integer) As T
        ReadOnly Property CloneCount As Integer
        Function Copy(Optional Count As Integer = 0) As T
        Sub Delete(Optional Count As Integer = 1)
        ReadOnly Property IsClone As Boolean
    End Interface
End Namespace

Namespace PacketClassification.Lists
    ''' <summary>
    ''' The values 0 to Max cut into consecutive ranges, each with its payload.
    ''' </summary>
    Public Class RangeList(Of T As Lazy.ILazy(Of T))
        Private Comparer As IEqualityComparer(Of T)
        Private Max As ULong
        Private Ranges As New SortedList(Of ULong, T)

        Public Sub New(Comparer As IEqualityComparer(Of T), Max As ULong, Initial As T)
            Me.Comparer = Comparer
            Me.Max = Max
            Ranges.Add(0UL, Initial)
        End Sub

        ''' <summary>
        ''' Cuts the ranges at the interval's two ends; each new range shares its payload.
        ''' </summary>
        Public Sub Split(Item As Experimental.IInterval)
            Cut(Item.Min)
            If Item.Max < Max Then Cut(Item.Max + 1UL)
        End Sub

        Private Sub Cut(Start As ULong)
            If Start > Max OrElse Ranges.ContainsKey(Start) Then Exit Sub
            Dim Owner As T = Ranges.Values(0)
            For Each Range As KeyValuePair(Of ULong, T) In Ranges
                If Range.Key > Start Then Exit For
                Owner = Range.Value
            Next
            Ranges.Add(Start, Owner.Clone(1))
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return Ranges.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A first-match rule list over interval keys, made by a compressor.
    ''' </summary>
    Public Interface ITable
        ReadOnly Property Id As Integer
        ReadOnly Property Rules As List(Of KeyValuePair(Of List(Of Experimental.IInterval), Object))
    End Interface

    ''' <summary>
    ''' A first-match rule list over one 32-bit ternary pattern a field.
    ''' </summary>
    Public Interface ITTable
        ReadOnly Property Rules As List(Of KeyValuePair(Of List(Of Experimental.TCAM64), Object))
    End Interface

    Public Class Table
        Implements ITable

        Private Shared LastId As Integer
        Private mId As Integer = Threading.Interlocked.Increment(LastId)
        Private mRules As List(Of KeyValuePair(Of List(Of Experimental.IInterval), Object))

        Public Sub New(Rules As List(Of KeyValuePair(Of List(Of Experimental.IInterval), Object)))
            mRules = Rules
        End Sub

        Public ReadOnly Property Id As Integer Implements ITable.Id
            Get
                Return mId
            End Get
        End Property

        Public ReadOnly Property Rules As List(Of KeyValuePair(Of List(Of Experimental.IInterval), Object)) Implements ITable.Rules
            Get
                Return mRules
            End Get
        End Property
    End Class

    Public Class TTable
        Implements ITTable

        Private mRules As List(Of KeyValuePair(Of List(Of Experimental.TCAM64), Object))

        Public Sub New(Rules As List(Of KeyValuePair(Of List(Of Experimental.TCAM64), Object)))
            mRules = Rules
        End Sub

        Public ReadOnly Property Rules As List(Of KeyValuePair(Of List(Of Experimental.TCAM64), Object)) Implements ITTable.Rules
            Get
                Return mRules
            End Get
        End Property
    End Class
End Namespace

Namespace PacketClassification.Lists.Commons
    ''' <summary>
    ''' The one decision of a region.
    ''' </summary>
    Public Class SingleMatch(Of T)
        Public Value As T

        Public Sub New(Value As T)
            Me.Value = Value
        End Sub

        ''' <summary>
        ''' Two SingleMatch are equal when C finds their values equal.
        ''' </summary>
        Public Class Comp(Of C As {IEqualityComparer(Of T), New})
            Implements IEqualityComparer(Of SingleMatch(Of T))

            Private Inner As New C

            Public Overloads Function Equals(x As SingleMatch(Of T), y As SingleMatch(Of T)) As Boolean Implements IEqualityComparer(Of SingleMatch(Of T)).Equals
                Return Inner.Equals(x.Value, y.Value)
            End Function

            Public Overloads Function GetHashCode(obj As SingleMatch(Of T)) As Integer Implements IEqualityComparer(Of SingleMatch(Of T)).GetHashCode
                Return Inner.GetHashCode(obj.Value)
            End Function
        End Class
    End Class
End Namespace
