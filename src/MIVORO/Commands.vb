' Provides command-line commands that compress or reduce packet classifiers. Each command runs its
' work on every input classifier under every field permutation and collects one statistics row per
' run. Each class is a BasicCommand with a Flag, a HelpString and a Go entry point. Go reads
' options from the parsed key/value dictionary, calls the class's shared worker, adds the
' classifier name and permutation digits to the returned dictionary, and finally writes all rows
' as CSV to the stats file or standard output. The workers follow two patterns: build a
' SingleMatchFDD from the rules, reduce it with Compress and run one of its compressors, or
' prefix-expand rules into ternary entries. Several workers share RedundancyRemoval.RRClass, and
' some commands can resume from a recovered CSV by skipping as many runs as it already holds.
Imports System.IO
Imports ClassifierLoader.Commons

Namespace MIVORO
Partial Module MIVORO
    ''' <summary>
    ''' Command FC: compresses each classifier with the FDD's Compressor and compares that result
    ''' with plain redundancy removal of the original rules, keeping the smaller list unless force
    ''' is set.
    ''' </summary>
    Public Class FirewallCompressor
        Inherits BasicCommand

        ''' <summary>
        ''' Builds an FDD over Item.Bounds in the given field order, inserts every rule, reduces it
        ''' and runs Compressor(SubTableDepth); separately runs Metered_RR.Remove on the original
        ''' rules. Output is overwritten with whichever list wins the size check, unwrapped into
        ''' Rule values, while the returned dictionary holds rule counts and stage timings.
        ''' Timestamps are DateTime ticks of 100 ns each, so every difference is multiplied by 100
        ''' to give nanoseconds: a stage spanning 37 ticks is recorded as 3700.
        ''' </summary>
        Public Shared Function Compressor(ByVal Item As ClassifierLoader.Commons.Classifier, ByVal Permutation As List(Of Integer), ByRef Output As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), ClassifierLoader.Commons.Rule)), Optional ByVal verbose As Boolean = False, Optional ByVal force As Boolean = False, Optional ByVal SubTableDepth As Integer = 1) As Dictionary(Of String, Object)
            Dim Implemental_FDD As PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule)
            Dim RR_Output As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object))
            Dim Output_Meta As New Dictionary(Of String, Object)

            'Covert the Rules to the option rules type.
            Dim OptionRules As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object))(Item.Rules.Count)
            ' OptionRules keeps the same interval keys with each Rule boxed as Object, the element
            ' type Metered_RR.Remove takes and returns. It is reduced only later, so the FDD below
            ' is fed from Item.Rules, not from a reduced list.
            For Each KVP As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                OptionRules.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object)(KVP.Key, KVP.Value))
            Next

            If verbose = True Then
                Console.Error.WriteLine("Building FDD")
            End If

            'Build the FDD
            Dim FDDBuildStart As Long = Now.Ticks
            ' The diagram is keyed on the classifier bounds and visits fields in Permutation
            ' order. Values later read back from it are SingleMatch(Of Rule) wrappers, which is
            ' why compressor output has to be unwrapped through .Value further down.
            Implemental_FDD = New PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule)(Item.Bounds, Permutation, New PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule).Comp(Of ClassifierLoader.Commons.Rule.SingleMatchComp))
            ' Rules are inserted in list order, rule 0 first, and every index from 0 to Count - 1
            ' is visited; an empty rule list leaves the FDD as constructed.
            For rIndex As Integer = 0 To Item.Rules.Count - 1 Step 1 'Bug Alert!!! for some reason the foreach statement seemed to be skipping the last rule.
                Dim R As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) = Item.Rules(rIndex)
                Implemental_FDD.Update(R.Key, R.Value)
            Next

            'Reduce the FDD
            If verbose = True Then
                Console.Error.WriteLine("Reducing FDD")
            End If
            Dim FDDCompressStart As Long = Now.Ticks
            ' Compress returns nothing and acts on Implemental_FDD itself, so the Compressor call
            ' below runs on the reduced diagram; swapping the two calls would also shift the time
            ' split between Time.ns.FDD.Compress and Time.ns.FDD.Compressor.
            Implemental_FDD.Compress()


            'Run the compression algoritm
            If verbose = True Then
                Console.Error.WriteLine("Running Compressor")
            End If
            Dim FDDCompressorStart As Long = Now.Ticks
            ' SubTableDepth comes from the subtabledepth option (default 1) and is passed through
            ' unchanged; the result is an ITable whose Rules list holds interval keys with
            ' SingleMatch values.
            Dim CompressorResults As PacketClassification.Lists.ITable = Implemental_FDD.Compressor(SubTableDepth)
            Dim FDDCompressorEnd As Long = Now.Ticks

            If verbose = True Then
                Console.Error.WriteLine("Compressor RR")
            End If
            ' RR_Output begins as the compressor's rule list and may be swapped for OptionRules in
            ' the size check below.
            RR_Output = CompressorResults.Rules
            Dim CompressorRRStart As Long = Now.Ticks

            If verbose = True Then
                Console.Error.WriteLine("Original RR")
            End If
            'Reduce the optionRules.
            OptionRules = Metered_RR.Remove(OptionRules, False, Nothing, False, False)
            Dim RREnd As Long = Now.Ticks

            'Run Constraints.            
            Dim UseRR As Boolean = False
            ' Every run adds the same four count keys and five time keys, so all FC rows share one
            ' CSV column set before Go appends Classifier and Permutation.
            Output_Meta.Add("Rules.Original", Item.Rules.Count)
            Output_Meta.Add("Rules.Compressor", CompressorResults.Rules.Count)
            Output_Meta.Add("Rules.Compressor.RR", RR_Output.Count)
            Output_Meta.Add("Rules.RR", OptionRules.Count)

            Output_Meta.Add("Time.ns.FDD.Build", (FDDCompressStart - FDDBuildStart) * 100)
            Output_Meta.Add("Time.ns.FDD.Compress", (FDDCompressorStart - FDDCompressStart) * 100)
            Output_Meta.Add("Time.ns.FDD.Compressor", (FDDCompressorEnd - FDDCompressorStart) * 100)
            Output_Meta.Add("Time.ns.Compressor.RR", (CompressorRRStart - FDDCompressorEnd) * 100)
            ' Time.ns.RR covers the Metered_RR.Remove call on the original rules, from
            ' CompressorRRStart to RREnd.
            Output_Meta.Add("Time.ns.RR", (RREnd - CompressorRRStart) * 100)

            'Evaluate the Constraints
            If OptionRules.Count < RR_Output.Count And (Not force) Then
                RR_Output = OptionRules
                UseRR = True
            End If

            If UseRR And verbose Then
                Console.Error.WriteLine("Using RR instead.")
            End If

            ' Output is rebuilt with room for the winning list. Compressor entries hold
            ' SingleMatch wrappers whose Value is the Rule, while RR entries carry the value as it
            ' was boxed from Item.Rules, so UseRR decides how each value becomes a Rule again;
            ' taking the wrong branch would fail the cast at run time.
            Output = New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))(RR_Output.Count)
            For Each KVP As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object) In RR_Output
                Dim R As Rule
                If Not UseRR Then
                    R = CType(KVP.Value, PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule)).Value
                Else
                    R = KVP.Value
                End If
                Output.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule)(KVP.Key, R))
            Next

            ' Only statistics are returned; the rules themselves travel back through the ByRef
            ' Output.
            Return Output_Meta
        End Function

        ''' <summary>
        ''' Returns FC, the command name used in the help example.
        ''' </summary>
        Public Overrides ReadOnly Property Flag() As String
            Get
                Return "FC"
            End Get
        End Property

        ''' <summary>
        ''' Reads the options, then for each classifier and each permutation from Get_Permutations
        ''' calls Compressor, appends its stats row and optionally writes the compressed classifier;
        ''' all rows are written once at the end. Boolean options go through Boolean.Parse, so a
        ''' value other than true or false in any letter case throws, and subtabledepth must parse
        ''' as an integer.
        ''' </summary>
        Public Overrides Sub Go(ByVal Parse As System.Collections.Generic.Dictionary(Of String, String), ByVal Input As System.Collections.Generic.List(Of ClassifierLoader.Commons.Classifier))
            Dim StatisticsFile As String = Get_Stats(Parse)
            Dim ResultsFile As String = Get_Results(Parse)

            'Initialize the Counter
            Dim Counter As Integer = 0

            'Open the stats file.
            Dim Stats_Output As New List(Of Dictionary(Of String, Object))
            ' sData is reused as the out argument of every TryGetValue below and is only read
            ' right after a successful lookup.
            Dim sData As String = ""
            Dim Output As Boolean = False
            ' output defaults to False, so result files are written only when output=true is
            ' given.
            If (Parse.TryGetValue("output", sData)) Then
                Output = Boolean.Parse(sData)
            End If

            ' results names a directory; when the key is missing ResultsDir stays empty and so
            ' does the file name passed to the writer.
            Dim ResultsDir As String = ""
            If (Parse.TryGetValue("results", sData)) Then
                ResultsDir = sData
            End If

            'Get the Verbose Arguments
            Dim verbose As Boolean = False
            If (Parse.TryGetValue("verbose", sData)) Then
                verbose = Boolean.Parse(sData)
            End If

            'Get the Force Arguments
            Dim force As Boolean = False
            If (Parse.TryGetValue("force", sData)) Then
                force = Boolean.Parse(sData)
            End If

            'Grab subtable depth
            Dim SubTableDepth As Integer = 1
            ' subtabledepth defaults to 1; Integer.Parse throws on a value that is not an integer.
            If Parse.TryGetValue("subtabledepth", sData) Then
                SubTableDepth = Integer.Parse(sData)
            End If

            'Iterate over the classifiers
            For Each Item As ClassifierLoader.Commons.Classifier In Input
                Counter += 1

                ' Each permutation is a full run: a classifier with three permutations adds three
                ' rows and, with output on, calls Write_Classifier_to_File three times with the
                ' same file name.
                For Each Permutation2 As List(Of Integer) In Get_Permutations(Parse, Item)
                    'Note that the Output is dependent on the permutation.
                    Dim Output2 As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))
                    If verbose Then
                        Console.Error.WriteLine(Item.Name & " : Perm : " & List2String(Permutation2) & ";")
                    End If
                    Dim StartTime As Long = Now.Ticks
                    ' The stats row is the dictionary Compressor returns; Classifier and
                    ' Permutation are then added to that same dictionary through the last element
                    ' of Stats_Output.
                    Stats_Output.Add(Compressor(Item, Permutation2, Output2, verbose, force, SubTableDepth))
                    Dim FinishTime As Long = Now.Ticks
                    With (Stats_Output(Stats_Output.Count - 1))
                        .Add("Classifier", Item.Name)

                        ' The permutation is recorded as its indexes joined with no separator, so
                        ' the order 2, 0, 1 is stored as 201.
                        Dim _Permutation1(Permutation2.Count - 1) As String
                        For index As Integer = 0 To Permutation2.Count - 1
                            _Permutation1(index) = Permutation2(index).ToString
                        Next
                        .Add("Permutation", String.Join("", _Permutation1))
                    End With
                    If verbose Then
                        ' Total wall time of this run in nanoseconds, ticks times 100, covering
                        ' FDD work and both redundancy removals.
                        Console.Error.WriteLine("Time : " & ((FinishTime - StartTime) * 100).ToString & " ns")
                    End If

                    If Output Then
                        'CHECK TO SEE IF THE RESULTS DIRECTORY IS MEANT FOR STD OUT.
                        Dim FileOutputName As String = ""
                        ' Only the last path segment of the classifier name is kept, splitting on
                        ' both slash kinds: data/acl\x.txt gives x.txt. With results=out/ the
                        ' trailing slash is trimmed and a backslash joins the parts, giving
                        ' out\x.txt.
                        Dim temp2 As String() = Item.Name.Split("/\".ToCharArray)
                        If Not ResultsDir = "" Then
                            FileOutputName = ResultsDir.TrimEnd("/\".ToCharArray) & "\" & temp2(UBound(temp2))
                        End If

                        ' The compressed rules are written in the permutation they were built
                        ' under; To_Classifier receives the source Item along with the new rules.
                        Write_Classifier_to_File(FileOutputName, To_Classifier(Output2, Item), Permutation2)
                    End If
                Next
            Next

            'Check for Stats file
            If Not StatisticsFile = "" Then
                ' File.CreateText replaces any existing stats file, so the CSV holds only the rows
                ' gathered in this invocation.
                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            Else
                ' Without a stats path the CSV goes to standard output; leaving the Using block
                ' disposes the writer, which flushes what it buffered.
                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Built fresh on each read; the key list in the second line is shorter than the set of
        ''' options Go actually reads, so the option parsing above is the full reference.
        ''' </summary>
        Public Overrides ReadOnly Property HelpString() As String
            Get
                Dim Output As New System.Text.StringBuilder
                Output.AppendLine("FC : Compress a classifier according to the Firewall Compressor Algorithm")
                Output.AppendLine("Keys : file, directory, stats, results, permutation")
                Output.AppendLine(" file : input file for classifier")
                Output.AppendLine(" directory : name of directory containing classifiers ")
                Output.AppendLine(" output : flag to determine if the classifier is output ")
                Output.AppendLine(" stats : name of the csv file to store statistics in")
                Output.AppendLine(" results : name of the directory to store the resultant classifier in ")
                Output.AppendLine(" permutation : FDD permutation string, 'any' or 'all'")
                Output.AppendLine("Example: ")
                Output.AppendLine("mivoro FC file=temp.txt stats=temp.csv results=tmp permutation=any")
                Return Output.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Command ACL: compresses an ACL with the FDD's ACLCompressor, using per-field prefix flags
    ''' and a size cutoff, and falls back to the cached redundancy-removed rules when they are no
    ''' larger or when a hint or the fix switch skips the compressor.
    ''' </summary>
    Public Class ACLCompressor
        Inherits BasicCommand
        ''' <summary>
        ''' Returns one flag per field of Item.mBounds, True when every rule's range in that field
        ''' converts to exactly one left prefix. Each flag starts True and is And-ed with one test
        ''' per rule, so a single rule whose range yields two prefixes turns that field False for
        ''' good; with no rules every field stays True. Each rule key must hold at least
        ''' mBounds.Count intervals, and Min and Max are converted to UInt32 for the test.
        ''' </summary>
        Public Shared Function FindPrefixes(ByVal Item As ClassifierLoader.Commons.Classifier) As Boolean()
            Dim PrefixTable As New List(Of Boolean)
            For z As Integer = 0 To Item.mBounds.Count - 1
                PrefixTable.Add(True)
            Next


            For Each rule As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), ClassifierLoader.Commons.Rule) In Item.Rules
                For z As Integer = 0 To Item.mBounds.Count - 1
                    PrefixTable(z) = PrefixTable(z) And (PacketClassification.Algorithms.Range_To_LeftPrefixes_32(CType(rule.Key(z).Min, UInt32), CType(rule.Key(z).Max, UInt32)).Count = 1)
                Next
            Next

            Return PrefixTable.ToArray
        End Function

        ''' <summary>
        ''' Process-wide cache shared by every call and keyed by classifier name: the name alone
        ''' maps to the redundancy-removed rule list, name &amp; ":ALO" to the average uniform
        ''' lookup time before removal, and name &amp; ":AL" to the time after it. Later
        ''' permutations of the same classifier reuse these instead of running Metered_RR.Remove
        ''' again, and two classifiers with the same Name share one entry.
        ''' </summary>
        Private Shared Memory As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Runs redundancy removal once per classifier name through Memory and builds the FDD from
        ''' those reduced rules rather than the originals. It then either runs ACLCompressor or,
        ''' when Fix or UseRR is set, skips it and treats the reduced rules as the compressed list.
        ''' The winner of the size check is unwrapped into Output, and the returned dictionary
        ''' carries counts, lookup times, stage timings and, when verbose, node and edge totals.
        ''' </summary>
        Public Shared Function Compressor(ByVal Item As ClassifierLoader.Commons.Classifier, ByVal Permutation As List(Of Integer), ByRef Output As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), ClassifierLoader.Commons.Rule)), Optional ByVal verbose As Boolean = False, Optional ByVal force As Boolean = False, Optional ByVal SubTableDepth As Integer = 1, Optional ByVal KillMultiple As Integer = 4, Optional ByVal Fix As Boolean = False, Optional ByVal UseRR As Boolean = False) As Dictionary(Of String, Object)
            Dim Edges As Integer
            Dim Implemental_FDD As PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule)
            Dim Nodes As Integer
            Dim Compressed_Rules As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object))
            Dim Output_Meta As New Dictionary(Of String, Object)

            'Covert the Rules to the option rules type.
            Dim OptionRules As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object))(Item.Rules.Count)

            'Precheck to see if this data is in the memory.
            If Not Memory.ContainsKey(Item.Name) Then
                ' First call for this name: box the rules as Object, measure the lookup time of
                ' the unreduced list, reduce it, then store the reduced list and its own lookup
                ' time. The :ALO time has to be taken before Remove replaces OptionRules, or both
                ' times would describe the reduced list.
                For Each KVP As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                    OptionRules.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object)(KVP.Key, KVP.Value))
                Next

                If verbose Then
                    Console.Error.WriteLine("Original RR")
                End If
                Memory.Add(Item.Name & ":ALO", Metered_RR.Average_Uniform_Lookup_Time(OptionRules))
                OptionRules = Metered_RR.Remove(OptionRules, False, Nothing, False, False)

                Memory.Add(Item.Name, OptionRules)

                Memory.Add(Item.Name & ":AL", Metered_RR.Average_Uniform_Lookup_Time(OptionRules))

            Else
                ' Later calls reuse the stored list object itself, so every run on this classifier
                ' shares it and nothing below may change its contents.
                OptionRules = CType(Memory(Item.Name), List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object)))
            End If

            If verbose Then
                'Output the size of the original.
                Console.Error.WriteLine("Classifier Size : " & Item.Rules.Count.ToString & " RRules : " & OptionRules.Count.ToString)
            End If
            ' Prefix flags are computed from Item's original rules, not from the reduced
            ' OptionRules that feed the FDD.
            Dim Prefix As Boolean() = ACLCompressor.FindPrefixes(Item)

            If verbose = True Then
                Console.Error.WriteLine("Building FDD")
            End If

            'Build the FDD
            Dim FDDBuildStart As Long = Now.Ticks
            ' Same FDD setup as in FirewallCompressor, but fed from OptionRules, whose boxed
            ' values are cast back to Rule for Update.
            Implemental_FDD = New PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule)(Item.Bounds, Permutation, New PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule).Comp(Of ClassifierLoader.Commons.Rule.SingleMatchComp))
            For rIndex As Integer = 0 To OptionRules.Count - 1 Step 1 'Bug Alert!!! for some reason the foreach statement seemed to be skipping the last rule.
                Dim R As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object) = OptionRules(rIndex)
                Implemental_FDD.Update(R.Key, CType(R.Value, ClassifierLoader.Commons.Rule))
            Next

            'Reduce the FDD
            If verbose = True Then
                Console.Error.WriteLine("Reducing FDD")
            End If
            Dim FDDCompressStart As Long = Now.Ticks
            Implemental_FDD.Compress()
            If verbose Then
                ' Node statistics are gathered only when verbose; otherwise Nodes and Edges keep
                ' their default 0 and the row reports 0 for Nodes.Reduced and Edges.Reduced. The
                ' length of NodeInfo's list is taken as the node count and the sum of its values
                ' as the edge count: values 3, 1, 2 give Nodes 3 and Edges 6.
                Dim NUnique As List(Of ULong) = Implemental_FDD.NodeInfo(100000)
                Nodes = NUnique.Count
                For Each Item2 As ULong In NUnique
                    Edges += CInt(Item2)
                Next
                Console.Error.WriteLine("Nodes : " & Nodes.ToString & " Edges : " & Edges.ToString)

            End If

            'Run the compression algoritm
            If verbose = True Then
                Console.Error.WriteLine("Running Compressor")
            End If
            Dim FDDCompressorStart As Long = Now.Ticks
            Dim CompressorResults As PacketClassification.Lists.ITable = Nothing
            ' The compressor runs only when neither Fix nor UseRR is set; its cutoff is
            ' KillMultiple times the original rule count, e.g. the default 4 with 250 rules gives
            ' 1000. Otherwise CompressorResults stays Nothing and the messages only report which
            ' switch caused the skip.
            If Not (Fix Or UseRR) Then
                CompressorResults = Implemental_FDD.ACLCompressor(Prefix, KillMultiple * Item.Rules.Count)
            ElseIf Fix And verbose Then
                Console.Error.WriteLine("Using fix.")
            ElseIf UseRR And verbose Then
                Console.Error.WriteLine("Using hint.")
            End If
            Dim FDDCompressorEnd As Long = Now.Ticks

            If verbose = True Then
                Console.Error.WriteLine("Compressor RR")
            End If
            ' With no compressor result the reduced rules stand in as the compressed list, so the
            ' size check below sees equal counts and, unless force is set, picks RR.
            If Not CompressorResults Is Nothing Then
                Compressed_Rules = CompressorResults.Rules
            Else
                Compressed_Rules = OptionRules
            End If
            Dim CompressorRRStart As Long = Now.Ticks

            Dim RREnd As Long = Now.Ticks

            'Run Constraints.            
            Dim UseRRB As Boolean = False
            Output_Meta.Add("Rules.Original", Item.Rules.Count)
            ' Lookup times come from Memory, so a classifier's :ALO and :AL values are measured
            ' once, on its first run, and repeated on every later row for it.
            Output_Meta.Add("Rules.Original.AL", Memory(Item.Name & ":ALO"))
            If Not CompressorResults Is Nothing Then
                Output_Meta.Add("Rules.Compressor", CompressorResults.Rules.Count)
                Output_Meta.Add("Rules.Compressor.AL", Metered_RR.Average_Uniform_Lookup_Time(CompressorResults.Rules))
            Else
                ' When the compressor was skipped, Rules.Compressor is recorded as the RR count
                ' plus one, e.g. 120 RR rules gives 121, so the row shows the compressor as larger
                ' than RR; Rules.Compressor.AL repeats the RR lookup time.
                Output_Meta.Add("Rules.Compressor", (OptionRules.Count + 1))
                Output_Meta.Add("Rules.Compressor.AL", Memory(Item.Name & ":AL"))
            End If
            Output_Meta.Add("Rules.RR", OptionRules.Count)
            Output_Meta.Add("Rules.RR.AL", Memory(Item.Name & ":AL"))

            Output_Meta.Add("Time.ns.FDD.Build", (FDDCompressStart - FDDBuildStart) * 100)
            Output_Meta.Add("Time.ns.FDD.Compress", (FDDCompressorStart - FDDCompressStart) * 100)
            Output_Meta.Add("Time.ns.FDD.Compressor", (FDDCompressorEnd - FDDCompressorStart) * 100)
            Output_Meta.Add("Nodes.Reduced", Nodes)
            Output_Meta.Add("Edges.Reduced", Edges)

            'Evaluate the Constraints
            If OptionRules.Count <= Compressed_Rules.Count And (Not force) Then
                Compressed_Rules = OptionRules
                UseRRB = True
            End If

            If UseRRB And verbose Then
                Console.Error.WriteLine("Using RR instead.")
            End If

            ' Compressor entries are SingleMatch wrappers and RR entries hold boxed Rule values,
            ' so UseRRB decides which unwrapping each value gets.
            Output = New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))(Compressed_Rules.Count)
            For Each KVP As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object) In Compressed_Rules
                Dim R As Rule
                If Not UseRRB Then
                    R = CType(KVP.Value, PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule)).Value
                Else
                    R = KVP.Value
                End If
                Output.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule)(KVP.Key, R))
            Next

            Return Output_Meta
        End Function

        Public Overrides ReadOnly Property Flag() As String
            Get
                Return "ACL"
            End Get
        End Property

        ''' <summary>
        ''' Follows FC's Go and adds cutoff, incr, recover, hint and fix. Counter numbers runs
        ''' across all classifiers and permutations; when recover has loaded N rows the first N runs
        ''' are skipped and their recovered rows kept, so a rerun picks up after the last saved run.
        ''' </summary>
        Public Overrides Sub Go(ByVal Parse As System.Collections.Generic.Dictionary(Of String, String), ByVal Input As System.Collections.Generic.List(Of ClassifierLoader.Commons.Classifier))
            Dim StatisticsFile As String = Get_Stats(Parse)
            Dim ResultsFile As String = Get_Results(Parse)

            'Initialize the Counter
            Dim Counter As Integer = 0

            'Open the stats file.
            Dim Stats_Output As New List(Of Dictionary(Of String, Object))
            Dim sData As String = ""
            Dim Output As Boolean = False
            If Parse.TryGetValue("output", sData) Then
                Output = Boolean.Parse(sData)
            End If

            Dim ResultsDir As String = ""
            If Parse.TryGetValue("results", sData) Then
                ResultsDir = sData
            End If

            'Get the Verbose Arguments
            Dim verbose As Boolean = False
            If Parse.TryGetValue("verbose", sData) Then
                verbose = Boolean.Parse(sData)
            End If

            'Get the Force Arguments
            Dim force As Boolean = False
            If Parse.TryGetValue("force", sData) Then
                force = Boolean.Parse(sData)
            End If

            'Grab subtable depth
            Dim SubTableDepth As Integer = 1
            If Parse.TryGetValue("subtabledepth", sData) Then
                SubTableDepth = Integer.Parse(sData)
            End If

            ' cutoff is an integer multiplier of the original rule count, default 4, passed to
            ' Compressor as KillMultiple.
            Dim KillMult As Integer = 4
            If Parse.TryGetValue("cutoff", sData) Then
                KillMult = Integer.Parse(sData)
            End If

            Dim Incr As Boolean = False
            If Parse.TryGetValue("incr", sData) Then
                Incr = Boolean.Parse(sData)
            End If

            ' Recovered rows become Stats_Output itself, so they are written out again with the
            ' new rows appended after them.
            If Parse.TryGetValue("recover", sData) Then
                Stats_Output = Read_CSV_From_File(sData)
            End If


            ' Hint rows are matched to runs by position: run number Counter reads row Counter - 1,
            ' so the hint file must list runs in the same classifier and permutation order.
            Dim Hint As New List(Of Dictionary(Of String, Object))
            If Parse.TryGetValue("hint", sData) Then
                Hint = Read_CSV_From_File(sData)
            End If

            Dim Fix As Boolean = False
            If Parse.TryGetValue("fix", sData) Then
                Fix = Boolean.Parse(sData)
            End If

            'Iterate over the classifiers

            For Each Item As ClassifierLoader.Commons.Classifier In Input
                ' Identity field order 0 to n-1, used when writing the output file in place of the
                ' permutation that produced the rules.
                Dim Permutation1 As New List(Of Integer)
                For index As Integer = 0 To Item.Bounds.Count - 1
                    Permutation1.Add(index)
                Next
                For Each Permutation2 As List(Of Integer) In Get_Permutations(Parse, Item)
                    'Note that the Output is dependent on the permutation.
                    Dim Output2 As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))
                    If verbose Then
                        Console.Error.WriteLine(Item.Name & " : Perm : " & List2String(Permutation2) & ";")
                    End If
                    Counter += 1
                    ' Example: with 5 recovered rows, runs 1 to 5 satisfy Count >= Counter and are
                    ' skipped; run 6 finds Count 5, is computed, and Count becomes 6 before run 7.
                    Dim datapresent As Boolean = Stats_Output.Count >= Counter
                    If Not datapresent Then
                        ' bFix is True only when fix is on, the classifier name equals one of two
                        ' fixed paths, and the first index of the permutation is 4.
                        Dim bFix As Boolean = Fix And (((Item.Name = "c:\tmp\test\rl\red1.txt" Or Item.Name = "c:\tmp\test\rl\red2.txt") And Permutation2(0) = 4))
                        If bFix And verbose Then
                            Console.Error.WriteLine("Invoking fix code.")
                        End If

                        Dim bUseRR As Boolean = False
                        ' Reads this run's hint row; bUseRR is set when the row names the same
                        ' classifier and its Rules.Compressor is at least its Rules.RR, e.g. 121
                        ' and 120 from an earlier skipped run. A missing row, missing key or
                        ' unparsable number throws, and the empty Catch then leaves bUseRR False
                        ' so the compressor runs.
                        Try
                            With Hint(Counter - 1)
                                If verbose And Not Hint Is Nothing Then
                                    Console.Error.WriteLine(.Item("Classifier") + " = " + Item.Name + " And " + .Item("Rules.Compressor") + " >= " + .Item("Rules.RR"))
                                End If
                                If (.Item("Classifier") = Item.Name) And (Integer.Parse(.Item("Rules.Compressor")) >= Integer.Parse(.Item("Rules.RR"))) Then
                                    bUseRR = True
                                End If
                            End With

                        Catch ex As Exception

                        End Try
                        Dim StartTime As Long = Now.Ticks
                        ' Fix and a matching hint both make Compressor skip ACLCompressor; force,
                        ' the depth and the cutoff are passed as read.
                        Stats_Output.Add(Compressor(Item, Permutation2, Output2, verbose, force, SubTableDepth, KillMult, bFix, bUseRR))
                        Dim FinishTime As Long = Now.Ticks
                        With (Stats_Output(Stats_Output.Count - 1))
                            .Add("Classifier", Item.Name)

                            Dim _Permutation1(Permutation2.Count - 1) As String
                            For index As Integer = 0 To Permutation2.Count - 1
                                _Permutation1(index) = Permutation2(index).ToString
                            Next
                            .Add("Permutation", String.Join("", _Permutation1))
                        End With
                        If verbose Then
                            Console.Error.WriteLine("Time : " & ((FinishTime - StartTime) * 100).ToString & " ns")
                        End If

                        If Output Then
                            'CHECK TO SEE IF THE RESULTS DIRECTORY IS MEANT FOR STD OUT.
                            Dim FileOutputName As String = ""
                            Dim temp2 As String() = Item.Name.Split("/\".ToCharArray)
                            If Not ResultsDir = "" Then
                                FileOutputName = ResultsDir.TrimEnd("/\".ToCharArray) & "\" & temp2(UBound(temp2))
                            End If

                            ' The file is written with the identity order built above, not with
                            ' Permutation2.
                            Write_Classifier_to_File(FileOutputName, To_Classifier(Output2, Item), Permutation1)
                        End If
                        ' With incr the whole CSV, recovered and new rows alike, is rewritten
                        ' after every computed run, so an interrupted job leaves a file that
                        ' recover can resume from.
                        If Incr Then
                            If Not StatisticsFile = "" Then
                                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            Else
                                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            End If
                        End If
                    Else
                        If verbose Then
                            ' For a skipped run the recovered row at Counter - 1 must have
                            ' Classifier and Permutation keys, which every row this command writes
                            ' contains.
                            Console.Error.WriteLine("Recovered : " & Stats_Output(Counter - 1).Item("Classifier").ToString & " : " & Stats_Output(Counter - 1).Item("Permutation").ToString)
                        End If
                    End If
                Next

            Next

            'Check for Stats file
            If Not StatisticsFile = "" Then
                ' The final write repeats the incremental one, so with incr on and a stats path
                ' the file simply ends with the same rows.
                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            Else
                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            End If
        End Sub

        Public Overrides ReadOnly Property HelpString() As String
            Get
                Dim Output As New System.Text.StringBuilder
                Output.AppendLine("ACL : Compress a ACL according to the FC and TCAM Razor Algorithm")
                Output.AppendLine("Keys : file, directory, stats, results, permutation")
                Output.AppendLine(" file : input file for classifier")
                Output.AppendLine(" directory : name of directory containing classifiers ")
                Output.AppendLine(" output : flag to determine if the classifier is output ")
                Output.AppendLine(" stats : name of the csv file to store statistics in")
                Output.AppendLine(" results : name of the directory to store the resultant classifier in ")
                Output.AppendLine(" permutation : FDD permutation string, 'any' or 'all'")
                Output.AppendLine("Example: ")
                Output.AppendLine("mivoro ACL file=temp.txt stats=temp.csv results=tmp output=true permutation=any")
                Return Output.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Command RR: removes redundant rules per permutation, records rule counts, prefix-expansion
    ''' sizes and the number of distinct decisions, can check the result's semantics, and writes it.
    ''' </summary>
    Public Class RedundancyRemoval
        Inherits BasicCommand
        ''' <summary>
        ''' One remover shared by the whole program, built with Rule.SingleMatchComp; Razor and
        ''' BitSwapAndCluster also reach it through RedundancyRemoval.RRClass.
        ''' </summary>
        Friend Shared RRClass As New PacketClassification.Algorithms.RedundacyRemoval(Of Rule)(New ClassifierLoader.Commons.Rule.SingleMatchComp)

        ''' <summary>
        ''' Runs Remove or, when UpDown is True, UpDownRemove on Item.Rules in the given
        ''' permutation, overwriting Output, and times the call. Tag renames the count and time
        ''' keys: with Tag "" they are Rules.Original, Rules.RR and Time.RR.ns; with Tag X they
        ''' become Rules.X.RR and Time.X.RR.ns and the original count is left out.
        ''' </summary>
        Public Shared Function RR(ByVal Item As ClassifierLoader.Commons.Classifier, ByVal Permutation As List(Of Integer), ByRef Output As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule)), Optional ByVal Tag As String = "", Optional ByVal UpDown As Boolean = False, Optional ByVal Prefilter As Boolean = False) As Dictionary(Of String, Object)
            Dim OutputData As New Dictionary(Of String, Object)

            Dim Start As Long = Now.Ticks
            If Not UpDown Then
                Output = RRClass.Remove(Item.Rules, False, Permutation, Prefilter, False)
            Else
                Output = RRClass.UpDownRemove(Item.Rules, False, Permutation)
            End If
            Dim Fin As Long = Now.Ticks

            If Tag = "" Then
                OutputData.Add("Rules.Original", Item.Rules.Count)
                OutputData.Add("Rules.RR", Output.Count)
                OutputData.Add("Time.RR.ns", (Fin - Start) * 100)
            Else
                OutputData.Add("Rules." & Tag & ".RR", Output.Count)
                OutputData.Add("Time." & Tag & ".RR.ns", (Fin - Start) * 100)
            End If

            'Calculate the direct expansion.  
            Dim DirectExpansion As Long = 0
            ' DecisionSet serves as a set of distinct Color values, so colors 1, 2, 1 give
            ' Decisions 2. DirectExpansion sums the number of entries Prefix_Expand returns for
            ' each original rule.
            Dim DecisionSet As New Dictionary(Of Long, Long)
            For Each RuleEntry As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                DirectExpansion += PacketClassification.Algorithms.Prefix_Expand(RuleEntry.Key).Count
                Dim ddata As Long = RuleEntry.Value.Color
                If Not (DecisionSet.ContainsKey(ddata)) Then
                    DecisionSet.Add(ddata, ddata)
                End If
            Next
            OutputData.Add("Rules.DirectExpansion", DirectExpansion)
            OutputData.Add("Decisions", DecisionSet.Count)

            'Calculate the output direct expansion.
            Dim OutputSize As Long = 0
            ' Rules.ExpandedRR applies the same sum to the reduced rules so it can be set beside
            ' Rules.DirectExpansion.
            For Each RuleEntry As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Output
                OutputSize += PacketClassification.Algorithms.Prefix_Expand(RuleEntry.Key).Count
            Next
            OutputData.Add("Rules.ExpandedRR", OutputSize)

            Return OutputData
        End Function

        Public Overrides ReadOnly Property Flag() As String
            Get
                Return "RR"
            End Get
        End Property

        ''' <summary>
        ''' Reads updown, verbose and prefilter and runs RR for each classifier and permutation.
        ''' updown alone falls back to False on a value Boolean.Parse rejects, while the other
        ''' booleans throw.
        ''' </summary>
        Public Overrides Sub Go(ByVal Parse As System.Collections.Generic.Dictionary(Of String, String), ByVal Input As System.Collections.Generic.List(Of ClassifierLoader.Commons.Classifier))
            Dim StatisticsFile As String = Get_Stats(Parse)
            Dim ResultsFile As String = Get_Results(Parse)

            'Initialize the Counter
            Dim Counter As Integer = 0

            'Open the stats file.
            Dim Stats_Output As New List(Of Dictionary(Of String, Object))

            'Get the RR Arguments
            Dim sData As String = ""
            Dim Updown As Boolean = False
            If (Parse.TryGetValue("updown", sData)) Then
                Try
                    Updown = Boolean.Parse(sData)
                Catch ex As Exception
                    Updown = False
                End Try
            End If

            Dim verbose As Boolean = False
            If Parse.TryGetValue("verbose", sData) Then
                verbose = Boolean.Parse(sData)
            End If

            Dim prefilter As Boolean = False
            If Parse.TryGetValue("prefilter", sData) Then
                prefilter = Boolean.Parse(sData)
            End If

            'Iterate over the classifiers
            For Each Item As ClassifierLoader.Commons.Classifier In Input
                Counter += 1

                For Each Permutation2 As List(Of Integer) In Get_Permutations(Parse, Item)
                    'Compress Classifier
                    Dim Output As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))
                    If verbose Then
                        Console.Error.WriteLine(Item.Name)
                    End If
                    ' Tag is empty, so rows use the plain key names Rules.Original, Rules.RR and
                    ' Time.RR.ns.
                    Stats_Output.Add(RR(Item, Permutation2, Output, "", Updown, prefilter))
                    With Stats_Output(Stats_Output.Count - 1)
                        .Add("Classifier", Item.Name)

                        Dim _Permutation1(Permutation2.Count - 1) As String
                        For index As Integer = 0 To Permutation2.Count - 1
                            _Permutation1(index) = Permutation2(index).ToString
                        Next
                        .Add("Permutation", String.Join("", _Permutation1))
                    End With

                    Dim str As String = ""
                    ' verify must read true in any letter case; a missing key is treated as an
                    ' empty string. A True result from Semantics is what prints the message.
                    If Not Parse.TryGetValue("verify", str) Then
                        str = ""
                    End If

                    If str.ToLower = "true" Then
                        If Verify.Semantics(Item.Rules, Output, Permutation2, Item.Bounds) Then
                            Console.Error.WriteLine("RR is broken.")
                        End If
                    End If

                    'Write out the files.

                    If Not Parse.TryGetValue("nooutput", str) Then
                        str = ""
                    End If

                    ' The result is written unless nooutput is present with a non-empty value:
                    ' nooutput=1 suppresses it, while an empty value still writes.
                    If str = "" Then


                        'Find the Output of the file and write it out.
                        Dim OutputResultsFile As String = ""
                        If Parse.TryGetValue("results", str) Then
                            OutputResultsFile = str
                        End If
                        Dim temp2 As String() = Item.Name.Split("/\".ToCharArray)
                        Dim FileOutputName As String = ""
                        If Not OutputResultsFile = "" Then
                            FileOutputName = OutputResultsFile.TrimEnd("/\".ToCharArray) & "\" & temp2(UBound(temp2))
                        End If


                        Dim temp As New List(Of Integer)
                        ' The identity order is sized from the first output rule's field count, so
                        ' at least one rule must remain after removal; five fields give 0, 1, 2,
                        ' 3, 4.
                        With Output(0)
                            For index = 0 To .Key.Count - 1
                                temp.Add(index)
                            Next
                        End With

                        ' Unlike FC, the rules are written in identity order regardless of the
                        ' permutation used for removal.
                        Write_Classifier_to_File(FileOutputName, To_Classifier(Output, Item), temp)

                    End If

                Next
            Next

            'Check for Stats file
            If Not StatisticsFile = "" Then
                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            Else
                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            End If
        End Sub

        Public Overrides ReadOnly Property HelpString() As String
            Get
                Dim Output As New System.Text.StringBuilder
                Output.AppendLine("RR : Remove Redundant rules from classifier.")
                Output.AppendLine("Keys : file, directory, stats, results, permutation")
                Output.AppendLine(" file : input file for classifier")
                Output.AppendLine(" directory : name of directory containing classifiers ")
                Output.AppendLine(" stats : name of the csv file to store statistics in")
                Output.AppendLine(" results : name of the txt file to store the resultant classifier in ")
                Output.AppendLine(" permutation : FDD permutation string, 'any' or 'all'")
                Output.AppendLine("Example: ")
                Output.AppendLine("mivoro RR file=temp.txt stats=temp.csv results=tempnew.txt permutation=any")
                Return Output.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Command TRazor: builds and reduces the FDD, runs its TernaryRazor to get 64-bit ternary
    ''' rules, removes redundancy from them with Remove64, and keeps per classifier the smallest
    ''' result across permutations for writing.
    ''' </summary>
    Public Class TernaryRazor
        Inherits BasicCommand
        ''' <summary>
        ''' The direct-expansion size is computed first because the fail path reports it in place of
        ''' real results. With Fail False the rules go through FDD build, Compress, TernaryRazor and
        ''' Remove64, and Output receives the unwrapped rules. With Fail True nothing is built, both
        ''' TRazor counts equal the expansion size, all four times are 0, and Output is left as the
        ''' caller passed it.
        ''' </summary>
        Public Shared Function TRazor(ByVal Item As ClassifierLoader.Commons.Classifier, ByVal Permutation As List(Of Integer), ByRef Output As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM64), Rule)), ByVal Fail As Boolean) As Dictionary(Of String, Object)
            Dim OutputData As New Dictionary(Of String, Object)
            Dim ExpandedSize As Long = 0
            For Each item2 As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                ExpandedSize += PacketClassification.Algorithms.Prefix_Expand(item2.Key).Count
            Next
            If Not Fail Then
                Dim Implemental_FDD As PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule)
                Dim RR_Output As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM64), Object))

                Dim FDDBuildStart As Long = Now.Ticks
                Implemental_FDD = New PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule)(Item.Bounds, Permutation, New PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule).Comp(Of ClassifierLoader.Commons.Rule.SingleMatchComp))

                For Each RuleEntry As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                    Implemental_FDD.Update(RuleEntry.Key, RuleEntry.Value)
                Next

                Dim FDDCompressStart As Long = Now.Ticks
                Implemental_FDD.Compress()

                Dim FDDCompressorStart As Long = Now.Ticks
                Dim CompressorResults As PacketClassification.Lists.ITTable = Implemental_FDD.TernaryRazor()
                Dim CompressorRRStart As Long = Now.Ticks
                ' Permutation is passed on to Remove64; the entries it returns still hold
                ' SingleMatch wrappers, unwrapped below into Rule values.
                RR_Output = Metered_RR.Remove64(CompressorResults.Rules, False, Permutation)
                Dim RREnd As Long = Now.Ticks


                Output = New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM64), Rule))(RR_Output.Count)
                For Each KVP As KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM64), Object) In RR_Output
                    Dim R As Rule = CType(KVP.Value, PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule)).Value
                    Output.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM64), Rule)(KVP.Key, R))
                Next


                OutputData.Add("Rules.Original", Item.Rules.Count)
                ' Rules.TRazor counts the razor output before Remove64 and Rules.TRazor.RR after
                ' it.
                OutputData.Add("Rules.TRazor", CompressorResults.Rules.Count)
                OutputData.Add("Rules.TRazor.RR", RR_Output.Count)

                OutputData.Add("Time.ns.FDD.Build", (FDDCompressStart - FDDBuildStart) * 100)
                OutputData.Add("Time.ns.FDD.Compress", (FDDCompressorStart - FDDCompressStart) * 100)
                OutputData.Add("Time.ns.FDD.TRazor", (CompressorRRStart - FDDCompressorStart) * 100)
                OutputData.Add("Time.ns.RR", (RREnd - CompressorRRStart) * 100)
            Else
                OutputData.Add("Rules.Original", Item.Rules.Count)
                OutputData.Add("Rules.TRazor", ExpandedSize)
                OutputData.Add("Rules.TRazor.RR", ExpandedSize)
                OutputData.Add("Time.ns.FDD.Build", 0)
                OutputData.Add("Time.ns.FDD.Compress", 0)
                OutputData.Add("Time.ns.FDD.TRazor", 0)
                OutputData.Add("Time.ns.RR", 0)
            End If
            ' Added on both paths, so every TRazor row has Rules.DirectExpansion.
            OutputData.Add("Rules.DirectExpansion", ExpandedSize)


            Return OutputData
        End Function

        Public Overrides ReadOnly Property Flag() As String
            Get
                Return "TRazor"
            End Get
        End Property

        ''' <summary>
        ''' Adds incr, recover, fail, output and results to the common options. Recovery skips runs
        ''' by position as in ACL. For each classifier it remembers the smallest Output2 among
        ''' computed runs along with its permutation, and writes only that one after all
        ''' permutations are done.
        ''' </summary>
        Public Overrides Sub Go(ByVal Parse As System.Collections.Generic.Dictionary(Of String, String), ByVal Input As System.Collections.Generic.List(Of ClassifierLoader.Commons.Classifier))
            Dim StatisticsFile As String = Get_Stats(Parse)
            Dim ResultsFile As String = Get_Results(Parse)

            'Get the Verbose Arguments
            Dim str As String = ""
            Dim verbose As Boolean = False
            If Parse.TryGetValue("verbose", str) Then
                verbose = Boolean.Parse(str)
            End If

            'Get the incremental parse
            Dim incr As Boolean = False
            If Parse.TryGetValue("incr", str) Then
                incr = Boolean.Parse(str)
            End If

            'Initialize the Counter
            Dim Counter As Integer = 0

            'Open the stats file.
            Dim Stats_Output As New List(Of Dictionary(Of String, Object))

            ' Recovered rows become Stats_Output, so their count decides how many leading runs are
            ' skipped.
            If Parse.TryGetValue("recover", str) Then
                Stats_Output = Read_CSV_From_File(str)
            End If

            'Check for fail safes.
            Dim Fail As Boolean = False
            If Parse.TryGetValue("fail", str) Then
                Fail = Boolean.Parse(str)
            End If

            Dim OutputResults As Boolean = False
            If Parse.TryGetValue("output", str) Then
                OutputResults = Boolean.Parse(str)
            End If


            Dim OutputResultsFile As String = ""
            If Parse.TryGetValue("results", str) Then
                OutputResultsFile = str
            End If

            'Iterate over the classifiers
            For Each Item As ClassifierLoader.Commons.Classifier In Input
                Dim Permutation1 As New List(Of Integer) 'We use major chain 
                For following As Integer = 0 To Item.Bounds.Count - 1
                    Permutation1.Add(following)
                Next
                Dim P1 As List(Of Integer) = Nothing
                Dim Output1 As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM64), Rule)) = Nothing
                For Each Permutation2 As List(Of Integer) In Get_Permutations(Parse, Item)
                    'Compress Classifier
                    Dim Output2 As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM64), Rule))
                    If verbose Then
                        Console.Error.WriteLine(Item.Name & " : Perm : " & List2String(Permutation2) & ";")
                    End If
                    Counter += 1
                    ' Counter rises for every permutation of every classifier, so positions line
                    ' up with the recovered file only when classifiers and permutations arrive in
                    ' the same order as before.
                    Dim datapresent As Boolean = Stats_Output.Count >= Counter
                    If verbose And datapresent Then
                        Console.Error.WriteLine(Stats_Output.Count.ToString & " >= " & Counter.ToString)
                    End If
                    If Not datapresent Then
                        Dim Starttime As Long = Now.Ticks
                        Stats_Output.Add(TRazor(Item, Permutation2, Output2, Fail))
                        Dim FinishTime As Long = Now.Ticks
                        With (Stats_Output(Stats_Output.Count - 1))
                            .Add("Classifier", Item.Name)

                            Dim _Permutation1(Permutation2.Count - 1) As String
                            For index As Integer = 0 To Permutation2.Count - 1
                                _Permutation1(index) = Permutation2(index).ToString
                            Next
                            .Add("Permutation", String.Join("", _Permutation1))
                        End With
                        If verbose Then
                            Console.Error.WriteLine("Time : " & ((FinishTime - Starttime) * 100).ToString & " ns")
                        End If

                        ' The first computed run seeds the best result; later runs replace it only
                        ' when strictly smaller, so ties keep the earlier permutation. Example:
                        ' counts 30, 25, 25 keep the second permutation.
                        If Output1 Is Nothing Then
                            Output1 = Output2
                            P1 = Permutation2
                        ElseIf Output1.Count > Output2.Count Then
                            Output1 = Output2
                            P1 = Permutation2
                        End If
                        If incr Then
                            If Not StatisticsFile = "" Then
                                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            Else
                                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            End If
                        End If
                    ElseIf verbose Then
                        Console.Error.WriteLine("Recovered : " & Stats_Output(Counter - 1).Item("Classifier").ToString & " : " & Stats_Output(Counter - 1).Item("Permutation").ToString)
                    End If
                Next


                ' If every permutation of this classifier was recovered rather than computed,
                ' Output1 is still Nothing and no file is written.
                If OutputResults And Not Output1 Is Nothing Then
                    'CHECK TO SEE IF THE RESULTS DIRECTORY IS MEANT FOR STD OUT.
                    Dim FileOutputName As String = ""
                    Dim temp2 As String() = Item.Name.Split("/\".ToCharArray)
                    If Not OutputResultsFile = "" Then
                        FileOutputName = OutputResultsFile.TrimEnd("/\".ToCharArray) & "\" & temp2(UBound(temp2))
                        ' A tag is inserted before the last dot-separated part: out\x.txt splits
                        ' into out\x and txt, the array grows by one, txt moves to the new last
                        ' slot and trazor takes its place, giving out\x.trazor.txt. A name with no
                        ' dot, out\x, becomes trazor.out\x.
                        Dim temp3 = FileOutputName.Split(".".ToCharArray)
                        Dim index1 As Integer = temp3.Length
                        ReDim Preserve temp3(index1)
                        temp3(index1) = temp3(index1 - 1)
                        temp3(index1 - 1) = "trazor"
                        FileOutputName = String.Join(".", temp3)
                    End If

                    ' Written with the classifier's field names and the winning permutation P1,
                    ' using the overload that takes 64-bit ternary rules.
                    Write_Classifier_to_File(FileOutputName, Output1, Item.mFieldNames, P1)
                End If
            Next

            'Check for Stats file
            If Not StatisticsFile = "" Then
                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            Else
                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            End If
        End Sub

        Public Overrides ReadOnly Property HelpString() As String
            Get
                Dim Output As New System.Text.StringBuilder
                Output.AppendLine("TRazor : Compress a classifier according to the Ternary Razor Algorithm")
                Output.AppendLine("Keys : file, directory, stats, results, permutation")
                Output.AppendLine(" file : input file for classifier")
                Output.AppendLine(" directory : name of directory containing classifiers ")
                Output.AppendLine(" stats : name of the csv file to store statistics in")
                Output.AppendLine(" results : name of the txt file to store the resultant classifier in ")
                Output.AppendLine(" permutation : FDD permutation string, 'any' or 'all'")
                Output.AppendLine("Example: ")
                Output.AppendLine("mivoro TRazor file=temp.txt stats=temp.csv results=tempnew.txt permutation=any")
                Return Output.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Command Razor: builds and reduces the FDD, runs its Razor with a size bound, removes
    ''' redundancy unless it was done incrementally, and can bit-weave the result into 256-bit
    ''' ternary entries for further counts.
    ''' </summary>
    Public Class Razor
        Inherits BasicCommand
        ''' <summary>
        ''' Output receives the unwrapped rules only when Bitweave is False; in the bit-weave branch
        ''' the woven entries are counted but Output is left as passed in. When Razor returns
        ''' Nothing, both Razor counts report the direct-expansion size and Output ends up empty.
        ''' </summary>
        Public Shared Function RunRazor(ByVal Item As ClassifierLoader.Commons.Classifier, ByVal Permutation As List(Of Integer), ByRef Output As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule)), ByVal Bitweave As Boolean, ByVal Cap As Integer, ByVal iRR As Boolean) As Dictionary(Of String, Object)
            'Initialize the return
            Dim OutputData As New Dictionary(Of String, Object)

            'Compute the size of the direct expansion 
            Dim ExpandedSize As Long = 0
            For Each item2 As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                ExpandedSize += PacketClassification.Algorithms.Prefix_Expand(item2.Key).Count
            Next

            'Add the Compression.            
            Dim FDDBuildStart As Long = Now.Ticks
            Dim Implemental_FDD As New PacketClassification.Lists.Commons.SingleMatchFDD(Of ClassifierLoader.Commons.Rule)(Item.Bounds, Permutation, New PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule).Comp(Of ClassifierLoader.Commons.Rule.SingleMatchComp))
            For Each Rule1 As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                Implemental_FDD.Update(Rule1.Key, Rule1.Value)
            Next

            Dim FDDCompressStart As Long = Now.Ticks
            Call Implemental_FDD.Compress()
            Dim FDDRazorStart As Long = Now.Ticks
            ' The bound passed to Razor is the larger of the expansion size and Cap, limited to
            ' Int32.MaxValue before CInt. Example: expansion 1200 with cap 500 gives 1200;
            ' expansion 300 with cap 800 gives 800; the default Cap of Integer.MaxValue always
            ' gives Integer.MaxValue.
            Dim RazorResults As PacketClassification.Lists.ITable = Implemental_FDD.Razor(CInt(Math.Min(Int32.MaxValue, Math.Max(ExpandedSize, Cap))), iRR)
            Dim FDDRazorEnd As Long = Now.Ticks

            Dim RR_Output As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object))
            If Not RazorResults Is Nothing Then
                ' With iRR no separate Remove runs and Razor's rules are used as they are;
                ' otherwise Metered_RR.Remove runs on them with the same permutation.
                If Not iRR Then
                    RR_Output = Metered_RR.Remove(RazorResults.Rules, False, Permutation, False, False)
                Else
                    RR_Output = RazorResults.Rules
                End If
            End If

            Dim RazorRREnd As Long = Now.Ticks

            'Provide the basic information
            OutputData.Add("Rules.Original", Item.Rules.Count)
            If Not RazorResults Is Nothing Then
                OutputData.Add("Rules.Razor", RazorResults.Rules.Count)
                OutputData.Add("Rules.Razor.RR", RR_Output.Count)
            Else
                OutputData.Add("Rules.Razor", ExpandedSize)
                OutputData.Add("Rules.Razor.RR", ExpandedSize)
            End If
            OutputData.Add("Rules.DirectExpansion", ExpandedSize)

            OutputData.Add("Time.ns.FDD.Build", (FDDCompressStart - FDDBuildStart) * 100)
            OutputData.Add("Time.ns.FDD.Compress", (FDDRazorStart - FDDCompressStart) * 100)
            OutputData.Add("Time.ns.FDD.Razor", (FDDRazorEnd - FDDRazorStart) * 100)
            OutputData.Add("Time.ns.Razor.RR", (RazorRREnd - FDDRazorEnd) * 100)


            If Bitweave And Not (RazorResults Is Nothing) Then
                ' Each reduced rule is expanded with Prefix_Expand; for every resulting entry the
                ' per-field prefix strings are concatenated into one TCAM256 paired with the
                ' unwrapped Rule, so one interval rule can yield several ternary entries.
                Dim RazorOutput256 As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
                For Each item3 As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object) In RR_Output
                    Dim Counter1 As Long = 0
                    For Each item4 As List(Of PacketClassification.Components.LeftPrefixEntry) In PacketClassification.Algorithms.Prefix_Expand(item3.Key)
                        Dim temp As New System.Text.StringBuilder
                        For Each item5 As PacketClassification.Components.LeftPrefixEntry In item4
                            temp.Append(item5.ToString)
                        Next
                        Dim temp2 As Rule = CType(item3.Value, PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule)).Value
                        RazorOutput256.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)(New PacketClassification.Experimental.TCAM256(temp.ToString), temp2))
                    Next
                Next
                ' The clock is read just before and after the constructor, so the bit-weave time
                ' includes only the construction of the weaver.
                Dim StartTime As Long = Now.Ticks
                Dim MajorChain As New PacketClassification.Experimental.OnlineBitWeaver(Of Rule)(RazorOutput256)
                Dim EndTime1 As Long = Now.Ticks
                OutputData.Add("Time.Razor.RR.BitWeave.ns", (EndTime1 - StartTime) * 100)
                OutputData.Add("Rules.Razor.RR.BitWeave", MajorChain.Rules.Count)

                'PER FORM RR ON THIS CLASSIFIER.
                StartTime = Now.Ticks
                ' The woven rules go through RRClass.Remove with the same permutation, giving the
                ' BitWeave.RR count and time.
                Dim MajorChain2 As List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)) = RedundancyRemoval.RRClass.Remove(MajorChain.Rules, False, Permutation, False, False)
                EndTime1 = Now.Ticks
                OutputData.Add("Time.Razor.RR.BitWeave.RR.ns", (EndTime1 - StartTime) * 100)
                OutputData.Add("Rules.Razor.RR.BitWeave.RR", MajorChain2.Count)
            Else
                Output = New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))(RR_Output.Count)
                For Each KVP As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Object) In RR_Output
                    Dim R As Rule = CType(KVP.Value, PacketClassification.Lists.Commons.SingleMatch(Of ClassifierLoader.Commons.Rule)).Value
                    Output.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule)(KVP.Key, R))
                Next
            End If

            Return OutputData
        End Function

        Public Overrides ReadOnly Property Flag() As String
            Get
                Return "Razor"
            End Get
        End Property

        ''' <summary>
        ''' Reads output, results, verify, verbose, cap and irr, and per permutation bw; runs
        ''' RunRazor, tags the row, optionally verifies, and keeps the smallest Output2 per
        ''' classifier for writing. There is no recover or incr here, so every run is computed.
        ''' </summary>
        Public Overrides Sub Go(ByVal Parse As System.Collections.Generic.Dictionary(Of String, String), ByVal Input As System.Collections.Generic.List(Of ClassifierLoader.Commons.Classifier))
            Dim StatisticsFile As String = Get_Stats(Parse)
            Dim ResultsFile As String = Get_Results(Parse)

            'Initialize the Counter
            Dim Counter As Integer = 0

            'Open the stats file.
            Dim Stats_Output As New List(Of Dictionary(Of String, Object))
            Dim str As String = ""
            Dim Output As Boolean = False
            If (Parse.TryGetValue("output", str)) Then
                Output = Boolean.Parse(str)
            End If

            Dim OutputResults As String = ""
            If (Parse.TryGetValue("results", str)) Then
                OutputResults = str
            End If

            'Verify or not.
            Dim Verifiy As Boolean = False
            If Parse.TryGetValue("verify", str) Then
                Verifiy = Boolean.Parse(str)
            End If

            'Verbose output.
            Dim verbose As Boolean = False
            If Parse.TryGetValue("verbose", str) Then
                verbose = Boolean.Parse(str)
            End If

            'Get the cap argument.
            Dim Cap As Integer = Integer.MaxValue
            ' cap defaults to Integer.MaxValue; since RunRazor takes the larger of cap and the
            ' expansion size, a cap only matters when it exceeds the expansion size.
            If Parse.TryGetValue("cap", str) Then
                Cap = Integer.Parse(str)
            End If

            Dim irr As Boolean = False
            If Parse.TryGetValue("irr", str) Then
                irr = Boolean.Parse(str)
            End If

            'Iterate over the classifiers
            For Each Item As ClassifierLoader.Commons.Classifier In Input
                Counter += 1
                'Note that the Output is dependent on the permutation.
                Dim P1 As List(Of Integer) = Nothing
                Dim Output1 As List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule)) = Nothing
                For Each Permutation2 As List(Of Integer) In Get_Permutations(Parse, Item)
                    Dim Output2 As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))
                    If verbose Then
                        Console.Error.WriteLine(Item.Name & " : Perm : " & List2String(Permutation2) & ";")
                    End If
                    'Compress Classifier

                    'Get the Bitweaving
                    Dim bwStr As String = ""
                    ' bw counts as on only for t or true in any letter case; any other value, or
                    ' no bw key, runs without bit-weaving.
                    If (Parse.TryGetValue("bw", bwStr)) Then
                        bwStr = bwStr.ToLower
                        If bwStr = "t" Or bwStr = "true" Then
                            Stats_Output.Add(RunRazor(Item, Permutation2, Output2, True, Cap, iRR:=irr))
                        Else
                            Stats_Output.Add(RunRazor(Item, Permutation2, Output2, False, Cap, iRR:=irr))
                        End If
                    Else
                        Stats_Output.Add(RunRazor(Item, Permutation2, Output2, False, Cap, iRR:=irr))
                    End If
                    With Stats_Output(Stats_Output.Count - 1)
                        .Add("Classifier", Item.Name)

                        Dim _Permutation1(Permutation2.Count - 1) As String
                        For index As Integer = 0 To Permutation2.Count - 1
                            _Permutation1(index) = Permutation2(index).ToString
                        Next
                        .Add("Permutation", String.Join("", _Permutation1))

                    End With


                    If Verifiy Then
                        ' Verification compares the original rules with Output2 under this
                        ' permutation and bounds, and a True result prints the message; in
                        ' bit-weave runs Output2 is still the empty list created above.
                        If Verify.Semantics(Item.Rules, Output2, Permutation2, Item.Bounds) Then
                            Console.Error.WriteLine("Razor is broken.")
                        End If
                    End If

                    ' Same smallest-wins rule as TRazor: ties keep the earlier permutation.
                    If Output1 Is Nothing Then
                        Output1 = Output2
                        P1 = Permutation2
                    ElseIf Output1.Count > Output2.Count Then
                        Output1 = Output2
                        P1 = Permutation2
                    End If

                Next

                If Output Then
                    'CHECK TO SEE IF THE RESULTS DIRECTORY IS MEANT FOR STD OUT.
                    Dim FileOutputName As String = ""
                    Dim temp2 As String() = Item.Name.Split("/\".ToCharArray)
                    If Not OutputResults = "" Then
                        FileOutputName = OutputResults.TrimEnd("/\".ToCharArray) & "\" & temp2(UBound(temp2))
                        Dim temp3 = FileOutputName.Split(".".ToCharArray)
                        Dim index1 As Integer = temp3.Length
                        ReDim Preserve temp3(index1)
                        temp3(index1) = temp3(index1 - 1)
                        ' Same tag insertion as TRazor with razor as the tag: out\x.txt becomes
                        ' out\x.razor.txt.
                        temp3(index1 - 1) = "razor"
                        FileOutputName = String.Join(".", temp3)
                    End If

                    ' Output1 is turned back into a classifier with To_Classifier and written in
                    ' its winning order P1.
                    Write_Classifier_to_File(FileOutputName, To_Classifier(Output1, Item), P1)
                End If
            Next

            'Check for Stats file
            If Not StatisticsFile = "" Then
                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            Else
                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            End If
        End Sub

        Public Overrides ReadOnly Property HelpString() As String
            Get
                Dim Output As New System.Text.StringBuilder
                Output.AppendLine("Razor : Compress a classifier according to the Razor Algorithm")
                Output.AppendLine("Keys : file, directory, stats, results, permutation")
                Output.AppendLine(" file : input file for classifier")
                Output.AppendLine(" directory : name of directory containing classifiers ")
                Output.AppendLine(" output : flag to determine if the classifier is output ")
                Output.AppendLine(" stats : name of the csv file to store statistics in")
                Output.AppendLine(" results : name of the directory to store the resultant classifier in ")
                Output.AppendLine(" permutation : FDD permutation string, 'any' or 'all'")
                Output.AppendLine(" bw : enable or disable bitweaving")
                Output.AppendLine(" verify : checks the semantics of the new classifier against the original to verify that not change has occurred.")
                Output.AppendLine(" irr : Run RR incrementally at each nonterminal step ")
                Output.AppendLine("Example: ")
                Output.AppendLine("mivoro Razor file=temp.txt stats=temp.csv results=tempnew.txt permutation=any")
                Return Output.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Command BitSwapCluster: prefix-expands rules into 256-bit ternary entries and splits them
    ''' into partial firewalls with bit-swap orders. It minimizes and clusters each part, swaps the
    ''' bits back and removes redundancy, doing all of this once on the original rules and once on
    ''' the redundancy-removed rules.
    ''' </summary>
    Public Class BitSwapAndCluster
        Inherits BasicCommand

        ''' <summary>
        ''' Output must be an existing list, since the first pass appends to it with AddRange. After
        ''' the second pass Output is replaced by the result built from the redundancy-removed
        ''' rules, so the first pass only feeds the stats. Tolorance is converted to Short for
        ''' FindBitSwapPermutation, so a value above 32767 throws an overflow exception.
        ''' </summary>
        Public Shared Function PartialBitSwap(ByVal Item As ClassifierLoader.Commons.Classifier, ByVal Permutation As List(Of Integer), ByRef Output As List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)), ByVal Tolorance As UInt32) As Dictionary(Of String, Object)
            Dim PrefixLength As Short
            Dim Output_Dict As New Dictionary(Of String, Object)
            ' An empty classifier returns at once with every bit-swap key set to 0 and Output left
            ' untouched.
            If Item.Rules.Count = 0 Then
                Output_Dict.Add("Time.Divide.ns", 0)
                Output_Dict.Add("Time.Divide.RR.ns", 0)
                Output_Dict.Add("PartialFirewalls", 0)
                Output_Dict.Add("PartialFirewalls.RR", 0)
                Output_Dict.Add("Rules.Expanded", 0)
                Output_Dict.Add("Rules.SwappedAndClustered", 0)
                Output_Dict.Add("Time.Suris.ns", 0)
                Output_Dict.Add("Time.Cluster.ns", 0)
                Output_Dict.Add("Rules.SwappedAndClustered.RR", 0)
                Output_Dict.Add("Time.SwappedAndClustered.RR.ns", 0)
                Output_Dict.Add("Rules.RR.Expanded", 0)
                Output_Dict.Add("Rules.RR.SwappedAndClustered", 0)
                Output_Dict.Add("Time.RR.Suris.ns", 0)
                Output_Dict.Add("Time.RR.Cluster.ns", 0)
                Output_Dict.Add("Rules.RR.SwappedAndClustered.RR", 0)
                Output_Dict.Add("Time.RR.SwappedAndClustered.RR.ns", 0)
                Return Output_Dict
            End If
            ' ExpandedRules and ExpandedRulesRR hold the ternary forms of the original and reduced
            ' rules; RROutput is filled by the RR call, whose dictionary then replaces
            ' Output_Dict, so the row starts with RR's keys before the bit-swap keys are added.
            Dim ExpandedRules As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
            Dim ExpandedRulesRR As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
            Dim RROutput As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule))

            'Shortcut to simulate divide.
            'PHASE 0:  Run redundancy removal and record stats.
            Output_Dict = RedundancyRemoval.RR(Item, Permutation, RROutput, "", False, False)

            ' Each original rule becomes one TCAM256 per Prefix_Expand entry, built by
            ' concatenating the per-field prefix strings, so ExpandedRules.Count equals the
            ' Rules.DirectExpansion value RR just recorded.
            For Each R As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                For Each prefix As List(Of PacketClassification.Components.LeftPrefixEntry) In PacketClassification.Algorithms.Prefix_Expand(R.Key)
                    Dim temp As New System.Text.StringBuilder
                    For Each subprefix As PacketClassification.Components.LeftPrefixEntry In prefix
                        temp.Append(subprefix.ToString)
                    Next
                    ExpandedRules.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)(New PacketClassification.Experimental.TCAM256(temp.ToString), R.Value))
                Next
            Next

            ' Same expansion for RROutput, so ExpandedRulesRR.Count equals the Rules.ExpandedRR
            ' value from RR.
            For Each R As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In RROutput
                For Each prefix As List(Of PacketClassification.Components.LeftPrefixEntry) In PacketClassification.Algorithms.Prefix_Expand(R.Key)
                    Dim temp As New System.Text.StringBuilder
                    For Each subprefix As PacketClassification.Components.LeftPrefixEntry In prefix
                        temp.Append(subprefix.ToString)
                    Next
                    ExpandedRulesRR.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)(New PacketClassification.Experimental.TCAM256(temp.ToString), R.Value))
                Next
            Next

            'Phrase 1:  integrate partial swap algorithm and record divide time.
            Dim DivideAlgorithmStart As Long = Now.Ticks
            ' FindBitSwapPermutation returns the partial firewalls: each element pairs a list of
            ' ternary rules with a list of Short values that BitSwap and BitRevert later take for
            ' that group. PrefixLength is handed to it here and reused below as the length of the
            ' catch-all entry.
            Dim Bitswapped As List(Of KeyValuePair(Of List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)), List(Of Short))) = PacketClassification.Experimental.TernaryClustering(Of Rule).FindBitSwapPermutation(ExpandedRules, PrefixLength, CType(Tolorance, Short))
            Dim DivideAlgorithmEnd As Long = Now.Ticks
            Output_Dict.Add("Time.Divide.ns", (DivideAlgorithmEnd - DivideAlgorithmStart) * 100)

            'Phrase 2:  integrate partial swap algorithm and record divide time.
            Dim DivideAlgorithmStartRR As Long = Now.Ticks
            Dim BitswappedRR As List(Of KeyValuePair(Of List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)), List(Of Short))) = PacketClassification.Experimental.TernaryClustering(Of Rule).FindBitSwapPermutation(ExpandedRulesRR, PrefixLength, CType(Tolorance, Short))
            Dim DivideAlgorithmEndRR As Long = Now.Ticks
            Output_Dict.Add("Time.Divide.RR.ns", (DivideAlgorithmEndRR - DivideAlgorithmStartRR) * 100)

            'Phrase 3:  record the number of partial classifiers.
            Output_Dict.Add("PartialFirewalls", Bitswapped.Count)
            ' PartialFirewalls counts groups from the original expansion and PartialFirewalls.RR
            ' from the reduced one.
            Output_Dict.Add("PartialFirewalls.RR", BitswappedRR.Count)

            'Phrase 4:  run Surei algorithm on all classifiers
            Dim DirectExpansion As Long = 0
            Dim Cluster As Long = 0
            Dim BitswapRunTime As Long = 0
            ' For each group: swap its bits, load the swapped rules into a projected line with
            ' their colors, add a catch-all entry and set costs. Then ask Universe1D for minimum
            ' rule lists, keep the shortest, drop entries of the last color, cluster what remains
            ' and swap the bits back into Output.
            For Each SubFirewall As KeyValuePair(Of List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)), List(Of Short)) In Bitswapped
                DirectExpansion += 1
                Dim StartTime As Long = Now.Ticks
                Dim BitSwappedFirewall As New PacketClassification.Experimental.Ternary_Projected_Line
                For Each BitSwappedRule As KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule) In PacketClassification.Experimental.TernaryClustering(Of Rule).BitSwap(SubFirewall.Key, SubFirewall.Value)
                    ' Each swapped rule enters the line with its Rule's Color converted to
                    ' Integer; the Rule object itself is not carried into the line.
                    BitSwappedFirewall.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Integer)(BitSwappedRule.Key, CType(BitSwappedRule.Value.Color, Integer)))
                Next
                ' The catch-all entry uses an empty prefix string of length PrefixLength and takes
                ' the line's current Number_Of_Colors as its color.
                BitSwappedFirewall.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Integer)(New PacketClassification.Experimental.TCAM256(New PacketClassification.Components.LeftPrefixEntry("", CUInt(PrefixLength))), BitSwappedFirewall.Number_Of_Colors))
                ' Every color index gets cost 1, then the last index is given a separate, much
                ' larger cost. Entries with that last color are the ones the filter below leaves
                ' out of PartialFirewall.
                For index As Integer = 0 To BitSwappedFirewall.Number_Of_Colors - 1
                    BitSwappedFirewall.Cost(index) = 1
                Next
                BitSwappedFirewall.Cost(BitSwappedFirewall.Number_Of_Colors - 1) = 536870912
                Dim SuriDivideStartTime As Long = Now.Ticks
                Dim T As New PacketClassification.Components.LeftPrefixEntry("", CUInt(PrefixLength))
                ' MinimumRules returns an array of candidate rule lists for the range T; the loop
                ' picks the one with fewest entries, and because it compares with <=, a tie goes
                ' to the later index. Example: sizes 5, 3, 3 choose index 2.
                Dim U As List(Of PacketClassification.Experimental.Universe1D.Rule)() = PacketClassification.Experimental.Universe1D.Solver.MinimumRules(BitSwappedFirewall, T)
                Dim SuriDivideEndTime As Long = Now.Ticks
                Dim Min As Integer = Integer.MaxValue
                Dim MinIndex As Integer = 0
                For i As Integer = LBound(U) To UBound(U)
                    Dim r As Integer = U(i).Count
                    If r <= Min Then
                        Min = r
                        MinIndex = i
                    End If
                Next
                Dim EndTime As Long = Now.Ticks
                ' BitswapRunTime spans from before the swap to after the selection, so it includes
                ' building the line and running the solver, but not clustering.
                BitswapRunTime += (EndTime - StartTime)
                Dim PartialFirewall As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
                Dim IsDefault As Boolean = False
                For Each BitSwappedRule As PacketClassification.Experimental.Universe1D.Rule In U(MinIndex)
                    If BitSwappedRule.Color < BitSwappedFirewall.Number_Of_Colors - 1 Then
                        ' Solver entries become ternary rules whose Rule is made from the color
                        ' and 0UL only, so the original Rule objects do not reach Output; entries
                        ' at Number_Of_Colors - 1 set IsDefault instead of being added.
                        PartialFirewall.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)(New PacketClassification.Experimental.TCAM256(BitSwappedRule.Entry), New Rule(CLng(BitSwappedRule.Color), 0UL)))
                    Else
                        IsDefault = True
                    End If
                Next


                Dim ClusterStartTime As Long = Now.Ticks
                ' Clustering takes IntComp as its comparer and replaces PartialFirewall; only its
                ' duration goes into Time.Cluster.ns.
                PartialFirewall = PacketClassification.Experimental.TernaryClustering(Of Rule).Cluster(PartialFirewall, New IntComp)
                Dim ClusterEndTime As Long = Now.Ticks
                Cluster += (ClusterEndTime - ClusterStartTime)
                ' BitRevert receives the same Short list given to BitSwap for this group, and its
                ' result is appended, so Output grows group by group in Bitswapped order.
                Output.AddRange(PacketClassification.Experimental.TernaryClustering(Of Rule).BitRevert(PartialFirewall, SubFirewall.Value))
            Next
            Output_Dict.Add("Rules.Expanded", ExpandedRules.Count)
            Output_Dict.Add("Rules.SwappedAndClustered", Output.Count)
            Output_Dict.Add("Time.Suris.ns", BitswapRunTime * 100)
            Output_Dict.Add("Time.Cluster.ns", Cluster * 100)

            'Phrase 5:  run redundancy removal on the output, record the size of the output and the time taken to run it.
            Dim RRStart As Long = Now.Ticks
            ' Remove256 runs over the concatenation of every group's result, with the field count
            ' passed as a Byte; CByte throws if a classifier has more than 255 fields.
            Output = RedundancyRemoval.RRClass.Remove256(Output, 32, CByte(Item.Bounds.Count), False, Permutation)
            Dim RREnd As Long = Now.Ticks
            Output_Dict.Add("Rules.SwappedAndClustered.RR", Output.Count)
            Output_Dict.Add("Time.SwappedAndClustered.RR.ns", (RREnd - RRStart) * 100)

            'Phrase 4.5:  run Surei algorithm on all classifiers
            DirectExpansion = 0
            Cluster = 0
            BitswapRunTime = 0
            ' Second pass: counters are reset and Output restarts as a new list, so the stats
            ' below describe only the groups from the redundancy-removed expansion.
            Output = New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
            For Each SubFirewall As KeyValuePair(Of List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)), List(Of Short)) In BitswappedRR
                DirectExpansion += 1
                Dim StartTime As Long = Now.Ticks
                Dim BitSwappedFirewall As New PacketClassification.Experimental.Ternary_Projected_Line
                For Each BitSwappedRule As KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule) In PacketClassification.Experimental.TernaryClustering(Of Rule).BitSwap(SubFirewall.Key, SubFirewall.Value)
                    BitSwappedFirewall.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Integer)(BitSwappedRule.Key, CType(BitSwappedRule.Value.Color, Integer)))
                Next
                BitSwappedFirewall.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Integer)(New PacketClassification.Experimental.TCAM256(New PacketClassification.Components.LeftPrefixEntry("", CUInt(PrefixLength))), BitSwappedFirewall.Number_Of_Colors))
                For index As Integer = 0 To BitSwappedFirewall.Number_Of_Colors - 1
                    BitSwappedFirewall.Cost(index) = 1
                Next
                BitSwappedFirewall.Cost(BitSwappedFirewall.Number_Of_Colors - 1) = 536870912
                Dim SuriDivideStartTime As Long = Now.Ticks
                Dim T As New PacketClassification.Components.LeftPrefixEntry("", CUInt(PrefixLength))
                ' Same solver call and shortest-list selection as the first pass, including the
                ' tie going to the later index.
                Dim U As List(Of PacketClassification.Experimental.Universe1D.Rule)() = PacketClassification.Experimental.Universe1D.Solver.MinimumRules(BitSwappedFirewall, T)
                Dim SuriDivideEndTime As Long = Now.Ticks
                Dim Min As Integer = Integer.MaxValue
                Dim MinIndex As Integer = 0
                For i As Integer = LBound(U) To UBound(U)
                    Dim r As Integer = U(i).Count
                    If r <= Min Then
                        Min = r
                        MinIndex = i
                    End If
                Next
                Dim EndTime As Long = Now.Ticks
                BitswapRunTime += (EndTime - StartTime)
                Dim PartialFirewall As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
                Dim IsDefault As Boolean = False
                For Each BitSwappedRule As PacketClassification.Experimental.Universe1D.Rule In U(MinIndex)
                    If BitSwappedRule.Color < BitSwappedFirewall.Number_Of_Colors - 1 Then
                        PartialFirewall.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)(New PacketClassification.Experimental.TCAM256(BitSwappedRule.Entry), New Rule(CLng(BitSwappedRule.Color), 0UL)))
                    Else
                        IsDefault = True
                    End If
                Next


                Dim ClusterStartTime As Long = Now.Ticks
                PartialFirewall = PacketClassification.Experimental.TernaryClustering(Of Rule).Cluster(PartialFirewall, New IntComp)
                Dim ClusterEndTime As Long = Now.Ticks
                Cluster += (ClusterEndTime - ClusterStartTime)
                Output.AddRange(PacketClassification.Experimental.TernaryClustering(Of Rule).BitRevert(PartialFirewall, SubFirewall.Value))
            Next
            Output_Dict.Add("Rules.RR.Expanded", ExpandedRulesRR.Count)
            Output_Dict.Add("Rules.RR.SwappedAndClustered", Output.Count)
            Output_Dict.Add("Time.RR.Suris.ns", BitswapRunTime * 100)
            Output_Dict.Add("Time.RR.Cluster.ns", Cluster * 100)

            'Phrase 5:  run redundancy removal on the output, record the size of the output and the time taken to run it.
            RRStart = Now.Ticks
            ' The final Output returned to Go is this redundancy-removed result of the second
            ' pass.
            Output = RedundancyRemoval.RRClass.Remove256(Output, 32, CByte(Item.Bounds.Count), False, Permutation)
            RREnd = Now.Ticks
            Output_Dict.Add("Rules.RR.SwappedAndClustered.RR", Output.Count)
            Output_Dict.Add("Time.RR.SwappedAndClustered.RR.ns", (RREnd - RRStart) * 100)


            Return Output_Dict
        End Function

        Public Overrides ReadOnly Property Flag() As String
            Get
                Return "BitSwapCluster"
            End Get
        End Property

        ''' <summary>
        ''' Reads tolorance (default 0), verbose, incr, recover, output and results; for each
        ''' classifier it keeps the smallest Output2 across computed runs and writes it as
        ''' one-column ternary rows.
        ''' </summary>
        Public Overrides Sub Go(ByVal Parse As System.Collections.Generic.Dictionary(Of String, String), ByVal Input As System.Collections.Generic.List(Of ClassifierLoader.Commons.Classifier))
            Dim StatisticsFile As String = Get_Stats(Parse)
            Dim ResultsFile As String = Get_Results(Parse)

            'Initialize the Counter
            Dim Counter As Integer = 0

            'Open the stats file.
            Dim Stats_Output As New List(Of Dictionary(Of String, Object))

            Dim Incr As Boolean = False

            Dim Tolorance As UInt32
            Dim str As String = ""
            If Parse.TryGetValue("tolorance", str) Then
                ' UInt32.Parse rejects negative numbers, so tolorance must be 0 or more, and
                ' values above 32767 later fail in PartialBitSwap.
                Tolorance = UInt32.Parse(str)
            Else
                Tolorance = 0
            End If

            'Verbose Flag
            Dim verbose As Boolean = False
            If Parse.TryGetValue("verbose", str) Then
                verbose = Boolean.Parse(str)
            End If

            'get the Incr
            If Parse.TryGetValue("incr", str) Then
                Incr = Boolean.Parse(str)
            End If

            If Parse.TryGetValue("recover", str) Then
                Stats_Output = Read_CSV_From_File(str)
            End If

            'Get the output flag
            Dim OutputData As Boolean = False
            If Parse.TryGetValue("output", str) Then
                OutputData = Boolean.Parse(str)
            End If

            Dim OutputDir As String = ""
            If Parse.TryGetValue("results", str) Then
                OutputDir = str
            End If

            'Initialize the output register
            ' A single-field order (index 0) matches the one-column "tcam" schema used when
            ' writing.
            Dim Output_Expand As New List(Of Integer)
            Output_Expand.Add(0)

            'Iterate over the classifiers
            For Each Item As ClassifierLoader.Commons.Classifier In Input
                Dim Output_Classifier As List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)) = Nothing
                For Each Permutation2 As List(Of Integer) In Get_Permutations(Parse, Item)
                    'Compress Classifier
                    Dim Output2 As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
                    If verbose Then
                        Console.Error.WriteLine(Item.Name & " : Perm : " & List2String(Permutation2) & ";")
                    End If
                    Counter += 1
                    Dim datapresent As Boolean = Stats_Output.Count >= Counter
                    If verbose And datapresent Then
                        Console.Error.WriteLine(Stats_Output.Count.ToString & " >= " & Counter.ToString)
                    End If
                    If Not datapresent Then
                        Dim Starttime As Long = Now.Ticks
                        Stats_Output.Add(PartialBitSwap(Item, Permutation2, Output2, Tolorance))
                        Dim FinishTime As Long = Now.Ticks
                        With Stats_Output(Stats_Output.Count - 1)
                            .Add("Classifier", Item.Name)

                            Dim _Permutation1(Permutation2.Count - 1) As String
                            For index As Integer = 0 To Permutation2.Count - 1
                                _Permutation1(index) = Permutation2(index).ToString
                            Next
                            .Add("Permutation", String.Join("", _Permutation1))
                        End With
                        If verbose Then
                            Console.Error.WriteLine("Time : " & ((FinishTime - Starttime) * 100).ToString & " ns")
                        End If

                        ' Same smallest-wins rule as the other commands: ties keep the earlier
                        ' permutation, and recovered runs take no part.
                        If Output_Classifier Is Nothing Then
                            Output_Classifier = Output2
                        ElseIf Output_Classifier.Count > Output2.Count Then
                            Output_Classifier = Output2
                        End If
                        If Incr Then
                            If Not StatisticsFile = "" Then
                                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            Else
                                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            End If
                        End If
                    ElseIf verbose Then
                        Console.Error.WriteLine("Recovered : " & Stats_Output(Counter - 1).Item("Classifier").ToString & " : " & Stats_Output(Counter - 1).Item("Permutation").ToString)
                    End If
                Next


                If OutputData And Not Output_Classifier Is Nothing Then
                    'CHECK TO SEE IF THE RESULTS DIRECTORY IS MEANT FOR STD OUT.
                    Dim FileOutputName As String = ""
                    Dim temp2 As String() = Item.Name.Split("/\".ToCharArray)
                    If Not OutputDir = "" Then
                        FileOutputName = OutputDir.TrimEnd("/\".ToCharArray) & "\" & temp2(UBound(temp2))
                        Dim temp3 = FileOutputName.Split(".".ToCharArray)
                        Dim index1 As Integer = temp3.Length
                        ReDim Preserve temp3(index1)
                        temp3(index1) = temp3(index1 - 1)
                        ' Tag insertion as in TRazor with bitweaving as the tag: out\x.txt becomes
                        ' out\x.bitweaving.txt.
                        temp3(index1 - 1) = "bitweaving"
                        FileOutputName = String.Join(".", temp3)
                    End If
                    ' Each 256-bit entry is wrapped in a one-element list so the rows fit the list
                    ' overload of Write_Classifier_to_File with the single tcam column.
                    Dim OutputFormat As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM256), Rule))(Output_Classifier.Count)
                    For Each item22 In Output_Classifier
                        Dim Temp As New List(Of PacketClassification.Experimental.TCAM256)
                        Temp.Add(item22.Key)
                        OutputFormat.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM256), Rule)(Temp, item22.Value))
                    Next
                    Dim Schema As New List(Of String)
                    Schema.Add("tcam")
                    Write_Classifier_to_File(FileOutputName, OutputFormat, Schema, Output_Expand)
                End If
            Next

            'Check for Stats file
            If Not StatisticsFile = "" Then
                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            Else
                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            End If
        End Sub

        Public Overrides ReadOnly Property HelpString() As String
            Get
                Dim Output As New System.Text.StringBuilder
                Output.AppendLine("BitSwapCluster : Compress a classifier according to Partial bitswapping and ternary clustering")
                Output.AppendLine("Keys : file, directory, stats, results, permutation")
                Output.AppendLine(" file : input file for classifier")
                Output.AppendLine(" directory : name of directory containing classifiers ")
                Output.AppendLine(" stats : name of the csv file to store statistics in")
                Output.AppendLine(" results : name of the txt file to store the resultant classifier in ")
                Output.AppendLine(" permutation : FDD permutation string, 'any' or 'all'")
                Output.AppendLine(" tolorance : the number of non prefix bit allowed in the partial firewall (default is 0)")
                Output.AppendLine("Example: ")
                Output.AppendLine("mivoro Razor file=temp.txt stats=temp.csv results=tempnew.txt permutation=any")
                Return Output.ToString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Command DE: writes each classifier as its direct prefix expansion in 256-bit ternary
    ''' entries.
    ''' </summary>
    Public Class DirectExpansion
        Inherits BasicCommand

        ''' <summary>
        ''' Every rule becomes one TCAM256 per Prefix_Expand entry, with the per-field prefix
        ''' strings concatenated and the original Rule kept, and Output is replaced by the new list.
        ''' Example: two rules expanding to 2 and 3 entries give Rules.original 2 and Rules.expanded
        ''' 5.
        ''' </summary>
        Public Shared Function Expand(ByVal Item As ClassifierLoader.Commons.Classifier, ByVal Permutation As List(Of Integer), ByRef Output As List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)), ByVal Tolorance As UInt32) As Dictionary(Of String, Object)
            Dim Output_Dict As New Dictionary(Of String, Object)
            Dim Output2 As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
            For Each R As KeyValuePair(Of List(Of PacketClassification.Experimental.IInterval), Rule) In Item.Rules
                For Each prefix As List(Of PacketClassification.Components.LeftPrefixEntry) In PacketClassification.Algorithms.Prefix_Expand(R.Key)
                    Dim temp As New System.Text.StringBuilder
                    For Each subprefix As PacketClassification.Components.LeftPrefixEntry In prefix
                        temp.Append(subprefix.ToString)
                    Next
                    Output2.Add(New KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)(New PacketClassification.Experimental.TCAM256(temp.ToString), R.Value))
                Next
            Next
            Output = Output2
            Output_Dict.Add("Rules.original", Item.Rules.Count)
            Output_Dict.Add("Rules.expanded", Output2.Count)
            Return Output_Dict
        End Function

        Public Overrides ReadOnly Property Flag() As String
            Get
                Return "DE"
            End Get
        End Property

        ''' <summary>
        ''' Same flow as BitSwapCluster's Go with Expand as the worker; since recovery skips by
        ''' position, a recovered run produces no Output2 and takes no part in picking the smallest.
        ''' </summary>
        Public Overrides Sub Go(ByVal Parse As System.Collections.Generic.Dictionary(Of String, String), ByVal Input As System.Collections.Generic.List(Of ClassifierLoader.Commons.Classifier))
            Dim StatisticsFile As String = Get_Stats(Parse)
            Dim ResultsFile As String = Get_Results(Parse)

            'Initialize the Counter
            Dim Counter As Integer = 0

            'Open the stats file.
            Dim Stats_Output As New List(Of Dictionary(Of String, Object))

            Dim Incr As Boolean = False

            Dim Tolorance As UInt32
            Dim str As String = ""
            If Parse.TryGetValue("tolorance", str) Then
                Tolorance = UInt32.Parse(str)
            Else
                Tolorance = 0
            End If

            'Verbose Flag
            Dim verbose As Boolean = False
            If Parse.TryGetValue("verbose", str) Then
                verbose = Boolean.Parse(str)
            End If

            'get the Incr
            If Parse.TryGetValue("incr", str) Then
                Incr = Boolean.Parse(str)
            End If

            If Parse.TryGetValue("recover", str) Then
                Stats_Output = Read_CSV_From_File(str)
            End If

            'Get the output flag
            Dim OutputData As Boolean = False
            If Parse.TryGetValue("output", str) Then
                OutputData = Boolean.Parse(str)
            End If

            Dim OutputDir As String = ""
            If Parse.TryGetValue("results", str) Then
                OutputDir = str
            End If

            'Initialize the output register
            Dim Output_Expand As New List(Of Integer)
            Output_Expand.Add(0)

            'Iterate over the classifiers
            For Each Item As ClassifierLoader.Commons.Classifier In Input
                Dim Output_Classifier As List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule)) = Nothing
                For Each Permutation2 As List(Of Integer) In Get_Permutations(Parse, Item)
                    'Compress Classifier
                    Dim Output2 As New List(Of KeyValuePair(Of PacketClassification.Experimental.TCAM256, Rule))
                    If verbose Then
                        Console.Error.WriteLine(Item.Name & " : Perm : " & List2String(Permutation2) & ";")
                    End If
                    Counter += 1
                    Dim datapresent As Boolean = Stats_Output.Count >= Counter
                    If verbose And datapresent Then
                        Console.Error.WriteLine(Stats_Output.Count.ToString & " >= " & Counter.ToString)
                    End If
                    If Not datapresent Then
                        Dim Starttime As Long = Now.Ticks
                        Stats_Output.Add(Expand(Item, Permutation2, Output2, Tolorance))
                        Dim FinishTime As Long = Now.Ticks
                        With Stats_Output(Stats_Output.Count - 1)
                            .Add("Classifier", Item.Name)

                            Dim _Permutation1(Permutation2.Count - 1) As String
                            For index As Integer = 0 To Permutation2.Count - 1
                                _Permutation1(index) = Permutation2(index).ToString
                            Next
                            .Add("Permutation", String.Join("", _Permutation1))
                        End With
                        If verbose Then
                            Console.Error.WriteLine("Time : " & ((FinishTime - Starttime) * 100).ToString & " ns")
                        End If

                        If Output_Classifier Is Nothing Then
                            Output_Classifier = Output2
                        ElseIf Output_Classifier.Count > Output2.Count Then
                            Output_Classifier = Output2
                        End If
                        If Incr Then
                            If Not StatisticsFile = "" Then
                                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            Else
                                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                                End Using
                            End If
                        End If
                    ElseIf verbose Then
                        Console.Error.WriteLine("Recovered : " & Stats_Output(Counter - 1).Item("Classifier").ToString & " : " & Stats_Output(Counter - 1).Item("Permutation").ToString)
                    End If
                Next


                If OutputData And Not Output_Classifier Is Nothing Then
                    'CHECK TO SEE IF THE RESULTS DIRECTORY IS MEANT FOR STD OUT.
                    Dim FileOutputName As String = ""
                    Dim temp2 As String() = Item.Name.Split("/\".ToCharArray)
                    If Not OutputDir = "" Then
                        FileOutputName = OutputDir.TrimEnd("/\".ToCharArray) & "\" & temp2(UBound(temp2))
                        Dim temp3 = FileOutputName.Split(".".ToCharArray)
                        Dim index1 As Integer = temp3.Length
                        ReDim Preserve temp3(index1)
                        temp3(index1) = temp3(index1 - 1)
                        ' Tag insertion as in TRazor with de as the tag: out\x.txt becomes
                        ' out\x.de.txt.
                        temp3(index1 - 1) = "de"
                        FileOutputName = String.Join(".", temp3)
                    End If
                    Dim OutputFormat As New List(Of KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM256), Rule))(Output_Classifier.Count)
                    For Each item22 In Output_Classifier
                        Dim Temp As New List(Of PacketClassification.Experimental.TCAM256)
                        Temp.Add(item22.Key)
                        OutputFormat.Add(New KeyValuePair(Of List(Of PacketClassification.Experimental.TCAM256), Rule)(Temp, item22.Value))
                    Next
                    Dim Schema As New List(Of String)
                    Schema.Add("tcam")
                    Write_Classifier_to_File(FileOutputName, OutputFormat, Schema, Output_Expand)
                End If
            Next

            'Check for Stats file
            If Not StatisticsFile = "" Then
                Using outFile As StreamWriter = File.CreateText(StatisticsFile)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            Else
                Using outFile As New StreamWriter(Console.OpenStandardOutput)
                    Call Write_To_CSV_File(outFile, Stats_Output, True)
                End Using
            End If
        End Sub

        Public Overrides ReadOnly Property HelpString() As String
            Get
                Dim Output As New System.Text.StringBuilder
                Output.AppendLine("DE : Prefix expand entries")
                Output.AppendLine("Keys : file, directory, stats, results, permutation")
                Output.AppendLine(" file : input file for classifier")
                Output.AppendLine(" directory : name of directory containing classifiers ")
                Output.AppendLine(" stats : name of the csv file to store statistics in")
                Output.AppendLine(" results : name of the txt file to store the resultant classifier in ")
                Output.AppendLine(" permutation : FDD permutation string, 'any' or 'all'")
                Output.AppendLine(" tolorance : the number of non prefix bit allowed in the partial firewall (default is 0)")
                Output.AppendLine("Example: ")
                Output.AppendLine("mivoro DE file=temp.txt stats=temp.csv results=tempnew.txt permutation=any")
                Return Output.ToString
            End Get
        End Property
    End Class
End Module
End Namespace
