Imports Xunit

''' <summary>
''' The xboard jobs that 002 and 003 run alike, from their start command: the side to move played
''' after setboard or force moves, take-backs, analyze, NewBook then play. Each part's JobTests
''' inherits them and gives its Milady.cfg.
''' </summary>
Public MustInherit Class XboardJobs

    Protected Const Xboard As String = "xboard|protover 2|new|level 40 1 0|"
    Protected Const Mate_W As String = "6k1/5ppp/8/8/8/8/5PPP/3R2K1 w - - 0 1"
    Protected Const Mate_B As String = "3r2k1/5ppp/8/8/8/8/5PPP/6K1 b - - 0 1"

    ''' <summary>The part's Milady.cfg for that interface, with those keyword lines.</summary>
    Protected MustOverride Function Cfg(ByVal Interface_Name As String, ByVal ParamArray Lines() As String) As String

    ' The engine plays the side to move after setboard, or after moves in force mode.
    <Theory>
    <InlineData("setboard " & Mate_W, "d1d8")>
    <InlineData("setboard " & Mate_B, "d8d1")>
    <InlineData("force|e2e4", "")>
    Public Sub GoPlaysTheSideToMove(ByVal Setup As String, ByVal Expected As String)
        Dim Output As String = Engine.Run(Nothing, Xboard & Setup & "|time 500|otim 500|go|quit|")
        If Expected = "" Then
            Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
        Else
            Assert.Equal(Expected, Engine.FirstMove(Output))
        End If
    End Sub

    ' Without a level command, or with its base time in minutes:seconds, the engine answers.
    <Theory>
    <InlineData("")>
    <InlineData("level 40 0:30 0|")>
    Public Sub AnswersWhateverTheLevel(ByVal Level As String)
        Dim Output As String = Engine.Run(Nothing, "xboard|protover 2|new|" & Level & "time 500|otim 500|e2e4|quit|")
        Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
    End Sub

    ' After a take-back the game goes on: the engine answers every move.
    <Fact>
    Public Sub GoesOnAfterUndoAndRemove()
        Dim Output As String = Engine.Run(Nothing, Xboard & "time 500|otim 500|e2e4|time 490|otim 490|g1f3|remove|time 480|otim 480|d2d4|" &
                                          "undo|undo|time 470|otim 470|b1c3|quit|")
        Assert.Equal(4, Engine.Moves(Output).Length)
        Assert.DoesNotContain("Exception", Output)
    End Sub

    ' After these lines the engine moves a piece of the side to move: remove after the first
    ' exchange and undo of the first ply give the start position back, go after a force move that
    ' follows the engine's own plays black, analyze searches the start position, force sent twice
    ' keeps force mode.
    <Theory>
    <InlineData("time 500|otim 500|e2e4|remove|time 490|otim 490|d2d4", "^[a-h][78]")>
    <InlineData("force|e2e4|undo|a2a3|d7d5|time 500|otim 500|go", "^[a-h][1-3]")>
    <InlineData("time 500|otim 500|e2e4|force|g1f3|time 490|otim 490|go", "^[a-h][5-8]")>
    <InlineData("force|analyze", "^[a-h][12]")>
    <InlineData("force|force|e2e4|time 500|otim 500|go", "^[a-h][5-8]")>
    Public Sub MovesForTheSideToMove(ByVal Lines As String, ByVal Side As String)
        Dim Moves As String() = Engine.Moves(Engine.Run(Nothing, Xboard & Lines & "|quit|"))
        Assert.NotEmpty(Moves)
        Assert.Matches(Side, Moves.Last())
    End Sub

    <Fact>
    Public Sub AnalyzesThePosition()
        Dim Output As String = Engine.Run(Nothing, Xboard & "setboard " & Mate_B & "|analyze|quit|")
        Assert.Matches("(?m)^\d+ 19997 ", Output)
        Assert.Equal("d8d1", Engine.FirstMove(Output))
    End Sub

    ' NewBook writes Milady.book from Milady.pgn, whose lines may end after white's move; the
    ' engine then opens with the book's move.
    <Theory>
    <InlineData("1.d4 d5 2.c4 e6")>
    <InlineData("1.d4 d5 2.c4|e6 3.Nc3 Nf6")>
    Public Sub NewBookWritesTheBookThatThePlayUses(ByVal Moves As String)
        Dim Output As String = Engine.After_Book(Cfg("Console", "NewBook 20"), Cfg("Winboard"), Xboard & "time 500|otim 500|go|quit|", Moves)
        Assert.Equal("d2d4", Engine.FirstMove(Output))
        Assert.DoesNotContain("Root_value", Output)
    End Sub

End Class
