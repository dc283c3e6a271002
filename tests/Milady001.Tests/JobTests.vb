Imports Xunit

''' <summary>
''' Each job of 001, run from its start command as a GUI or a user runs it: the fixed sequence of
''' lines that Init_Connection, Main and Start_engine read, Milady.cfg set as the job needs.
''' </summary>
Public Class JobTests

    Private Const Xboard As String = "xboard|protover 2|accepted setboard|rejected analyse|accepted done|new|random|level 40 1 0|post|hard|"
    Private Const Mate_W As String = "6k1/5ppp/8/8/8/8/5PPP/3R2K1 w - -"
    Private Const Mate_B As String = "3r2k1/5ppp/8/8/8/8/5PPP/6K1 b - -"

    Private Shared Function Cfg(ByVal Interface_Name As String, ByVal ParamArray Lines() As String) As String
        Return String.Join(vbLf, {"Milady", "tests", Interface_Name}.Concat(Lines).Concat({"*****", ""}))
    End Function

    <Fact>
    Public Sub AnswersANewGameWithALegalMove()
        Dim Output As String = Engine.Run(Nothing, Xboard & "time 500|otim 500|e2e4|quit|")
        Assert.Contains("feature setboard=1", Output)
        Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
    End Sub

    ' White through "white" and the four lines of Change_Cote, the fourth go: the book's first
    ' move, then a move answered at each turn.
    <Fact>
    Public Sub PlaysWhiteThroughChangeCote()
        Dim Output As String = Engine.Run(Nothing, Xboard & "white|time 500|otim 500|computer|go|time 490|otim 490|e7e5|time 480|otim 480|a7a6|quit|")
        Dim Moves As String() = Engine.Moves(Output)
        Assert.Equal(3, Moves.Length)
        Assert.Contains(Moves(0), {"e2e4", "d2d4"})
    End Sub

    ' force, setboard and the four lines of Start_engine: the engine plays the side to move, also
    ' where white has 19 captures.
    <Theory>
    <InlineData(Mate_W, "d1d8")>
    <InlineData(Mate_B, "d8d1")>
    <InlineData("7k/6pp/8/1nnrq3/1pQQp3/1bQQn3/2rnb3/K4R2 w - -", "f1f8")>
    Public Sub PlaysFromTheSetPosition(ByVal Fen As String, ByVal Expected As String)
        Dim Output As String = Engine.Run(Nothing, Xboard & "force|setboard " & Fen & "|x|level 40 1 0|x|x|quit|")
        Assert.Equal(Expected, Engine.FirstMove(Output))
    End Sub

    ' analyse with the four lines of Change_Cote, out of the book: the search goes on printing its
    ' lines (6000000 ms a move), so the run is cut.
    <Fact>
    Public Sub AnalysesWithoutPlaying()
        Dim Output As String = Engine.Run(Engine.Folder(), Nothing, Xboard & "time 500|otim 500|a2a3|force|analyse|x|time 490|otim 490|x|go|", 15, "(?s)move .*\n5 ")
        Assert.Single(Engine.Moves(Output))
        Dim Analysis As String = Output.Substring(Output.IndexOf("move "))
        Assert.Matches("(?m)^5 -?\d+ \d+ \d+ ", Analysis)
    End Sub

    ' remove takes back two plies and the game goes on.
    <Fact>
    Public Sub GoesOnAfterRemove()
        Dim Output As String = Engine.Run(Nothing, Xboard & "time 500|otim 500|e2e4|time 490|otim 490|g1f3|remove|time 480|otim 480|d2d4|quit|")
        Assert.Equal(3, Engine.Moves(Output).Length)
        Assert.DoesNotContain("Exception", Output)
    End Sub

    ' The Console interface takes typed moves (each shown in a message box); any other name reads
    ' up to time, then otim and a move.
    <Theory>
    <InlineData("Console", "e2e4|quit|")>
    <InlineData("Arena", "x|x|new|random|level 40 1 0|post|hard|easy|time 500|otim 500|e2e4|quit|")>
    Public Sub AnswersOtherInterfaces(ByVal Name As String, ByVal Input As String)
        Dim Output As String = Engine.Run(Cfg(Name), Input)
        Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
    End Sub

    ' Each test keyword runs its suite: every position of its file searched, its move printed.
    <Theory>
    <InlineData("Combi")>
    <InlineData("WAC")>
    <InlineData("WCSAC")>
    <InlineData("ECM")>
    <InlineData("Echec")>
    Public Sub RunsTheSuite(ByVal Keyword As String)
        Dim Output As String = Engine.Run(Cfg("Winboard", Keyword), "")
        Assert.Equal({"d1d8", "d8d1"}, Engine.Moves(Output))
    End Sub

    ' Perft prints the leaf count of each depth; the job goes deeper for minutes, so it is cut.
    <Fact>
    Public Sub PerftPrintsTheLeafCounts()
        Dim Output As String = Engine.Run(Engine.Folder(), Cfg("Winboard", "Perft"), "", 20, "(?m)^4 1 \d+ 197281 ")
        Engine.Assert_Leaf_Counts(Output)
    End Sub

    ' Book writes Milady.book from Milady.pgn, whose lines may end after white's move; the engine
    ' then plays the book's moves, as white from its first move, or as black on into the third,
    ' where the book's search meets a run of captures.
    <Theory>
    <InlineData("1.d4 d5 2.c4 e6", "white|time 500|otim 500|computer|go|", "d2d4")>
    <InlineData("1.d4 d5 2.c4|e6 3.Nc3 Nf6", "white|time 500|otim 500|computer|go|", "d2d4")>
    <InlineData("1.e4 c6 2.d4 d5 3.Nc3 dxe4 4.Nxe4 Bf5", "time 500|otim 500|e2e4|time 490|otim 490|d2d4|time 480|otim 480|b1c3|", "d5e4")>
    Public Sub BookWritesTheBookThatThePlayUses(ByVal Moves As String, ByVal Play As String, ByVal Expected As String)
        Dim Output As String = Engine.After_Book(Cfg("Winboard", "Book"), Cfg("Winboard", "Personnalite : Default"), Xboard & Play & "quit|", Moves)
        Assert.Equal(Expected, Engine.Moves(Output).Last())
    End Sub

End Class
