' Harness.Run swaps the console's writers for the whole process, so test classes must not run
' at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs mivoro's Main in a fresh folder and evaluates classifiers packet by packet.
''' </summary>
Public Class Harness
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "mivoro-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "out"))
    End Sub

    Public Function Write(Name As String, ParamArray Lines() As String) As String
        Dim FullName As String = Path.Combine(Folder, Name)
        File.WriteAllLines(FullName, Lines)
        Return FullName
    End Function

    ''' <summary>
    ''' Runs Main with the arguments, where "@" stands for this folder, and returns what it wrote
    ''' to the console's writers.
    ''' </summary>
    Public Function Run(ParamArray Args() As String) As String
        Dim Output As New StringWriter, Errors As New StringWriter
        Dim OldOut As TextWriter = Console.Out, OldError As TextWriter = Console.Error
        Console.SetOut(Output)
        Console.SetError(Errors)
        Try
            MIVORO.MIVORO.Main(Args.Select(Function(A) A.Replace("@", Folder)).ToArray)
        Finally
            Console.SetOut(OldOut)
            Console.SetError(OldError)
        End Try
        Return Output.ToString & Errors.ToString
    End Function

    Public Function Stats(Optional Name As String = "s.csv") As List(Of Dictionary(Of String, Object))
        Return MIVORO.MIVORO.Read_CSV_From_File(Path.Combine(Folder, Name))
    End Function

    Public Function Load(Name As String) As Classifier
        Return Loader.Load(Path.Combine(Folder, Name))(0)
    End Function

    ''' <summary>
    ''' The decision of the first rule matching the packet, or -1 when none matches.
    ''' </summary>
    Public Shared Function Decide(Item As Classifier, Packet() As ULong) As Long
        For Each R In Item.Rules
            If Enumerable.Range(0, Packet.Length).All(Function(F) R.Key(F).Min <= Packet(F) AndAlso Packet(F) <= R.Key(F).Max) Then Return R.Value.Color
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The decision of the first ternary pattern matching the packet's fields as 32-bit strings.
    ''' </summary>
    Public Shared Function DecideTernary(Patterns As List(Of KeyValuePair(Of String, Long)), Packet() As ULong) As Long
        Dim Bits As String = String.Concat(Packet.Select(Function(V) Convert.ToString(CLng(V), 2).PadLeft(32, "0"c)))
        For Each R In Patterns
            If Enumerable.Range(0, Bits.Length).All(Function(I) R.Key(I) = "*"c OrElse R.Key(I) = Bits(I)) Then Return R.Value
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The rules of a ternary classifier file, each with its fields' patterns joined.
    ''' </summary>
    Public Function LoadTernary(Name As String) As List(Of KeyValuePair(Of String, Long))
        Return File.ReadAllLines(Path.Combine(Folder, Name)).Skip(3).Select(Function(L) L.Split(","c)).Select(Function(C) New KeyValuePair(Of String, Long)(String.Concat(C.Take(C.Length - 1)), Long.Parse(C.Last))).ToList
    End Function

    ''' <summary>
    ''' Every packet inside the bounds.
    ''' </summary>
    Public Shared Iterator Function Packets(Bounds As List(Of IInterval)) As IEnumerable(Of ULong())
        Dim Packet(Bounds.Count - 1) As ULong
        For F As Integer = 0 To Bounds.Count - 1
            Packet(F) = Bounds(F).Min
        Next
        Do
            Yield CType(Packet.Clone, ULong())
            Dim F As Integer = Bounds.Count - 1
            While F >= 0 AndAlso Packet(F) = Bounds(F).Max
                Packet(F) = Bounds(F).Min
                F -= 1
            End While
            If F < 0 Then Exit Function
            Packet(F) += 1UL
        Loop
    End Function

    ''' <summary>
    ''' Asserts that the two classifiers decide every packet of the first one's bounds alike.
    ''' </summary>
    Public Shared Sub AssertSame(Expected As Classifier, Actual As Classifier)
        For Each Packet In Packets(Expected.Bounds)
            Assert.Equal(Decide(Expected, Packet), Decide(Actual, Packet))
        Next
    End Sub
End Class
