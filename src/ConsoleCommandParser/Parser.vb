Namespace ConsoleCommandParser
    ''' <summary>
    ''' Runs the command named by the first argument and hands it the rest. Commands are reached
    ''' late bound, because each declares its own Execute, Flag and HelpString.
    ''' </summary>
    Public Class Parser
        Private Commands As New Dictionary(Of String, Command)
        Private Order As New List(Of Command)

        ''' <summary>
        ''' The base of every command the parser runs.
        ''' </summary>
        Public MustInherit Class Command
        End Class

        Public Sub Add(Item As Command)
            Add(Item, {CObj(Item).Flag})
        End Sub

        Public Sub Add(Item As Command, Names() As String)
            For Each Name As String In Names
                Commands(Name) = Item
            Next
            If Not Order.Contains(Item) Then Order.Add(Item)
        End Sub

        ''' <summary>
        ''' The registered commands, each once, in the order they were added.
        ''' </summary>
        Public ReadOnly Property Registered As List(Of Command)
            Get
                Return Order
            End Get
        End Property

        Public Function Find(Name As String) As Command
            Dim Item As Command = Nothing
            If Not Commands.TryGetValue(Name, Item) Then
                Throw New ApplicationException("Command not recognized")
            End If
            Return Item
        End Function

        Public Sub Execute(Args() As String)
            Dim Name As String = ""
            Dim Rest() As String = {}
            If Args.Length > 0 Then
                Name = Args(0)
                Rest = Args.Skip(1).ToArray
            End If
            CObj(Find(Name)).Execute(Rest)
        End Sub
    End Class

    ''' <summary>
    ''' With no argument prints the description and the first line of each command's help; with a
    ''' command name prints that command's whole help.
    ''' </summary>
    Public Class Help_Command
        Inherits Parser.Command

        Private Description As String
        Private Owner As Parser

        Public Sub New(Description As String, Owner As Parser)
            Me.Description = Description
            Me.Owner = Owner
        End Sub

        Public Sub Execute(Args() As String)
            If Args.Length > 0 Then
                Console.WriteLine(CObj(Owner.Find(Args(0))).HelpString)
                Exit Sub
            End If
            Console.WriteLine(Description)
            For Each Item As Parser.Command In Owner.Registered
                If Item IsNot Me Then
                    Console.WriteLine(" " & CStr(CObj(Item).HelpString).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0))
                End If
            Next
        End Sub
    End Class

    Public Class Helper
        ''' <summary>
        ''' Splits each key=value argument at its first '='. An argument without '=' is skipped.
        ''' </summary>
        Public Shared Function DictionaryParse(Args() As String) As Dictionary(Of String, String)
            Dim Result As New Dictionary(Of String, String)
            For Each Arg As String In Args
                Dim Index As Integer = Arg.IndexOf("="c)
                If Index > 0 Then Result(Arg.Substring(0, Index)) = Arg.Substring(Index + 1)
            Next
            Return Result
        End Function
    End Class
End Namespace
