' Runs a command-line tool that loads packet classifiers from files or folders, hands them to a
' chosen subcommand, and writes classifiers or statistics back out. Main registers the subcommands
' with a Parser, and each BasicCommand's Execute parses key=value style arguments, gathers
' classifiers through Get_Classifiers, optionally renumbers decisions, and then calls the
' subclass's Go. Shared helpers work out which field orders (permutations) to try, and serialise
' classifiers in interval or ternary form with each column placed according to that permutation.
' Statistics travel as lists of dictionaries and are read from and written to simple
' comma-separated files.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.IO
Imports ConsoleCommandParser
Imports ClassifierLoader.Commons
Imports PacketClassification
Imports PacketClassification.Experimental
Imports PacketClassification.Components
Imports PacketClassification.Lists
Imports PacketClassification.Algorithms
Imports PacketClassification.Lists.Commons
Imports PacketClassification.Lazy


Namespace MIVORO
Partial Module MIVORO
    ''' <summary>
    ''' Module-wide redundancy-removal instance that compares its items with ObjComp's value rules
    ''' instead of default object equality.
    ''' </summary>
    Private Metered_RR As New RedundacyRemoval(Of Object)(New ObjComp)

    ''' <summary>
    ''' Joins the string form of each element with ":" and then trims the last separator, so {1, 2,
    ''' 3} becomes "1:2:3" and an empty sequence gives "".
    ''' </summary>
    Public Function List2String(Item As IEnumerable) As String
        Dim Builder As New StringBuilder
        Dim Element As Object
        For Each Element In Item
            Builder.Append(Element.ToString & ":")
        Next
        ' Drops the trailing ":" left by the loop; the length guard keeps an empty input from
        ' removing a character that does not exist.
        If Builder.Length > 0 Then Builder.Remove(Builder.Length - 1, 1)
        Return Builder.ToString
    End Function

    ''' <summary>
    ''' Writes one CSV row per dictionary, using the first row's keys sorted alphabetically as the
    ''' column set, so Stats must hold at least one row. Keys that appear only in later rows are not
    ''' written.
    ''' </summary>
    Public Sub Write_To_CSV_File(Out As StreamWriter, Stats As List(Of Dictionary(Of String, Object)), Optional Header As Boolean = True)
        Dim Keys As New List(Of String)(Stats(0).Keys)
        Keys.Sort()
        If Header Then
            Out.WriteLine(String.Join(",", Keys.ToArray))
        End If
        For Each Row As Dictionary(Of String, Object) In Stats
            Dim Fields(Keys.Count - 1) As String
            For I As Integer = 0 To Keys.Count - 1
                Dim Value As Object = Nothing
                If Row.TryGetValue(Keys(I), Value) Then
                    ' Strings are IEnumerable too, so they are excluded here to be written whole
                    ' rather than split into colon-joined characters.
                    If TypeOf Row(Keys(I)) Is IEnumerable And Not TypeOf Row(Keys(I)) Is String Then
                        ' Collection values are packed into a single cell with ":" separators so
                        ' they do not add extra commas to the row.
                        Fields(I) = List2String(DirectCast(Row(Keys(I)), IEnumerable))
                    Else
                        Fields(I) = Row(Keys(I)).ToString
                    End If
                Else
                    ' A row lacking one of the first row's keys still gets an empty cell, which
                    ' keeps every row's column count equal to the header's.
                    Console.Error.WriteLine("Warning key :  " & Keys(I) & " : is missing")
                    Fields(I) = ""
                End If
            Next
            Out.WriteLine(String.Join(",", Fields))
        Next
    End Sub

    ''' <summary>
    ''' Reads a header-first CSV into dictionaries keyed by trimmed header names, storing every
    ''' value as a trimmed String regardless of its content.
    ''' </summary>
    Public Function Read_CSV_From_File(filename As String) As List(Of Dictionary(Of String, Object))
        Dim Values(), Headers() As String
        Dim Result As New List(Of Dictionary(Of String, Object))
        Using Reader As StreamReader = File.OpenText(filename)
            Dim HeaderLine As String = Reader.ReadLine
            Headers = HeaderLine.Split(","c)
            For I As Integer = 0 To Headers.Length - 1
                Headers(I) = Headers(I).Trim
            Next
            While Not Reader.EndOfStream
                Dim Line As String = Reader.ReadLine
                ' Splitting is a plain comma split with no quoting, so a value containing a comma
                ' yields too many fields.
                Values = Line.Split(","c)
                ' Lines whose field count differs from the header's, such as blank lines or lines
                ' with extra commas, are skipped without any warning.
                If Values.Length = Headers.Length Then
                    Dim Row As New Dictionary(Of String, Object)
                    For J As Integer = 0 To Headers.Length - 1
                        Row.Add(Headers(J), Values(J).Trim)
                    Next
                    Result.Add(Row)
                End If
            End While
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Loads every classifier that Loader finds in the single named file.
    ''' </summary>
    Public Function Get_Filename(Item As String) As List(Of Classifier)
        Return Loader.Load(Item)
    End Function

    ''' <summary>
    ''' Loads classifiers from each "*.txt" file directly inside the folder and concatenates them
    ''' into one list.
    ''' </summary>
    Public Function Get_Directory(Item As String) As List(Of Classifier)
        Dim Files() As FileInfo
        Dim Result As New List(Of Classifier)
        Dim Folder As DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(Item)
        Files = Folder.GetFiles("*.txt")
        For Each FileItem As FileInfo In Files
            Result.AddRange(Loader.Load(FileItem.FullName))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The "file" and "directory" options can both be given; the file's classifiers then come
    ''' first, followed by the folder's. With neither option the list is empty.
    ''' </summary>
    Public Function Get_Classifiers(Parse As Dictionary(Of String, String)) As List(Of Classifier)
        Dim Value As String
        Dim Result As New List(Of Classifier)
        Value = ""
        If Parse.TryGetValue("file", Value) Then
            Result.AddRange(Get_Filename(Value))
        End If
        If Parse.TryGetValue("directory", Value) Then
            Result.AddRange(Get_Directory(Value))
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns the "stats" option, or "" when it is absent.
    ''' </summary>
    Public Function Get_Stats(Parse As Dictionary(Of String, String)) As String
        Dim Value As String = ""
        If Not Parse.TryGetValue("stats", Value) Then
            Value = ""
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Returns the "results" option, or "" when it is absent.
    ''' </summary>
    Public Function Get_Results(Parse As Dictionary(Of String, String)) As String
        Dim Value As String = ""
        If Not Parse.TryGetValue("results", Value) Then
            Value = ""
        End If
        Return Value
    End Function

    ''' <summary>
    ''' True when the pattern contains at least one "*" and has exactly one character per field, so
    ''' it can be read as a per-position permutation template.
    ''' </summary>
    Public Function Star_String(Item As String, Size As Integer) As Boolean
        Return Item.Contains("*") And Item.Length = Size
    End Function

    ''' <summary>
    ''' Turns the "permutation" option into one or more field orders, each a list of field indexes
    ''' 0..n-1. "any" (the default) yields one order ranked by field complexity, "all" yields every
    ''' n! ordering, a starred pattern yields the orderings matching its fixed positions, and any
    ''' other text is read as a literal order.
    ''' </summary>
    Public Function Get_Permutations(Parse As Dictionary(Of String, String), SampleClassifier As Classifier) As List(Of List(Of Integer))
        Dim Result As List(Of List(Of Integer))
        Dim Mode As String = "any"
        Result = New List(Of List(Of Integer))
        If Not Parse.TryGetValue("permutation", Mode) Then
            Mode = "any"
        End If
        If Mode = "any" Then
            Dim FieldCount As Integer = SampleClassifier.Bounds.Count
            ' One RangeList per field spanning up to that field's upper bound; LazyInt is a
            ' stateless payload, so only the split points matter here.
            Dim Ranges(FieldCount - 1) As RangeList(Of LazyInt)
            For I As Integer = 0 To FieldCount - 1
                Ranges(I) = New RangeList(Of LazyInt)(New LazyIntComp, SampleClassifier.Bounds(I).Max, New LazyInt)
            Next
            For Each Entry As KeyValuePair(Of List(Of IInterval), Rule) In SampleClassifier.Rules
                For I As Integer = 0 To FieldCount - 1
                    ' Splits each field's range at every rule's interval on that field, so
                    ' afterwards Size reflects how many distinct pieces the rules cut that field
                    ' into.
                    Ranges(I).Split(Entry.Key(I))
                Next
            Next
            Dim Sizes As New List(Of KeyValuePair(Of Integer, Integer))
            For I As Integer = 0 To FieldCount - 1
                Sizes.Add(New KeyValuePair(Of Integer, Integer)(I, Ranges(I).Size))
            Next
            ' Sorts fields by piece count, smallest first; List.Sort is not stable, so fields with
            ' equal counts may appear in either order.
            Sizes.Sort(New IntIntComp)
            Dim Order As New List(Of Integer)
            For I As Integer = 0 To SampleClassifier.Bounds.Count - 1
                ' Keeps only the field indexes, so fields with fewer distinct ranges come earlier
                ' in the resulting order.
                Order.Add(Sizes(I).Key)
            Next
            Result.Add(Order)
        ElseIf Mode = "all" Then
            Dim Fields As New List(Of Integer)
            For I As Integer = 0 To SampleClassifier.Bounds.Count - 1
                Fields.Add(I)
            Next
            ' Returns every ordering of 0..n-1, which for 5 fields already means 120 lists.
            Result = Permutations.Generate(Fields)
        ElseIf Star_String(Mode, SampleClassifier.Bounds.Count) Then
            Dim Fields As New List(Of Integer)
            For I As Integer = 0 To SampleClassifier.Bounds.Count - 1
                Fields.Add(I)
            Next
            ' Starred patterns are matched by filtering the full permutation set, so the cost
            ' still grows as n!.
            Dim AllPermutations As List(Of List(Of Integer)) = Permutations.Generate(Fields)
            Fields = New List(Of Integer)
            For I As Integer = 0 To Mode.Length - 1
                Dim Digit As String = Mode.Substring(I, 1)
                If Digit <> "*" Then
                    ' Each character is a single hex digit, which lets one character name any of
                    ' fields 0 to 15.
                    Fields.Add(Integer.Parse(Digit, Globalization.NumberStyles.AllowHexSpecifier))
                Else
                    Fields.Add(-1)
                End If
            Next
            For Each Candidate As List(Of Integer) In AllPermutations
                Dim Match As Boolean = True
                For I As Integer = 0 To Candidate.Count - 1
                    ' A -1 slot ("*") accepts any field; a fixed slot must match exactly. With 3
                    ' fields, "2**" keeps [2,0,1] and [2,1,0].
                    If Fields(I) > -1 And Not Candidate(I) = Fields(I) Then
                        Match = False
                        Exit For
                    End If
                Next
                If Match Then
                    Result.Add(Candidate)
                End If
            Next
        Else
            Dim Order As New List(Of Integer)
            For I As Integer = 0 To Mode.Length - 1
                ' Literal order, one hex digit per position, so "210" gives [2,1,0]. The digits
                ' are not checked for forming a valid permutation.
                Order.Add(Integer.Parse(Mode.Substring(I, 1), Globalization.NumberStyles.AllowHexSpecifier))
            Next
            Result.Add(Order)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Formats an interval as "min:max" with surrounding whitespace removed.
    ''' </summary>
    Private Function Int2Str(item As IInterval) As String
        Return item.Min.ToString.Trim & ":" & item.Max.ToString.Trim
    End Function

    ''' <summary>
    ''' Writes an interval classifier: a header line carrying the permutation joined with ";", the
    ''' field names, the field bounds, and then one line per rule ending in its decision number or
    ''' "Null".
    ''' </summary>
    Private Sub WCF(Out As StreamWriter, output As Classifier, Permutation As List(Of Integer))
        Dim Fields, Items As List(Of String)
        Dim Order As New List(Of String)(Permutation.Count)
        For Each Position As Integer In Permutation
            Order.Add(Position.ToString)
        Next
        Out.WriteLine("! VELDATIX Standard Classifier format version 2 Permutation : " & Join(Order.ToArray, ";"))
        Out.WriteLine(Join(output.mFieldNames.ToArray, ","))
        Fields = New List(Of String)
        For Each Bound As IInterval In output.mBounds
            Fields.Add(Int2Str(Bound))
        Next
        Out.WriteLine(Join(Fields.ToArray, ","))
        For Each Entry As KeyValuePair(Of List(Of IInterval), Rule) In output.mRules
            Items = New List(Of String)
            For Each Interval As IInterval In Entry.Key
                Items.Add(Int2Str(Interval))
            Next
            ' Copying Items first gives Fields the correct length before the values are scattered
            ' into their permuted positions.
            Fields = New List(Of String)(Items)
            For K As Integer = 0 To Fields.Count - 1
                ' Rule interval K is written to column Permutation(K). With permutation [2,0,1]
                ' and intervals [a,b,c], the line reads b,c,a, so Permutation must cover every
                ' index 0..n-1.
                Fields(Permutation(K)) = Items(K)
            Next
            If Entry.Value IsNot Nothing Then
                Fields.Add(Entry.Value.Color_Number.ToString)
            Else
                Fields.Add("Null")
            End If
            Out.WriteLine(Join(Fields.ToArray, ","))
        Next
    End Sub

    ''' <summary>
    ''' Ternary counterpart for 64-bit entries: the bounds line becomes one "*" per field, and each
    ''' rule's TCAM64 strings are placed by the same permutation scatter.
    ''' </summary>
    Private Sub WCF(Out As StreamWriter, output As List(Of KeyValuePair(Of List(Of TCAM64), Rule)), mfieldnames As List(Of String), Permutation As List(Of Integer))
        Dim Fields, Items As List(Of String)
        Dim Order As New List(Of String)(Permutation.Count)
        For Each Position As Integer In Permutation
            Order.Add(Position.ToString)
        Next
        Out.WriteLine("! VELDATIX Standard Ternary Classifier format version 2 Permutation : " & Join(Order.ToArray, ";"))
        Out.WriteLine(Join(mfieldnames.ToArray, ","))
        Fields = New List(Of String)
        Items = New List(Of String)
        For Each FieldName As String In mfieldnames
            Fields.Add("*")
        Next
        Out.WriteLine(Join(Fields.ToArray, ","))
        For Each Entry As KeyValuePair(Of List(Of TCAM64), Rule) In output
            Items = New List(Of String)
            For Each Ternary As TCAM64 In Entry.Key
                Items.Add(Ternary.ToString)
            Next
            Fields = New List(Of String)(Items)
            ' Same scatter as the interval writer: entry K lands in column Permutation(K).
            For K As Integer = 0 To Fields.Count - 1
                Fields(Permutation(K)) = Items(K)
            Next
            If Entry.Value IsNot Nothing Then
                Fields.Add(Entry.Value.Color_Number.ToString)
            Else
                Fields.Add("Null")
            End If
            Out.WriteLine(Join(Fields.ToArray, ","))
        Next
    End Sub

    ''' <summary>
    ''' Identical to the TCAM64 writer except that each entry is a TCAM256 value.
    ''' </summary>
    Private Sub WCF(Out As StreamWriter, output As List(Of KeyValuePair(Of List(Of TCAM256), Rule)), mfieldnames As List(Of String), Permutation As List(Of Integer))
        Dim Fields, Items As List(Of String)
        Dim Order As New List(Of String)(Permutation.Count)
        For Each Position As Integer In Permutation
            Order.Add(Position.ToString)
        Next
        Out.WriteLine("! VELDATIX Standard Ternary Classifier format version 2 Permutation : " & Join(Order.ToArray, ";"))
        Out.WriteLine(Join(mfieldnames.ToArray, ","))
        Fields = New List(Of String)
        Items = New List(Of String)
        For Each FieldName As String In mfieldnames
            Fields.Add("*")
        Next
        Out.WriteLine(Join(Fields.ToArray, ","))
        For Each Entry As KeyValuePair(Of List(Of TCAM256), Rule) In output
            Items = New List(Of String)
            For Each Ternary As TCAM256 In Entry.Key
                Items.Add(Ternary.ToString)
            Next
            Fields = New List(Of String)(Items)
            For K As Integer = 0 To Fields.Count - 1
                Fields(Permutation(K)) = Items(K)
            Next
            If Entry.Value IsNot Nothing Then
                Fields.Add(Entry.Value.Color_Number.ToString)
            Else
                Fields.Add("Null")
            End If
            Out.WriteLine(Join(Fields.ToArray, ","))
        Next
    End Sub

    ''' <summary>
    ''' An empty file name sends the classifier to standard output; otherwise the file is created,
    ''' replacing any existing one. The Using block flushes the writer before returning.
    ''' </summary>
    Private Sub Write_Classifier_to_File(Filename As String, Output As Classifier, Permutation As List(Of Integer))
        If Filename <> "" Then
            Using Writer As StreamWriter = File.CreateText(Filename)
                WCF(Writer, Output, Permutation)
            End Using
        Else
            Using Writer As New StreamWriter(Console.OpenStandardOutput)
                WCF(Writer, Output, Permutation)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Writes the 64-bit ternary form either to the named file or, when the name is empty, to
    ''' standard output.
    ''' </summary>
    Private Sub Write_Classifier_to_File(Filename As String, output As List(Of KeyValuePair(Of List(Of TCAM64), Rule)), mfieldnames As List(Of String), Permutation As List(Of Integer))
        If Filename <> "" Then
            Using Writer As StreamWriter = File.CreateText(Filename)
                WCF(Writer, output, mfieldnames, Permutation)
            End Using
        Else
            Using Writer As New StreamWriter(Console.OpenStandardOutput)
                WCF(Writer, output, mfieldnames, Permutation)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Writes the 256-bit ternary form either to the named file or, when the name is empty, to
    ''' standard output.
    ''' </summary>
    Private Sub Write_Classifier_to_File(Filename As String, output As List(Of KeyValuePair(Of List(Of TCAM256), Rule)), mfieldnames As List(Of String), Permutation As List(Of Integer))
        If Filename <> "" Then
            Using Writer As StreamWriter = File.CreateText(Filename)
                WCF(Writer, output, mfieldnames, Permutation)
            End Using
        Else
            Using Writer As New StreamWriter(Console.OpenStandardOutput)
                WCF(Writer, output, mfieldnames, Permutation)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Wraps a rule list into a Classifier that takes its field names and bounds from Base.
    ''' </summary>
    Private Function To_Classifier(Item As List(Of KeyValuePair(Of List(Of IInterval), Rule)), Base As Classifier) As Classifier
        Return New Classifier With {.mRules = Item, .mFieldNames = Base.mFieldNames, .mBounds = Base.mBounds}
    End Function

    ''' <summary>
    ''' Equality used by the module's redundancy remover: Integers, Longs and Strings compare by
    ''' value, ITable values by Id, and SingleMatch results by rule color. Any other pair is equal
    ''' only when both are the same reference.
    ''' </summary>
    Private Class ObjComp
        Implements IEqualityComparer(Of Object)
        Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            If Object.ReferenceEquals(x, y) Then
                Return True
            ElseIf x Is Nothing Or y Is Nothing Then
                Return False
            ElseIf TypeOf (x) Is Integer And TypeOf (y) Is Integer Then
                Return DirectCast(x, Integer) = DirectCast((y), Integer)
            ElseIf TypeOf (x) Is Long And TypeOf (y) Is Long Then
                Return DirectCast(x, Long) = DirectCast((y), Long)
            ElseIf TypeOf (x) Is String And TypeOf (y) Is String Then
                Return DirectCast(x, String) = DirectCast((y), String)
            ElseIf TypeOf (x) Is ITable And TypeOf (y) Is ITable Then
                Return DirectCast(x, ITable).Id = DirectCast((y), ITable).Id
            ElseIf TypeOf (x) Is SingleMatch(Of Rule) And TypeOf (y) Is SingleMatch(Of Rule) Then
                Return DirectCast(x, SingleMatch(Of Rule)).Value.Color = DirectCast((y), SingleMatch(Of Rule)).Value.Color
            End If
            Return False
        End Function

        Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            ' Nothing hashes to 0, which is consistent with Equals treating two Nothing values as
            ' equal.
            If obj Is Nothing Then Return 0
            Return obj.GetHashCode
        End Function


    End Class

    ''' <summary>
    ''' Plain numeric comparers for Integer and Long, with Rules ordered by their Color.
    ''' </summary>
    Private Class IntComp
        Implements IEqualityComparer(Of Integer), IEqualityComparer(Of Long), IComparer(Of Integer), IComparer(Of Long), IComparer(Of Rule)
        Public Overloads Function Equals(x As Integer, y As Integer) As Boolean Implements IEqualityComparer(Of Integer).Equals
            Return x = y
        End Function

        Public Overloads Function GetHashCode(obj As Integer) As Integer Implements IEqualityComparer(Of Integer).GetHashCode
            Return obj.GetHashCode
        End Function

        Public Function Equals2(x As Long, y As Long) As Boolean Implements IEqualityComparer(Of Long).Equals
            Return x = y
        End Function

        Public Function GetHashCode2(obj As Long) As Integer Implements IEqualityComparer(Of Long).GetHashCode
            Return obj.GetHashCode
        End Function

        Public Function Compare(x As Integer, y As Integer) As Integer Implements IComparer(Of Integer).Compare
            Return x.CompareTo(y)
        End Function

        Public Function Compare1(x As Long, y As Long) As Integer Implements IComparer(Of Long).Compare
            Return x.CompareTo(y)
        End Function

        Public Function Compare2(x As Rule, y As Rule) As Integer Implements IComparer(Of Rule).Compare
            Return x.Color.CompareTo(y.Color)
        End Function
    End Class

    ''' <summary>
    ''' Placeholder payload for RangeList carrying no data: cloning returns the same instance,
    ''' copying returns a fresh one, and deletion does nothing.
    ''' </summary>
    Private Class LazyInt
        Implements ILazy(Of LazyInt)

        Public Function Clone(Count As Integer) As LazyInt Implements ILazy(Of LazyInt).Clone
            Return Me
        End Function

        Public ReadOnly Property CloneCount As Integer Implements ILazy(Of LazyInt).CloneCount
            Get
                Return 1
            End Get
        End Property

        Public Function Copy(Optional Count As Integer = 0) As LazyInt Implements ILazy(Of LazyInt).Copy
            Return New LazyInt
        End Function

        Public Sub Delete(Optional Count As Integer = 1) Implements ILazy(Of LazyInt).Delete

        End Sub

        Public ReadOnly Property IsClone As Boolean Implements ILazy(Of LazyInt).IsClone
            Get
                Return False
            End Get
        End Property

        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Treats every LazyInt as equal with the same hash, so no payload ever differs from another.
    ''' </summary>
    Private Class LazyIntComp
        Implements IEqualityComparer(Of LazyInt)

        Public Overloads Function Equals(x As LazyInt, y As LazyInt) As Boolean Implements IEqualityComparer(Of LazyInt).Equals
            Return True
        End Function

        Public Overloads Function GetHashCode(obj As LazyInt) As Integer Implements IEqualityComparer(Of LazyInt).GetHashCode
            Return 0
        End Function

    End Class

    ''' <summary>
    ''' Orders (field index, count) pairs by the count, smallest first.
    ''' </summary>
    Private Class IntIntComp
        Implements IComparer(Of KeyValuePair(Of Integer, Integer))

        Public Function Compare(x As KeyValuePair(Of Integer, Integer), y As KeyValuePair(Of Integer, Integer)) As Integer Implements IComparer(Of KeyValuePair(Of Integer, Integer)).Compare
            Return x.Value.CompareTo(y.Value)
        End Function
    End Class

    Public Class Verify
        ''' <summary>
        ''' Builds a decision diagram from each rule list, using the same bounds and field order,
        ''' then checks that B gives the same color as A across each segment of A. The result is
        ''' True when a difference is found and False when both classify identically.
        ''' </summary>
        Public Shared Function Semantics(First As List(Of KeyValuePair(Of List(Of IInterval), Rule)), Second As List(Of KeyValuePair(Of List(Of IInterval), Rule)), Permutation As List(Of Integer), Bounds As List(Of IInterval)) As Boolean
            Dim A As New SingleMatchFDD(Of Rule)(Bounds, Permutation, New SingleMatch(Of Rule).Comp(Of Rule.SingleMatchComp))
            Dim B As New SingleMatchFDD(Of Rule)(Bounds, Permutation, New SingleMatch(Of Rule).Comp(Of Rule.SingleMatchComp))
            ' Rules are inserted in list order, so each list's order determines which rule decides
            ' where rules overlap.
            For Each R In First
                A.Update(R.Key, R.Value)
            Next

            For Each R In Second
                B.Update(R.Key, R.Value)
            Next
            Dim Fail As Boolean = False
            For Each Segment In A(A.Bounds)
                ' Stops scanning A's segments as soon as an inner loop has recorded a mismatch.
                If Fail Then
                    Exit For
                End If
                ' Looks up only the part of B that lies under A's current segment, so every point
                ' in A's bounds is compared once.
                For Each SegmentB In B(Segment.Key)
                    If Not SegmentB.Value.Value.Color = Segment.Value.Value.Color Then
                        Fail = True
                        Exit For
                    End If
                Next
            Next
            Return Fail
        End Function
    End Class

    Public MustInherit Class BasicCommand
        Inherits Parser.Command

        ''' <summary>
        ''' Renumbers each classifier's decision colors densely from 0 in order of first appearance,
        ''' so colors 7,3,7,9 become 0,1,0,2. The Rule objects are changed in place.
        ''' </summary>
        Private Sub RemapDecisions(Item As Classifier)
            Dim Map As New Dictionary(Of Long, Long)
            Dim data As Long = 0
            For Each Rule In Item.Rules
                Dim V As Long = Rule.Value.Color
                ' V's starting value is only a placeholder, because TryGetValue overwrites it
                ' whenever the color has been seen before.
                If Map.TryGetValue(Rule.Value.Color, V) Then
                    Rule.Value.Color = V
                Else
                    Map.Add(Rule.Value.Color, data)
                    Rule.Value.Color = data
                    data += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Shows help when called with no arguments. Otherwise it parses the options, loads the
        ''' classifiers, optionally remaps their decisions, and calls Go only if at least one
        ''' classifier was loaded.
        ''' </summary>
        Public Sub Execute(ByVal Args() As String)
            Dim ArgCount As Integer = Args.Length
            If ArgCount = 0 Then
                Console.WriteLine(Me.HelpString)
                Exit Sub
            End If

            Dim Parse As Dictionary(Of String, String) = Helper.DictionaryParse(Args)

            Dim Input = Get_Classifiers(Parse)
            Dim m As String = ""
            Dim Remap As Boolean = False
            ' "remapd" must be a text Boolean.Parse accepts ("true" or "false", case-insensitive);
            ' any other value throws a FormatException.
            If Parse.TryGetValue("remapd", m) Then Remap = Boolean.Parse(m)
            For Each classi In Input
                ' Remapping runs before Go, so a subcommand always sees the renumbered colors when
                ' the option is on.
                If Remap Then RemapDecisions(classi)
            Next
            If Input.Count > 0 Then
                Go(Parse, Input)
            Else
                Console.Error.WriteLine("No Input")

            End If


        End Sub

        ''' <summary>
        ''' Performs the subcommand's work on the non-empty list of loaded classifiers, using the
        ''' parsed options.
        ''' </summary>
        Public MustOverride Sub Go(ByVal Parse As Dictionary(Of String, String), ByVal Input As List(Of Classifier))

        Public MustOverride ReadOnly Property HelpString As String

        Public MustOverride ReadOnly Property Flag As String

    End Class

    ''' <summary>
    ''' Registers the help command under both "" and "help", plus every subcommand, and then
    ''' dispatches the arguments.
    ''' </summary>
    Public Sub Main(ByVal args() As String)

        Dim RootParse As New Parser()
        RootParse.Add(New Help_Command("Systematic Classifiers Application : Performs various packet classifier functions.", RootParse), {"", "help"})
        RootParse.Add(New FirewallCompressor)
        RootParse.Add(New RedundancyRemoval)
        RootParse.Add(New TernaryRazor)
        RootParse.Add(New Razor)
        RootParse.Add(New BitSwapAndCluster)
        RootParse.Add(New ACLCompressor)
        RootParse.Add(New DirectExpansion)
        Try
            RootParse.Execute(args)
        Catch e As ApplicationException When e.Message = "Command not recognized"
            Console.WriteLine(e.Message)
        End Try
    End Sub

End Module
End Namespace
